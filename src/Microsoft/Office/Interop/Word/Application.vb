Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's Application type, which shares _Application's Guid and declares nothing of its own:
''' every member is _Application's.
''' </summary>
<ComImport(), Guid("00020970-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Application
    Inherits _Application

End Interface
End Namespace
