Namespace Microsoft.Office.Interop.Word
''' <summary>
''' Word's application-wide Options, with only the members DocManager calls, in Word's order.
''' </summary>
<ComImport(), Guid("000209B7-0000-0000-C000-000000000046"), TypeIdentifier()> _
Public Interface Options

    <DispId(276)> _
    Property CheckSpellingAsYouType() As Boolean

    <DispId(277)> _
    Property CheckGrammarAsYouType() As Boolean

    <DispId(285)> _
    Property CheckGrammarWithSpelling() As Boolean

    <DispId(485)> _
    Property ContextualSpeller() As Boolean

End Interface
End Namespace
