Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's Range, with only the member DocManager calls.
''' </summary>
<ComImport(), Guid("0002095E-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Range

    ''' <summary>
    ''' Word holds this as a number: True is -1 and False is 0.
    ''' </summary>
    <DispId(323)> _
    Property NoProofing() As Integer

End Interface
End Namespace
