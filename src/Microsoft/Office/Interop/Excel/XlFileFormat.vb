Namespace Microsoft.Office.Interop.Excel
''' <summary>
''' Excel's own file format numbers; TypeIdentifier names Excel's type library and the type.
''' </summary>
<TypeIdentifier("00020813-0000-0000-C000-000000000046", "Microsoft.Office.Interop.Excel.XlFileFormat")> _
Public Enum XlFileFormat
    xlOpenXMLWorkbook = 51
End Enum
End Namespace
