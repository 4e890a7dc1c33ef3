Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's own _Application interface, with only the members DocManager calls, in Word's order.
''' ComImport with this Guid and TypeIdentifier lets Word's application object cast to it.
''' </summary>
<ComImport(), Guid("00020970-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface _Application

    <DispId(6)> _
    ReadOnly Property Documents() As <MarshalAs(UnmanagedType.Interface)> Documents

    <DispId(93)> _
    ReadOnly Property Options() As <MarshalAs(UnmanagedType.Interface)> Options

    ''' <summary>
    ''' An omitted Optional argument goes as Nothing, an empty VARIANT, so Word applies its own
    ''' default.
    ''' </summary>
    <DispId(1105)> _
    Sub Quit(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef SaveChanges As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef OriginalFormat As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef RouteDocument As Object = Nothing)

    <DispId(326)> _
    Sub ResetIgnoreAll()

End Interface
End Namespace
