Namespace Microsoft.Office.Interop.Excel
''' <summary>
''' Excel's own save action numbers; TypeIdentifier names Excel's type library and the type.
''' </summary>
<TypeIdentifier("00020813-0000-0000-C000-000000000046", "Microsoft.Office.Interop.Excel.XlSaveAction")> _
Public Enum XlSaveAction
    xlDoNotSaveChanges = 2
End Enum
End Namespace
