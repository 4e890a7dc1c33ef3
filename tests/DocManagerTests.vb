Imports System.IO
Imports System.Xml
Imports SolveTra
Imports Xunit

' Calls in the same second share one temp folder, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs of DocManager and the rules under them. Paths are given as callers give them here: a
''' folder, a backslash and a file name. Conversions run through the Word and Excel stand-in.
''' </summary>
Public Class DocManagerTests

    ' A stamp that matches a file time of StampTime.
    Private Const Stamp As String = "20260102102030000"
    ''' <summary>
    ''' Written as the file's last write time so it agrees with Stamp. A file time five minutes
    ''' later makes a stamped package count as changed, and it is converted again.
    ''' </summary>
    Private Shared ReadOnly StampTime As New Date(2026, 1, 2, 10, 20, 30)
    ''' <summary>
    ''' One paragraph whose placeholder [ClientName] is split over three runs, the middle one bold.
    ''' Texts sees Dear [ClientName], whole only once the runs have been joined.
    ''' </summary>
    Private Const SplitField As String = "<w:p><w:r><w:t>Dear [Cli</w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>ent</w:t></w:r><w:r><w:t>Name],</w:t></w:r></w:p>"

    ''' <summary>
    ''' No file is written under either name, yet the code expected is NoConverterForThisType and
    ''' not FileAccessError. The message names the extension in capitals, and a name with no dot
    ''' gets its own message.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_RefusesAnUnknownTypeAndANameWithNoExtension()
        Dim sFolder As String = NewFolder()
        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Letter.pdf", "")
        Assert.NotNull(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.ExceptionCode.NoConverterForThisType, oRet.DocManagerExceptionCode)
        Assert.Equal(DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo, oRet.DocManagerAdditionalOutputCode)
        Assert.Contains("of type ""PDF""", oRet.DocManagerAdditionalOutput)

        oRet = DocManager.ConvertDocument(sFolder & "\Letter", "")
        Assert.Equal(DocManagerResult.ExceptionCode.NoConverterForThisType, oRet.DocManagerExceptionCode)
        Assert.Contains("It contains no extension", oRet.DocManagerAdditionalOutput)
    End Sub

    ''' <summary>
    ''' A .docx that carries Stamp and a matching file time counts as already converted. With no
    ''' target it is left byte for byte. With a target folder it is copied there with its bytes and
    ''' file time, and Output names the copy.
    ''' </summary>
    <Fact>
    Public Sub ConvertToDOCX_LeavesAStampedDocxAsItIsOrCopiesIt()
        Dim sFolder As String = NewFolder()
        Dim sOther As String = NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "Letter.docx")
        MakeDocx(sFile, SplitField, Stamp)
        ' Must come after MakeDocx, because writing the package sets the file time to now.
        File.SetLastWriteTime(sFile, StampTime)
        ' Kept to prove that the file is not rewritten, not only that no error came back.
        Dim bBefore As Byte() = File.ReadAllBytes(sFile)

        Dim oRet As DocManagerResult = DocManager.ConvertToDOCX(sFolder & "\Letter.docx", "")
        Assert.Null(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully, oRet.DocManagerAdditionalOutputCode)
        Assert.Equal(bBefore, File.ReadAllBytes(sFile))

        oRet = DocManager.ConvertToDOCX(sFolder & "\Letter.docx", sOther)
        Assert.Null(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation, oRet.DocManagerAdditionalOutputCode)
        Assert.Equal(Path.Combine(sOther, "Letter.docx"), oRet.Output)
        Assert.Equal(bBefore, File.ReadAllBytes(oRet.Output))
        ' The copy keeps the original's last write time, so it still agrees with its stamp.
        Assert.Equal(StampTime, File.GetLastWriteTime(oRet.Output))
    End Sub

    ''' <summary>
    ''' The same rule holds for workbooks. The split {Cli / ent} shared string stays as written,
    ''' because the bytes must not change.
    ''' </summary>
    <Fact>
    Public Sub ConvertToXLSX_LeavesAStampedXlsxAsItIsOrCopiesIt()
        Dim sFolder As String = NewFolder()
        Dim sOther As String = NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "Book.xlsx")
        MakeXlsx(sFile, "<r><t>Dear {Cli</t></r><r><t>ent}</t></r>", Stamp)
        File.SetLastWriteTime(sFile, StampTime)
        Dim bBefore As Byte() = File.ReadAllBytes(sFile)

        Dim oRet As DocManagerResult = DocManager.ConvertToXLSX(sFolder & "\Book.xlsx", "")
        Assert.Null(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully, oRet.DocManagerAdditionalOutputCode)
        Assert.Equal(bBefore, File.ReadAllBytes(sFile))

        oRet = DocManager.ConvertToXLSX(sFolder & "\Book.xlsx", sOther)
        Assert.Null(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation, oRet.DocManagerAdditionalOutputCode)
        Assert.Equal(Path.Combine(sOther, "Book.xlsx"), oRet.Output)
        Assert.Equal(bBefore, File.ReadAllBytes(oRet.Output))
    End Sub

    ''' <summary>
    ''' A missing original gives FileAccessError, with the path as the caller gave it in
    ''' DocManagerAdditionalOutput. An existing original with a target folder that is not there
    ''' gives PathDoesNotExist.
    ''' </summary>
    <Fact>
    Public Sub ConvertToDOCX_ReportsAMissingOriginalAndAMissingTargetFolder()
        Dim sFolder As String = NewFolder()
        Dim oRet As DocManagerResult = DocManager.ConvertToDOCX(sFolder & "\Missing.rtf", "")
        Assert.NotNull(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.ExceptionCode.FileAccessError, oRet.DocManagerExceptionCode)
        Assert.Equal(sFolder & "\Missing.rtf", oRet.DocManagerAdditionalOutput)

        MakeRtf(Path.Combine(sFolder, "Letter.rtf"), "Dear [ClientName],")
        oRet = DocManager.ConvertToDOCX(sFolder & "\Letter.rtf", Path.Combine(sFolder, "Nowhere"))
        Assert.NotNull(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.ExceptionCode.PathDoesNotExist, oRet.DocManagerExceptionCode)
    End Sub

    ''' <summary>
    ''' The first call writes the three properties, puts each new value into the DOCPROPERTY
    ''' instructions and shown text, and links custom.xml from _rels/.rels. The second call must
    ''' replace all of this, not add properties, fields or a second relationship.
    ''' </summary>
    <Fact>
    Public Sub SetEvlavelDocumentProperties_WritesPropertiesAndFieldsOfADocxAndReplacesThemAfter()
        Dim sFile As String = Path.Combine(NewFolder(), "Letter.docx")
        ' Three fields go in: track showing old, version showing 0, and a version field with no
        ' result run. Texts must return just two strings, so that last field is expected to stay
        ' without shown text.
        MakeDocx(sFile, Field("EvlavelTrackReference", "old") & Field("EvlavelVersionNumber", "0") & Field("EvlavelVersionNumber", Nothing))

        Dim oRet As DocManagerResult = DocManager.SetEvlavelDocumentProperties(sFile, "T1", "M1", "V1")
        Assert.Null(oRet.DocManagerException)
        AssertProperties(sFile, "T1", "M1", "V1")
        AssertFields(sFile, "T1", "V1")
        ' One matching relationship here and again after the second call shows that the link is
        ' added only once.
        Assert.Equal(1, ReadPart(sFile, "_rels/.rels").SelectNodes("//*[@Target='docProps/custom.xml' and @Type='http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties']").Count)

        oRet = DocManager.SetEvlavelDocumentProperties(sFile, "T2", "M2", "V2")
        Assert.Null(oRet.DocManagerException)
        AssertProperties(sFile, "T2", "M2", "V2")
        AssertFields(sFile, "T2", "V2")
        Assert.Equal(1, ReadPart(sFile, "_rels/.rels").SelectNodes("//*[@Target='docProps/custom.xml' and @Type='http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties']").Count)
    End Sub

    ''' <summary>
    ''' An .xlsx gets the same properties and no word part. An .rtf is refused with
    ''' NoConverterForThisType naming RTF. A .docx holding plain text is reported as a failure,
    ''' though its code is not checked.
    ''' </summary>
    <Fact>
    Public Sub SetEvlavelDocumentProperties_WritesPropertiesOfAnXlsxAndRefusesOtherTypesAndBrokenPackages()
        Dim sFolder As String = NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "Book.xlsx")
        MakeXlsx(sFile, "<t>Total</t>")
        Dim sLetter As String = Path.Combine(sFolder, "Letter.docx")
        MakeDocx(sLetter, Field("EvlavelTrackReference", "old"))
        ' Calls in one second share a temp folder, and nothing of the .docx may reach the .xlsx.
        Dim iSecond As Integer = Date.Now.Second
        ' Busy-waits until a new second begins, so both calls below very likely fall in the same
        ' second and share one temp folder.
        While Date.Now.Second = iSecond
            Threading.Thread.Sleep(5)
        End While
        Assert.Null(DocManager.SetEvlavelDocumentProperties(sLetter, "T0", "M0", "V0").DocManagerException)
        Dim oRet As DocManagerResult = DocManager.SetEvlavelDocumentProperties(sFile, "T1", "M1", "V1")
        Assert.Null(oRet.DocManagerException)
        AssertProperties(sFile, "T1", "M1", "V1")
        ' ReadPart giving Nothing here means no part of the letter reached the workbook.
        Assert.Null(ReadPart(sFile, "word/document.xml"))

        MakeRtf(Path.Combine(sFolder, "Letter.rtf"), "Dear [ClientName],")
        oRet = DocManager.SetEvlavelDocumentProperties(Path.Combine(sFolder, "Letter.rtf"), "T1", "M1", "V1")
        Assert.NotNull(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.ExceptionCode.NoConverterForThisType, oRet.DocManagerExceptionCode)
        Assert.Contains("of type ""RTF""", oRet.DocManagerAdditionalOutput)

        ' Unlike the broken files in ReportsWordAndExcelFailing, this one lacks even a zip
        ' signature.
        File.WriteAllText(Path.Combine(sFolder, "Broken.docx"), "not a package")
        oRet = DocManager.SetEvlavelDocumentProperties(Path.Combine(sFolder, "Broken.docx"), "T1", "M1", "V1")
        Assert.NotNull(oRet.DocManagerException)
    End Sub

    ''' <summary>
    ''' In RTF, {\b ent} bolds only ent, so the field is split over runs. The result is Letter.docx
    ''' in the target folder, with an evlavel.xml part linked once from _rels/.rels and the field
    ''' joined again.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_RtfGivesAStampedDocxWithTheSplitFieldInOneRun()
        Dim sFolder As String = NewFolder()
        Dim sTarget As String = NewFolder()
        MakeRtf(Path.Combine(sFolder, "Letter.rtf"), "Dear [Cli{\b ent}Name],")

        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Letter.rtf", sTarget)
        Assert.Null(oRet.DocManagerException)
        Dim sOut As String = Path.Combine(sTarget, "Letter.docx")
        Assert.Equal(sOut, oRet.Output)
        Assert.NotNull(ReadPart(sOut, "evlavel.xml"))
        Assert.Equal(1, ReadPart(sOut, "_rels/.rels").SelectNodes("//*[@Target='evlavel.xml']").Count)
        Assert.Contains("Dear [ClientName],", Texts(sOut, "word/document.xml"))
    End Sub

    ''' <summary>
    ''' Header and footer parts are merged like the body. With an empty target, the .docx is written
    ''' beside the .rtf.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_MergesSplitFieldsInHeaderAndFooter()
        Dim sFolder As String = NewFolder()
        MakeRtf(Path.Combine(sFolder, "Letter.rtf"), "Dear client,", "Head [Hea{\b der}Field]", "Foot [Foo{\b ter}Field]")

        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Letter.rtf", "")
        Assert.Null(oRet.DocManagerException)
        Dim sOut As String = Path.Combine(sFolder, "Letter.docx")
        Assert.Contains("Head [HeaderField]", Texts(sOut, "word/header1.xml"))
        Assert.Contains("Foot [FooterField]", Texts(sOut, "word/footer1.xml"))
    End Sub

    ''' <summary>
    ''' Four paragraphs cover several cases: two split fields in one paragraph, a split field beside
    ''' a whole one, a whole field with a split one after a tab and line break, and a field that
    ''' closes in a run also holding a tab.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_MergesTwoSplitFieldsInOneParagraphAndLeavesTheRunsAroundThem()
        Dim sFolder As String = NewFolder()
        MakeRtf(Path.Combine(sFolder, "Letter.rtf"), "Dear [Cli{\b ent}Name] of [Mat{\b ter}] and {\b more}\par Dear [Cli{\b ent}Name] of [X] and {\b more}\par Dear [Client] plain {\b bold}\tab more\line [Mat{\b ter}]" &
                "\par Dear [Cli{\b ent}Name] of [Mat{\b ter}]\tab Ref {\b more}")

        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Letter.rtf", "")
        Assert.Null(oRet.DocManagerException)
        Dim oTexts As List(Of String) = Texts(oRet.Output, "word/document.xml")
        ' Runs outside any field keep their own formatting, so each bold more or bold stays a
        ' separate string. No string stands for a tab or line break, so the third paragraph gives
        ' four strings. The fourth is compared joined, fixing only its text.
        Assert.Equal(New String() {"Dear [ClientName] of [Matter] and ", "more", "Dear [ClientName] of [X] and ", "more", "Dear [Client] plain ", "bold", "more", "[Matter]"},
                     oTexts.GetRange(0, 8))
        ' The field closes in a run that holds a tab too: nothing of that run may be lost.
        Assert.Equal("Dear [ClientName] of [Matter]Ref more", String.Concat(oTexts.Skip(8)))
    End Sub

    ''' <summary>
    ''' A conversion's own .docx carries a stamp that agrees with its file time. Converting it again
    ''' reports FileAlreadyConvertedSuccessfully and leaves its bytes as they were.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_DoesNotConvertItsOwnResultAgain()
        Dim sFolder As String = NewFolder()
        MakeRtf(Path.Combine(sFolder, "Letter.rtf"), "Dear [Cli{\b ent}Name],")
        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Letter.rtf", "")
        Assert.Null(oRet.DocManagerException)
        Dim bBefore As Byte() = File.ReadAllBytes(oRet.Output)

        oRet = DocManager.ConvertDocument(sFolder & "\Letter.docx", "")
        Assert.Null(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully, oRet.DocManagerAdditionalOutputCode)
        Assert.Equal(bBefore, File.ReadAllBytes(Path.Combine(sFolder, "Letter.docx")))
    End Sub

    ''' <summary>
    ''' The same stamped package with a file time five minutes past its stamp counts as changed. It
    ''' is converted in place and reports Info. Its split field is merged, its stamp replaced, and
    ''' the evlavel.xml relationship not duplicated.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_ConvertsADocxWrittenAfterItsStamp()
        Dim sFolder As String = NewFolder()
        Dim sFile As String = Path.Combine(sFolder, "Letter.docx")
        MakeDocx(sFile, SplitField, Stamp)
        File.SetLastWriteTime(sFile, StampTime.AddMinutes(5))

        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Letter.docx", "")
        Assert.Null(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.AdditionalOutputCode.Info, oRet.DocManagerAdditionalOutputCode)
        Assert.Contains("Dear [ClientName],", Texts(sFile, "word/document.xml"))
        ' lastevlavelsave is the attribute on evlavel.xml's root that holds the stamp.
        Assert.NotEqual(Stamp, ReadPart(sFile, "evlavel.xml").DocumentElement.GetAttribute("lastevlavelsave"))
        Assert.Equal(1, ReadPart(sFile, "_rels/.rels").SelectNodes("//*[@Target='evlavel.xml']").Count)
    End Sub

    ''' <summary>
    ''' A .csv becomes Data.xlsx in the target folder, with the stamp part added and the cell text
    ''' kept in the shared strings.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_CsvGivesAStampedXlsx()
        Dim sFolder As String = NewFolder()
        Dim sTarget As String = NewFolder()
        File.WriteAllText(Path.Combine(sFolder, "Data.csv"), "Name,Value" & vbLf & "[Client],1" & vbLf)

        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Data.csv", sTarget)
        Assert.Null(oRet.DocManagerException)
        Dim sOut As String = Path.Combine(sTarget, "Data.xlsx")
        Assert.Equal(sOut, oRet.Output)
        Assert.NotNull(ReadPart(sOut, "evlavel.xml"))
        Assert.Contains("[Client]", Texts(sOut, "xl/sharedStrings.xml"))
    End Sub

    ''' <summary>
    ''' Workbook fields use braces where the document tests use square brackets.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_MergesASplitRichTextSharedString()
        Dim sFolder As String = NewFolder()
        MakeXlsx(Path.Combine(sFolder, "Book.xlsx"), "<r><t>Dear {Cli</t></r><r><rPr><b/></rPr><t>ent</t></r><r><t xml:space=""preserve"">Name} of {X} and </t></r><r><rPr><b/></rPr><t>bold</t></r>" &
                 "<r><t xml:space=""preserve""> {Mat</t></r><r><rPr><b/></rPr><t>ter</t></r><r><t>} of {Y</t></r><r><rPr><i/></rPr><t>ear}</t></r><r><rPr><b/></rPr><t>end</t></r>")

        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Book.xlsx", "")
        Assert.Null(oRet.DocManagerException)
        ' Dear {Cli, bold ent and Name} of {X} and are joined into one string, and bold bold stays
        ' apart. Then {Mat, ter, } of {Y and italic ear} are joined, so one field's close runs
        ' straight into the next field's open. Bold end stays apart.
        Assert.Equal(New String() {"Dear {ClientName} of {X} and ", "bold", " {Matter} of {Year}", "end"}, Texts(Path.Combine(sFolder, "Book.xlsx"), "xl/sharedStrings.xml"))
    End Sub

    ''' <summary>
    ''' A .docx and an .ods that start with a zip signature but are not packages are expected to
    ''' fail inside Word or Excel. Both are reported as MicrosoftApplicationError.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_ReportsWordAndExcelFailing()
        Dim sFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(sFolder, "Broken.docx"), "PK" & Chr(3) & Chr(4) & "not a package")
        File.WriteAllText(Path.Combine(sFolder, "Broken.ods"), "PK" & Chr(3) & Chr(4) & "not a package")

        Dim oRet As DocManagerResult = DocManager.ConvertDocument(sFolder & "\Broken.docx", "")
        Assert.NotNull(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.ExceptionCode.MicrosoftApplicationError, oRet.DocManagerExceptionCode)

        oRet = DocManager.ConvertDocument(sFolder & "\Broken.ods", "")
        Assert.NotNull(oRet.DocManagerException)
        Assert.Equal(DocManagerResult.ExceptionCode.MicrosoftApplicationError, oRet.DocManagerExceptionCode)
    End Sub

    ''' <summary>
    ''' The bespoke tokens are shared DocManager state. They are cleared in Finally so that a
    ''' failing call cannot leave &lt;&lt; and &gt;&gt; set for the tests that follow.
    ''' </summary>
    <Fact>
    Public Sub ConvertDocument_MergesTheBespokeTokens()
        Dim sFolder As String = NewFolder()
        MakeRtf(Path.Combine(sFolder, "Letter.rtf"), "Dear <<Cli{\b ent}Name>>,")
        Dim oRet As DocManagerResult
        DocManager.BespokeStartToken = "<<"
        DocManager.BespokeEndToken = ">>"
        Try
            oRet = DocManager.ConvertDocument(sFolder & "\Letter.rtf", "")
        Finally
            DocManager.BespokeStartToken = Nothing
            DocManager.BespokeEndToken = Nothing
        End Try
        Assert.Null(oRet.DocManagerException)
        Assert.Contains("Dear <<ClientName>>,", Texts(oRet.Output, "word/document.xml"))
    End Sub

    ''' <summary>A paragraph holding a DOCPROPERTY field that shows sShown, or nothing when sShown is Nothing.</summary>
    Private Shared Function Field(ByVal sName As String, ByVal sShown As String) As String
        ' Builds a complex field from begin, instruction, separate, an optional result run and
        ' end, each in its own run. For example, Field("A", "x") shows x, while Field("A",
        ' Nothing) puts end straight after separate.
        Return "<w:p><w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve""> DOCPROPERTY " & sName &
            " \* MERGEFORMAT </w:instrText></w:r><w:r><w:fldChar w:fldCharType=""separate""/></w:r>" & If(sShown Is Nothing, "", "<w:r><w:t>" & sShown &
            "</w:t></w:r>") & "<w:r><w:fldChar w:fldCharType=""end""/></w:r></w:p>"
    End Function

    ''' <summary>The three properties, with pids 3, 4 and 5 and no others.</summary>
    Private Shared Sub AssertProperties(ByVal sFile As String, ByVal sTrack As String, ByVal sMatter As String, ByVal sVersion As String)
        ' Reads every child of the root in order, so one assertion checks the order, the pids and
        ' that no other property exists. For example, a stale second EvlavelTrackReference would
        ' give four entries.
        Dim oFound As New List(Of String)
        For Each oProperty As XmlElement In ReadPart(sFile, "docProps/custom.xml").DocumentElement.ChildNodes
            oFound.Add(oProperty.GetAttribute("pid") & " " & oProperty.GetAttribute("name") & "=" & oProperty.InnerText)
        Next
        Assert.Equal(New String() {"3 EvlavelTrackReference=" & sTrack, "4 EvlavelMatterReference=" & sMatter, "5 EvlavelVersionNumber=" & sVersion}, oFound)
    End Sub

    ''' <summary>Each DOCPROPERTY field's instruction carries its new value, and shows it.</summary>
    Private Shared Sub AssertFields(ByVal sFile As String, ByVal sTrack As String, ByVal sVersion As String)
        ' Only the first two instructions are checked, matching the track and version fields that
        ' Field built. Each new value sits after the property name, as in DOCPROPERTY
        ' EvlavelTrackReference T1 \* MERGEFORMAT.
        Dim oDoc As XmlDocument = ReadPart(sFile, "word/document.xml")
        Dim oNs As New XmlNamespaceManager(oDoc.NameTable)
        oNs.AddNamespace("w", W)
        Dim oInstr As XmlNodeList = oDoc.SelectNodes("//w:instrText", oNs)
        Assert.Equal(" DOCPROPERTY EvlavelTrackReference " & sTrack & " \* MERGEFORMAT ", oInstr(0).InnerText)
        Assert.Equal(" DOCPROPERTY EvlavelVersionNumber " & sVersion & " \* MERGEFORMAT ", oInstr(1).InnerText)
        Assert.Equal(New String() {sTrack, sVersion}, Texts(sFile, "word/document.xml"))
    End Sub

End Class
