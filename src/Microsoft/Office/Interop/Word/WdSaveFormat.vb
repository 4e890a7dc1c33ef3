Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's own save format numbers; TypeIdentifier names Word's type library and the type.
''' </summary>
<TypeIdentifier("00020905-0000-0000-C000-000000000046", "Microsoft.Office.Interop.Word.WdSaveFormat")> _
Public Enum WdSaveFormat
    wdFormatDocumentDefault = 16
End Enum
End Namespace
