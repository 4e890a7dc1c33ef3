Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's Document type, which shares _Document's Guid and declares nothing of its own: every
''' member is _Document's.
''' </summary>
<ComImport(), Guid("0002096B-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Document
    Inherits _Document

End Interface
End Namespace
