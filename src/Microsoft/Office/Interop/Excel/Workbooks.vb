Namespace Microsoft.Office.Interop.Excel
''' <summary>
''' Excel's Workbooks collection, with only the member DocManager calls.
''' </summary>
<ComImport(), Guid("000208DB-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Workbooks

    ''' <summary>
    ''' Excel binds these fifteen arguments by position, so their order must not change. Each
    ''' Object goes by value as a VARIANT, and an omitted one as Nothing, an empty VARIANT.
    ''' </summary>
    <DispId(1923)> _
    Function Open(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Filename As String, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal UpdateLinks As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal [ReadOnly] As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Format As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Password As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal WriteResPassword As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Origin As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Delimiter As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Editable As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Notify As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Converter As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal AddToMru As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Local As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal CorruptLoad As Object = Nothing) As <MarshalAs(UnmanagedType.Interface)> Workbook

End Interface
End Namespace
