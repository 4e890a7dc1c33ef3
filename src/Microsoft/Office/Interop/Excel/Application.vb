Namespace Microsoft.Office.Interop.Excel
''' <summary>
''' Excel's Application, under the Guid of Excel's _Application, with only the members DocManager
''' calls, in Excel's order.
''' </summary>
<ComImport(), Guid("000208D5-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Application

    <DispId(572)> _
    ReadOnly Property Workbooks() As <MarshalAs(UnmanagedType.Interface)> Workbooks

    <DispId(343)> _
    Property DisplayAlerts() As Boolean

    <DispId(302)> _
    Sub Quit()

End Interface
End Namespace
