Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's Documents collection, with only the member DocManager calls.
''' </summary>
<ComImport(), Guid("0002096C-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Documents

    ''' <summary>
    ''' Word binds these sixteen arguments by position, so their order must not change. An omitted
    ''' Optional argument goes as Nothing, an empty VARIANT.
    ''' </summary>
    <DispId(19)> _
    Function Open(<[In](), MarshalAs(UnmanagedType.Struct)> ByRef FileName As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef ConfirmConversions As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef [ReadOnly] As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef AddToRecentFiles As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef PasswordDocument As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef PasswordTemplate As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef Revert As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef WritePasswordDocument As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef WritePasswordTemplate As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef Format As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef Encoding As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef Visible As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef OpenAndRepair As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef DocumentDirection As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef NoEncodingDialog As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef XMLTransform As Object = Nothing) As <MarshalAs(UnmanagedType.Interface)> Document

End Interface
End Namespace
