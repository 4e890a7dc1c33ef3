' Declares a managed view of Word's document COM interface so .NET code can read the document's
' name, get or set its spelling and grammar flags, take a text range, save it and close it.
' ComImport with the Guid binds the interface to the existing COM type instead of defining a new
' one. TypeIdentifier lets this copy count as the same type as other declarations carrying the
' same Guid. Each member's DispId names the Word member that a late-bound call reaches.
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Namespace Microsoft.Office.Interop.Word
''' <summary>
''' DefaultMember("Name") makes Name the default property, matching DispId 0, which COM reserves for
''' an object's default value.
''' </summary>
<ComImport(), Guid("0002096B-0000-0000-C000-000000000046"), DefaultMember("Name"), TypeIdentifier()> _
Public Interface _Document

    ''' <summary>
    ''' BStr marshalling turns the COM string Word returns into a .NET String.
    ''' </summary>
    <DispId(0)> _
    ReadOnly Property Name() As <MarshalAs(UnmanagedType.BStr)> String

    ''' <summary>
    ''' The four Boolean properties use consecutive dispatch ids 70 to 73; a wrong id would send a
    ''' get or set to a different Word member.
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
    ''' Nothing, an empty VARIANT, so Word applies its own default.
    ''' </summary>
    <DispId(1105)> _
    Sub Close(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef SaveChanges As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef OriginalFormat As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef RouteDocument As Object = Nothing)

    ''' <summary>
    ''' The Range result comes back as a COM interface pointer typed as Range, and Start and End can
    ''' each be left out on their own.
    ''' </summary>
    <DispId(2000)> _
    Function Range(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef Start As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef [End] As Object = Nothing) As <MarshalAs(UnmanagedType.Interface)> Range

    ''' <summary>
    ''' SaveAs2 takes seventeen optional ByRef arguments, so callers usually name only those they
    ''' set, such as FileName:=path, FileFormat:=fmt, and leave the other fifteen empty.
    ''' </summary>
    <DispId(568)> _
    Sub SaveAs2(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef FileName As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef FileFormat As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef LockComments As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef Password As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef AddToRecentFiles As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef WritePassword As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef ReadOnlyRecommended As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef EmbedTrueTypeFonts As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef SaveNativePictureFormat As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef SaveFormsData As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef SaveAsAOCELetter As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef Encoding As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef InsertLineBreaks As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef AllowSubstitutions As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef LineEnding As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef AddBiDiMarks As Object = Nothing, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByRef CompatibilityMode As Object = Nothing)

End Interface
End Namespace
