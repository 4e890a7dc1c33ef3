Namespace Microsoft.Office.Interop.Excel
''' <summary>
''' Excel's Workbook type, which shares _Workbook's Guid and declares nothing of its own: every
''' member is _Workbook's.
''' </summary>
<ComImport(), Guid("000208DA-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Workbook
    Inherits _Workbook

End Interface
End Namespace
