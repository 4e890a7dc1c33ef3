Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Word
Namespace Microsoft.Office.Interop.Word
''' <summary>
''' ComImport with this Guid and TypeIdentifier lets the runtime treat this as the same type as
''' Word's own _Document, so Word's document objects cast to it without the full interop assembly.
''' DefaultMember makes Name the default member.
''' </summary>
<ComImport(), Guid("0002096B-0000-0000-C000-000000000046"), DefaultMember("Name"), TypeIdentifier()> _
Public Interface _Document

    ''' <summary>
    ''' DispId 0 is the COM default-value slot, which matches DefaultMember("Name").
    ''' </summary>
    <DispId(0)> _
    ReadOnly Property Name() As <MarshalAs(UnmanagedType.BStr)> String

    ''' <summary>
    ''' DispIds must equal Word's own numbers, or the call reaches another member or fails.
    ''' </summary>
    <DispId(70)> _
    Property GrammarChecked() As Boolean

    <DispId(71)> _
    Property SpellingChecked() As Boolean

    <DispId(72)> _
    Property ShowGrammaticalErrors() As Boolean

    <DispId(73)> _
    Property ShowSpellingErrors() As Boolean

    ''' <summary>
    ''' MarshalAs Struct sends each argument as a VARIANT; an omitted Optional argument goes as
    ''' Missing, so Word applies its own default.
    ''' </summary>
    <DispId(1105)> _
    Sub Close(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef SaveChanges As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef OriginalFormat As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef RouteDocument As Object)

    <DispId(2000)> _
    Function Range(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef Start As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef [End] As Object) As <MarshalAs(UnmanagedType.Interface)> Range

    ''' <summary>
    ''' Word binds these seventeen arguments by position, so their order must not change.
    ''' </summary>
    <DispId(568)> _
    Sub SaveAs2(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef FileName As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef FileFormat As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef LockComments As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef Password As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef AddToRecentFiles As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef WritePassword As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef ReadOnlyRecommended As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef EmbedTrueTypeFonts As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef SaveNativePictureFormat As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef SaveFormsData As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef SaveAsAOCELetter As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef Encoding As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef InsertLineBreaks As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef AllowSubstitutions As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef LineEnding As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef AddBiDiMarks As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByRef CompatibilityMode As Object)

End Interface
End Namespace
