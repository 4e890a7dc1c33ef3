Namespace Microsoft.Office.Interop.Excel
''' <summary>
''' Excel's own _Workbook interface, with only the members DocManager calls, in Excel's order.
''' Each Object goes by value as a VARIANT, and an omitted one as Nothing, an empty VARIANT.
''' </summary>
<ComImport(), Guid("000208DA-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface _Workbook

    <DispId(277)> _
    Sub Close(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal SaveChanges As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Filename As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal RouteWorkbook As Object = Nothing)

    ''' <summary>
    ''' Excel binds these twelve arguments by position. AccessMode is Excel's XlSaveAsAccessMode,
    ''' passed as its number; 1 is xlNoChange, Excel's default.
    ''' </summary>
    <DispId(1925)> _
    Sub SaveAs(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Filename As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal FileFormat As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Password As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal WriteResPassword As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal ReadOnlyRecommended As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal CreateBackup As Object = Nothing, <[In](), [Optional]()> Optional ByVal AccessMode As Integer = 1, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal ConflictResolution As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal AddToMru As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal TextCodepage As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal TextVisualLayout As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Local As Object = Nothing)

End Interface
End Namespace
