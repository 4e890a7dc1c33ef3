Imports System.IO
Imports System.Xml
Imports Ionic.Zip

''' <summary>
''' Builds the tests' input files from small XML and reads parts back out of the results.
''' </summary>
Module Packages

    Public Const W As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
    Public Const S As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    Private Const R As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
    Private Const P As String = "http://schemas.openxmlformats.org/package/2006/relationships"

    ''' <summary>A new empty folder of its own for one test.</summary>
    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "DocManagerTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>A .docx holding sBody inside w:body, and a stamp when sStamp is given.</summary>
    Public Sub MakeDocx(ByVal sFile As String, ByVal sBody As String, Optional ByVal sStamp As String = Nothing)
        MakePackage(sFile, "word/document.xml", "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml",
                    R & "/officeDocument", "<w:document xmlns:w=""" & W & """><w:body>" & sBody & "</w:body></w:document>", sStamp, Nothing)
    End Sub

    ''' <summary>A one-cell .xlsx whose shared string is sSi (the inside of s:si), and a stamp when sStamp is given.</summary>
    Public Sub MakeXlsx(ByVal sFile As String, ByVal sSi As String, Optional ByVal sStamp As String = Nothing)
        Dim oParts As New Dictionary(Of String, String) From {
            {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""" & P & """><Relationship Id=""rId1"" Type=""" & R & "/worksheet"" Target=""worksheets/sheet1.xml""/>" &
                "<Relationship Id=""rId2"" Type=""" & R & "/sharedStrings"" Target=""sharedStrings.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", "<worksheet xmlns=""" & S & """><sheetData><row r=""1""><c r=""A1"" t=""s""><v>0</v></c></row></sheetData></worksheet>"},
            {"xl/sharedStrings.xml", "<sst xmlns=""" & S & """ count=""1"" uniqueCount=""1""><si>" & sSi & "</si></sst>"}}
        MakePackage(sFile, "xl/workbook.xml", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml", R & "/officeDocument",
                    "<workbook xmlns=""" & S & """ xmlns:r=""" & R & """><sheets><sheet name=""S"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>", sStamp, oParts)
    End Sub

    Private Sub MakePackage(ByVal sFile As String, ByVal sMain As String, ByVal sMainType As String, ByVal sRelType As String, ByVal sMainXml As String,
                            ByVal sStamp As String, ByVal oParts As Dictionary(Of String, String))
        Using oZip As New ZipFile()
            oZip.AddEntry("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types"">" &
                "<Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/>" &
                "<Override PartName=""/" & sMain & """ ContentType=""" & sMainType & """/></Types>")
            oZip.AddEntry("_rels/.rels", "<Relationships xmlns=""" & P & """><Relationship Id=""rId1"" Type=""" & sRelType & """ Target=""" & sMain & """/></Relationships>")
            oZip.AddEntry(sMain, sMainXml)
            If oParts IsNot Nothing Then
                For Each oPart As KeyValuePair(Of String, String) In oParts
                    oZip.AddEntry(oPart.Key, oPart.Value)
                Next
            End If
            If sStamp IsNot Nothing Then oZip.AddEntry("evlavel.xml", "<evlavel lastevlavelsave=""" & sStamp & """/>")
            oZip.Save(sFile)
        End Using
    End Sub

    ''' <summary>An .rtf letter whose body, header and footer are given as RTF text.</summary>
    Public Sub MakeRtf(ByVal sFile As String, ByVal sBody As String, Optional ByVal sHeader As String = "", Optional ByVal sFooter As String = "")
        File.WriteAllText(sFile, "{\rtf1\ansi{\fonttbl{\f0 Arial;}}{\header\pard " & sHeader & "\par}{\footer\pard " & sFooter & "\par}\pard " & sBody & "\par}")
    End Sub

    ''' <summary>One part of a package as an XmlDocument, or Nothing when the package lacks it.</summary>
    Public Function ReadPart(ByVal sFile As String, ByVal sPart As String) As XmlDocument
        Using oZip As ZipFile = ZipFile.Read(sFile)
            If Not oZip.ContainsEntry(sPart) Then Return Nothing
            Using oStream As New MemoryStream()
                oZip(sPart).Extract(oStream)
                oStream.Position = 0
                Dim oDoc As New XmlDocument()
                oDoc.Load(oStream)
                Return oDoc
            End Using
        End Using
    End Function

    ''' <summary>The text of every w:t (docx) or s:t (xlsx) in a part, one string each.</summary>
    Public Function Texts(ByVal sFile As String, ByVal sPart As String) As List(Of String)
        Dim oDoc As XmlDocument = ReadPart(sFile, sPart)
        Dim oNs As New XmlNamespaceManager(oDoc.NameTable)
        oNs.AddNamespace("w", W)
        oNs.AddNamespace("s", S)
        Dim oTexts As New List(Of String)
        For Each oNode As XmlNode In oDoc.SelectNodes("//w:t | //s:t", oNs)
            oTexts.Add(oNode.InnerText)
        Next
        Return oTexts
    End Function

End Module
