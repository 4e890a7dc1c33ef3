Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's own save option numbers; TypeIdentifier names Word's type library and the type.
''' </summary>
<TypeIdentifier("00020905-0000-0000-C000-000000000046", "Microsoft.Office.Interop.Word.WdSaveOptions")> _
Public Enum WdSaveOptions
    wdDoNotSaveChanges = 0
End Enum
End Namespace
