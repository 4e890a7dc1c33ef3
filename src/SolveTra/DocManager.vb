Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports Ionic.Zip
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace SolveTra
''' <summary>
''' The main DocManager class
''' </summary>
Public Class DocManager

    ''' <summary>
    ''' Shared fields, so each token is one setting for the whole process and is seen by every
    ''' caller.
    ''' </summary>
    Private Shared _BespokeStartToken As String
    Private Shared _BespokeEndToken As String

    ''' <summary>
    ''' Gets or sets the bespoke start token. This is used in the Document Assembly XML Merge process to merge XML for items
    ''' in the document which aren't written as actual Document Assembly fields. For example an admin may add a cost schedule
    ''' to a firm's standard set of documentation which needs filling in - it may be coded like [COST1] rather than as a 
    ''' fully-fledged Document Assembly field. In this instance, the bespoke start token can be set to "[". If not set, any
    ''' item starting with "[" will not be assumed to be end of the current run, even if not identified as a Document Assembly
    ''' field. The bespoke start token for items not coded as Document Assembly fields must match the bespoke end token as well
    ''' </summary>
    ''' <value>The text of the bespoke start token</value>
    ''' <returns>The text of the bespoke start token</returns>
    ''' <remarks>It may be advantageous to have a separate DocManager-based app run on the server which sets these variables to
    ''' what is appropriate to the firm's standard templates</remarks>
    Public Shared Property BespokeStartToken() As String
        Get
            Return _BespokeStartToken
        End Get
        Set(ByVal value As String)
            _BespokeStartToken = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the bespoke end token. This is used in the Document Assembly XML Merge process to merge XML for items
    ''' in the document which aren't written as actual Document Assembly fields. For example an admin may add a cost schedule
    ''' to a firm's standard set of documentation which needs filling in - it may be coded like [COST1] rather than as a 
    ''' fully-fledged Document Assembly field. In this instance, the bespoke end token can be set to "]". If not set, any
    ''' item starting with "[" will not be assumed to be end of the current run, even if not identified as a Document Assembly
    ''' field. The bespoke end token for items not coded as Document Assembly fields must match the bespoke start token as well
    ''' </summary>
    ''' <value>The text of the bespoke end token</value>
    ''' <returns>The text of the bespoke end token</returns>
    ''' <remarks>It may be advantageous to have a separate DocManager-based app run on the server which sets these variables to
    ''' what is appropriate to the firm's standard templates</remarks>
    Public Shared Property BespokeEndToken() As String
        Get
            Return _BespokeEndToken
        End Get
        Set(ByVal value As String)
            _BespokeEndToken = value
        End Set
    End Property

    ''' <summary>
    ''' Generic method to convert a document to the correct format and store it in a specified location. Note that the converted
    ''' version is held in a sub-folder (called "Temp") of the user's standard Application Data folder
    ''' </summary>
    ''' <param name="sOriginal">A string holding the full path and name of the original document</param>
    ''' <param name="sPath">A string holding the full path for the new document. This can be blank, in which case
    ''' the new document is saved in the same folder as the original</param>
    ''' <returns>A DocManagerResult object, having been populated with the path of the new document (in the
    ''' DocManagerResult.Output property) if successful. If unsuccessful an error is returned in the
    ''' DocManagerResult.DocManagerException property.</returns>
    ''' <remarks>This function selects an appropriate function to complete the actual work having
    ''' identified the required output format and the original format.</remarks>
    Public Shared Function ConvertDocument(ByVal sOriginal As String, ByVal sPath As String) As DocManagerResult
        Dim oRet As DocManagerResult
        Dim sExtension As String

        ' First get the file extension from the original file
        If sOriginal.LastIndexOf(".") < 0 Then
            sExtension = String.Empty
        Else
            sExtension = sOriginal.Substring(sOriginal.LastIndexOf(".") + 1).ToUpper
        End If

        ' These lists must stay in step with the type checks inside ConvertToDOCX and
        ' ConvertToXLSX, which reject anything else.
        Select Case sExtension
            Case "HTM", "HTML", "DOCX", "DOC", "RTF", "TXT", "WPS", "ODT"
                'Documents to be converted to .docx
                Return ConvertToDOCX(sOriginal, sPath)
            Case "XLS", "XLSX", "CSV", "ODS"
                'Documents to be converted to .xlsx
                Return ConvertToXLSX(sOriginal, sPath)
            Case Else
                oRet = New DocManagerResult
                oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
                oRet.DocManagerException = New Exception("There is no converter for this type of document")
                oRet.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
                If sExtension = String.Empty Then
                    oRet.DocManagerAdditionalOutput = "Cannot convert document " & sOriginal & ". It contains no extension so we cannot establish its type"
                Else
                    oRet.DocManagerAdditionalOutput = "Cannot convert document " & sOriginal & " of type """ & sExtension & """"
                End If
                Return oRet
        End Select

    End Function

    ''' <summary>
    ''' Method to convert a document to .docx format and store it in a specified location. Note that the converted
    ''' version is held in a sub-folder (called "Temp") of the user's standard Application Data folder
    ''' </summary>
    ''' <param name="sOriginal">A string holding the full path and name of the original document</param>
    ''' <param name="sPath">A string holding the full path for the new document. This can be blank, in which case
    ''' the new document is saved in the same folder as the original</param>
    ''' <returns>A DocManagerResult object, having been populated with the path of the new document (in the
    ''' DocManagerResult.Output property) if successful. If unsuccessful an error is returned in the
    ''' DocManagerResult.DocManagerException property.</returns>
    ''' <remarks>This function can convert the following file types to .docx:
    ''' <ul><li>Microsoft Word document</li><li>.rtf documents</li>
    ''' <li>Open Document Text documents</li><li>Microsoft Works (.wps) documents</li>
    ''' <li>Text (.txt) documents</li><li>HTML (.htm and .html) documents</li>
    ''' </ul>Note that one of the major objectives of this function is to merge the document.xml runs so that
    ''' any Document Assembly formatted fields are not split into multiple runs by Word when it converts other file
    ''' types to .docx.</remarks>
    Public Shared Function ConvertToDOCX(ByVal sOriginal As String, ByVal sPath As String) As DocManagerResult

        ' Word never opens the original; it works on a copy in the temp folder. Every exit after
        ' CreateTempPath removes that folder, either directly or under errcheck.
        Dim oWordObject As Word.Application = Nothing
        Dim oTempDoc As Word.Document = Nothing
        Dim oRet As New DocManagerResult
        Dim oTempRet As DocManagerResult
        Dim sTempFolder As String = String.Empty
        Dim sCopyOfOriginal As String
        Dim sConvertedFile As String
        Dim bProofingOptionsSaved As Boolean
        Dim bCheckGrammarAsYouType As Boolean
        Dim bCheckGrammarWithSpelling As Boolean
        Dim bContextualSpeller As Boolean
        Dim bCheckSpellingAsYouType As Boolean
        Dim sFileName As String
        Dim sFilePath As String
        Dim sFileExtension As String
        Dim sFinalFile As String
        Dim sFinalFileExtension As String

        ' This function deals primarily with any file which can be opened and saved producing XML in Word 2003, 
        ' 2007 or 2010 format. At present, we deal with the following:
        ' - .doc (Microsoft Word)
        ' - .rtf (Rich Text Format)
        ' - .odt (Open Document Text)
        ' - .wps (Microsoft Works)
        ' - .txt (Text)
        ' - .htm and .html (HTML)

        ' 1. Create a temporary directory (or set of subs) for conversion
        ' 2. Extract the file name
        ' 3. Open and save the original in Word 2007-2010 format in the sub-directory using Word (than can open the above list)
        ' 4. If successful, open the docx file using DotNetZip, unzip it to a temporary directory and merge the runs for main text,
        '    headers, footers and footnotes/endnotes
        ' 5. If successful, save using DotNetZIP and move the file to the final location (and delete the temporary stuff).

        oTempRet = CreateTempPath()
        ' On failure, CreateTempPath's own result is returned, so its CurrentAction names the
        ' failing step.
        If oTempRet.DocManagerException IsNot Nothing Then
            Return oTempRet
        Else
            sTempFolder = oTempRet.Output
        End If
        oTempRet = Nothing

        oRet.CurrentAction = "Extract File Name"
        sFileName = String.Empty
        sFilePath = String.Empty
        ' Each check helper fills oRet and deletes the temp folder itself on failure, so this
        ' method only has to return.
        If Not ExtractFilePath(sOriginal, sTempFolder, oRet, sFileName, sFilePath) Then
            Return oRet
        End If

        oRet.CurrentAction = "Check target path"
        ' sPath is ByRef in CheckTargetPath. A blank target becomes the original's folder here,
        ' and every later Path.Combine with sPath depends on that.
        If Not CheckTargetPath(oRet, sTempFolder, sFilePath, sPath) Then
            Return oRet
        End If

        oRet.CurrentAction = "Check original file"
        If Not CheckOriginalFile(sOriginal, oRet, sTempFolder) Then
            Return oRet
        End If

        oRet.CurrentAction = "Extract File Extension"
        sFileExtension = String.Empty
        If Not ExtractFileExtension(sOriginal, sTempFolder, sFileName, oRet, sFileExtension) Then
            Return oRet
        Else
            ' We'll have a short cut here. If the original document is a .docx, we simply
            ' extract the evlavel XML and save it back again.

            sFinalFileExtension = sFileExtension.ToUpper
        End If

        oRet.CurrentAction = "Check file type"
        ' Repeats the list in ConvertDocument because this method is Public and can be called
        ' directly.
        Select Case sFinalFileExtension
            Case "HTM", "HTML", "DOCX", "DOC", "RTF", "TXT", "WPS", "ODT"
                'Documents to be converted to .docx
            Case Else
                Dim oExcept As New Exception("Cannot convert a document of type " & sFinalFileExtension & " to DOCX")
                oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
                oRet.DocManagerException = oExcept
                Try
                    If IO.Directory.Exists(sTempFolder) Then
                        IO.Directory.Delete(sTempFolder, True)
                    End If
                Catch
                End Try
                Return oRet
        End Select

        ' Make sure the final file name is the right extension.
        sFinalFile = String.Empty

        oRet.CurrentAction = "Check if already DOCX"

        If sFinalFileExtension = "DOCX" Then

            ' Get the final file name

            sFinalFile = IO.Path.Combine(sPath, sFileName)

            ' Check if the final file exists
            ' If it does exist, we need to check whether we need to update the
            ' evlavel document properties
            ' If it doesn't exist, we need to copy the original file into position

            Dim oEvlavelXML As XmlDocument = GetEvlavelXML(sOriginal, sTempFolder)
            Dim dt As Date = IO.File.GetLastWriteTime(sOriginal)
            Dim bd As Int64
            Dim od As Int64
            Dim od1 As Int64

            If oEvlavelXML IsNot Nothing Then
                'Get datestamp from evlavel.xml and compare to date last modified
                Dim oElem As XmlElement = oEvlavelXML.SelectSingleNode("evlavel")
                ' Expects a root evlavel element with a numeric lastevlavelsave attribute;
                ' SetEvlavelXML, the only writer in this class, always writes both.
                Dim oAttr As XmlAttribute = oElem.Attributes.GetNamedItem("lastevlavelsave")
                ' The stamp is local time written as yyyyMMddHHmmssfff and read as a number, so
                ' its last three digits are milliseconds and the two before them are seconds.
                ' Within one minute a gap of 1000 is one second: ...05123 against ...05900 differs
                ' by 777 and counts as the same save.
                od = Convert.ToInt64(dt.ToString("yyyyMMddHHmmssfff"))
                bd = Convert.ToInt64(oAttr.Value)
                od1 = Math.Abs(od - bd)
                ' Over the limit means the file was written after it was stamped, so the stamp is
                ' dropped and the file goes through the full Word conversion again.
                If od1 > 1000 Then
                    ' Differ by more than a second so we all move on
                    ' to updating the evlavel XML
                    oEvlavelXML = Nothing
                End If
            End If

            If oEvlavelXML IsNot Nothing Then
                ' We already have evlavel XML to suggest that conversion has occurred,
                ' let's make sure it's been saved in the relevant file.

                Try
                    oRet.CurrentAction = "Check if already DOCX - check whether target = original"
                    ' Only the folders are compared. The file name is unchanged in this branch, so
                    ' equal folders mean sFinalFile is the original itself, and the attribute and
                    ' time changes below are applied to it.
                    If System.IO.Path.GetDirectoryName(sOriginal) = System.IO.Path.GetDirectoryName(sFinalFile) Then
                        ' Original location and target location are the same. No need to copy
                        oRet.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully
                        oRet.DocManagerAdditionalOutput = "File has already been converted successfully"
                    Else
                        ' Different locations. Copy over the original file
                        IO.File.Copy(sOriginal, sFinalFile, True)
                        oRet.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation
                        oRet.DocManagerAdditionalOutput = "Original file was converted successfully. Copied to new location."
                        oRet.Output = sFinalFile
                    End If

                    ' Make sure final file is not read only and has the correct timestamp
                    IO.File.SetAttributes(sFinalFile, IO.FileAttributes.Normal)
                    ' File.SetLastWriteTime needs write access to the file, so the read-only flag
                    ' is cleared first. Setting the time to the original's keeps it matching the
                    ' stamp for the next call.
                    IO.File.SetLastWriteTime(sFinalFile, dt)

                    ' Finally, delete the temp path
                    Try
                        If IO.Directory.Exists(sTempFolder) Then
                            IO.Directory.Delete(sTempFolder, True)
                        End If
                    Catch
                    End Try
                    ' We've done what we're there to do
                    Return oRet
                Catch ex As Exception
                    oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
                    oRet.DocManagerException = ex
                    Try
                        If IO.Directory.Exists(sTempFolder) Then
                            IO.Directory.Delete(sTempFolder, True)
                        End If
                    Catch
                    End Try
                    Return oRet
                End Try
            End If
        End If

        oRet.CurrentAction = "Copy Original file to Temporary location"
        sCopyOfOriginal = String.Empty
        sConvertedFile = String.Empty
        Try
            sCopyOfOriginal = IO.Path.Combine(sTempFolder, sFileName)
            ' The copy keeps the original's name. For a .docx that is also the converted path, so
            ' Word saves over the file it has open.
            IO.File.Copy(sOriginal, sCopyOfOriginal, True)

            Dim iDot As Integer = sFileName.LastIndexOf(".")
            If iDot < 0 Then
                sConvertedFile = IO.Path.Combine(sTempFolder, sFileName & ".docx")
                sFinalFile = IO.Path.Combine(sPath, sFileName & ".docx")
            Else
                ' Only the last extension is replaced, so "report.v2.rtf" becomes
                ' "report.v2.docx".
                sConvertedFile = IO.Path.Combine(sTempFolder, sFileName.Substring(0, iDot) & ".docx")
                sFinalFile = IO.Path.Combine(sPath, sFileName.Substring(0, iDot) & ".docx")
            End If
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTempFolder) Then
                    IO.Directory.Delete(sTempFolder, True)
                End If
            Catch
            End Try
            Return oRet
        End Try

        oRet.CurrentAction = "Make sure temporary copy is not read only"
        Try
            ' Clears a read-only flag copied from the original, so Word can open the copy for
            ' editing.
            IO.File.SetAttributes(sCopyOfOriginal, IO.FileAttributes.Normal)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTempFolder) Then
                    IO.Directory.Delete(sTempFolder, True)
                End If
            Catch
            End Try
            Return oRet
        End Try

        oRet.CurrentAction = "Create Word Application Object"
        Try
            ' Created from the CLSID and cast to Word.Application. A failure here returns before
            ' any document is open, so only the temp folder needs removing.
            Dim oType As Type = System.Type.GetTypeFromCLSID(New Guid("000209FF-0000-0000-C000-000000000046"))
            oWordObject = CType(Activator.CreateInstance(oType), Word.Application)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTempFolder) Then
                    IO.Directory.Delete(sTempFolder, True)
                End If
            Catch
            End Try
            Return oRet
        End Try

        oRet.CurrentAction = "Open temporary copy"
        Try
            ' Positional arguments: ConfirmConversions False, so Word picks the converter without
            ' asking, and ReadOnly False.
            oTempDoc = oWordObject.Documents.Open(sCopyOfOriginal, False, False)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        bProofingOptionsSaved = False
        oRet.CurrentAction = "Unset problematic application settings"
        Try
            oWordObject.ResetIgnoreAll()
            CType(oTempDoc, Word._Document).Range.NoProofing = True
            oTempDoc.ShowGrammaticalErrors = False
            oTempDoc.ShowSpellingErrors = False
            oTempDoc.SpellingChecked = True
            oTempDoc.GrammarChecked = True

            ' Application options apply beyond this document, so each is read before it is cleared
            ' and written back after the save.
            bCheckGrammarAsYouType = oWordObject.Options.CheckGrammarAsYouType
            oWordObject.Options.CheckGrammarAsYouType = False
            bCheckGrammarWithSpelling = oWordObject.Options.CheckGrammarWithSpelling
            oWordObject.Options.CheckGrammarWithSpelling = False
            bContextualSpeller = oWordObject.Options.ContextualSpeller
            oWordObject.Options.ContextualSpeller = False
            bCheckSpellingAsYouType = oWordObject.Options.CheckSpellingAsYouType
            oWordObject.Options.CheckSpellingAsYouType = False
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try
        ' Set only after all four values were read, so the restore never writes back values that
        ' were not captured.
        bProofingOptionsSaved = True

        oRet.CurrentAction = "Save Temporary Docx"
        Try
            CType(oTempDoc, Word._Document).SaveAs2(sConvertedFile, Word.WdSaveFormat.wdFormatDocumentDefault)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        oRet.CurrentAction = "Close Temporary Docx"
        Try
            ' The cast to Word._Document selects the Close method rather than the event of the
            ' same name. Closing without saving leaves the .docx exactly as SaveAs2 wrote it.
            CType(oTempDoc, Word._Document).Close(Word.WdSaveOptions.wdDoNotSaveChanges)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        'Close/Dispose Word object
        Try
            ' Each released reference is set to Nothing below, so the same steps under errcheck,
            ' reached by falling through on success, do nothing.
            Try
                If oTempDoc IsNot Nothing Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oTempDoc)
            Catch
            End Try
        Catch
        End Try
        Try
            oTempDoc = Nothing
        Catch
        End Try
        Try
            If bProofingOptionsSaved Then
                bProofingOptionsSaved = False
                oWordObject.Options.CheckSpellingAsYouType = bCheckSpellingAsYouType
                oWordObject.Options.ContextualSpeller = bContextualSpeller
                oWordObject.Options.CheckGrammarWithSpelling = bCheckGrammarWithSpelling
                oWordObject.Options.CheckGrammarAsYouType = bCheckGrammarAsYouType
            End If
        Catch
        End Try
        Try
            If Not oWordObject Is Nothing Then
                ' The cast to Word._Application selects the Quit method rather than the event of
                ' the same name.
                CType(oWordObject, Word._Application).Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
            End If
        Catch
        End Try
        Try
            If oWordObject IsNot Nothing Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWordObject)
        Catch
        End Try
        Try
            oWordObject = Nothing
        Catch
        End Try

        ' Now the magic.

        ' Write the evlavel design XML
        Try
            Dim exEvlavel As Exception
            ' SetEvlavelXML and MergeDocXRuns each open and save sConvertedFile as a zip in turn,
            ' after Word has let go of it.
            exEvlavel = SetEvlavelXML(sConvertedFile, sTempFolder)
            If exEvlavel IsNot Nothing Then
                oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ArchiveHandlerError
                oRet.DocManagerException = exEvlavel
                GoTo errcheck
            End If
        Catch ex As Exception
        End Try

        ' Combine the runs in the docx
        Try
            Dim exRun As Exception
            exRun = MergeDocXRuns(sConvertedFile, sTempFolder)
            If exRun IsNot Nothing Then
                oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ParseError
                oRet.DocManagerException = exRun
                GoTo errcheck
            End If
        Catch ex As Exception
        End Try

        Try
            ' Overwrites any existing file of the same name at the target.
            IO.File.Copy(sConvertedFile, sFinalFile, True)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        oRet.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.Info
        oRet.DocManagerAdditionalOutput = "File saved as: " & sFinalFile
        oRet.Output = sFinalFile

' Reached by GoTo after any failure once Word was started, and by falling through on success. Each
' step has its own Try, so one failure does not stop the rest, and the temp folder is always
' removed last.
errcheck:
        Try
            If oTempDoc IsNot Nothing Then
                CType(oTempDoc, Word._Document).Close(Word.WdSaveOptions.wdDoNotSaveChanges)
            End If
        Catch
        End Try
        Try
            If oTempDoc IsNot Nothing Then
                Marshal.FinalReleaseComObject(oTempDoc)
            End If
        Catch
        End Try
        Try
            oTempDoc = Nothing
        Catch
        End Try
        Try
            If Not oWordObject Is Nothing Then
                CType(oWordObject, Word._Application).Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
            End If
        Catch
        End Try
        Try
            If oWordObject IsNot Nothing Then Marshal.FinalReleaseComObject(oWordObject)
        Catch
        End Try
        Try
            oWordObject = Nothing
        Catch
        End Try
        Try
            If IO.Directory.Exists(sTempFolder) Then
                IO.Directory.Delete(sTempFolder, True)
            End If
        Catch
        End Try
        Return oRet

    End Function

    ''' <summary>
    ''' Method to convert a document to .xlsx format and store it in a specified location. Note that the converted
    ''' version is held in a sub-folder (called "Temp") of the user's standard Application Data folder
    ''' </summary>
    ''' <param name="sOriginal">A string holding the full path and name of the original document</param>
    ''' <param name="sPath">A string holding the full path for the new document. This can be blank, in which case
    ''' the new document is saved in the same folder as the original</param>
    ''' <returns>A DocManagerResult object, having been populated with the path of the new document (in the
    ''' DocManagerResult.Output property) if successful. If unsuccessful an error is returned in the
    ''' DocManagerResult.DocManagerException property.</returns>
    ''' <remarks>This function can convert the following file types to .xlsx:
    ''' <ul><li>Microsoft Excel document</li>
    ''' <li>Open Document Spreadsheet documents</li>
    ''' <li>Comma-separated value (CSV) documents</li>
    ''' </ul></remarks>
    Public Shared Function ConvertToXLSX(ByVal sOriginal As String, ByVal sPath As String) As DocManagerResult

        Dim oExcelObject As Excel.Application = Nothing
        Dim oTempDoc As Excel.Workbook = Nothing
        Dim oRet As New DocManagerResult
        Dim oTempRet As DocManagerResult
        Dim sTempFolder As String = String.Empty
        Dim sCopyOfOriginal As String
        Dim sConvertedFile As String
        Dim sFileName As String
        Dim sFilePath As String
        Dim sFileExtension As String
        Dim sFinalFile As String
        Dim sFinalFileExtension As String

        ' This function deals primarily with any file which can be opened and saved producing XML in Excel 2007 or 2010 format.
        ' At present, we deal with the following:
        ' - .xls (Microsoft Excel)
        ' - .csv (comma-separated value files)
        ' - .ods (Open Document Spreadsheet)

        ' 1. Create a temporary directory (or set of subs) for conversion
        ' 2. Extract the file name
        ' 3. Open and save the original in Excel 2007-2010 format in the sub-directory using Excel
        ' 4. If successful, open the xlsx file using DotNetZip, unzip it to a temporary directory and merge the runs
        '    in the shared strings
        ' 5. If successful, save using DotNetZIP and move the file to the final location (and delete the temporary stuff).

        oTempRet = CreateTempPath()
        If oTempRet.DocManagerException IsNot Nothing Then
            Return oTempRet
        Else
            sTempFolder = oTempRet.Output
        End If
        oTempRet = Nothing

        oRet.CurrentAction = "Extract File Name"
        sFileName = String.Empty
        sFilePath = String.Empty
        If Not ExtractFilePath(sOriginal, sTempFolder, oRet, sFileName, sFilePath) Then
            Return oRet
        End If

        oRet.CurrentAction = "Check target path"
        If Not CheckTargetPath(oRet, sTempFolder, sFilePath, sPath) Then
            Return oRet
        End If

        oRet.CurrentAction = "Check original file"
        If Not CheckOriginalFile(sOriginal, oRet, sTempFolder) Then
            Return oRet
        End If

        oRet.CurrentAction = "Extract File Extension"
        sFileExtension = String.Empty
        If Not ExtractFileExtension(sOriginal, sTempFolder, sFileName, oRet, sFileExtension) Then
            Return oRet
        Else
            ' We'll have a short cut here. If the original document is a .xlsx, we simply
            ' extract the evlavel XML and save it back again.

            sFinalFileExtension = sFileExtension.ToUpper
        End If

        oRet.CurrentAction = "Check file type"
        Select Case sFinalFileExtension
            Case "XLS", "XLSX", "CSV", "ODS"
                'Documents to be converted to .xlsx
            Case Else
                Dim oExcept As New Exception("Cannot convert a document of type " & sFinalFileExtension & " to XLSX")
                oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
                oRet.DocManagerException = oExcept
                Try
                    If IO.Directory.Exists(sTempFolder) Then
                        IO.Directory.Delete(sTempFolder, True)
                    End If
                Catch
                End Try
                Return oRet
        End Select

        ' Make sure the final file name is the right extension.
        sFinalFile = String.Empty

        oRet.CurrentAction = "Check if already XLSX"

        ' Same already-converted shortcut as ConvertToDOCX, using the same stamp and the same
        ' one-second rule.
        If sFinalFileExtension = "XLSX" Then

            ' Get the final file name

            sFinalFile = IO.Path.Combine(sPath, sFileName)

            ' Check if the final file exists
            ' If it does exist, we need to check whether we need to update the
            ' evlavel document properties
            ' If it doesn't exist, we need to copy the original file into position

            Dim oEvlavelXML As XmlDocument = GetEvlavelXML(sOriginal, sTempFolder)
            Dim dt As Date = IO.File.GetLastWriteTime(sOriginal)
            Dim bd As Int64
            Dim od As Int64
            Dim od1 As Int64

            If oEvlavelXML IsNot Nothing Then
                'Get datestamp from evlavel.xml and compare to date last modified
                Dim oElem As XmlElement = oEvlavelXML.SelectSingleNode("evlavel")
                Dim oAttr As XmlAttribute = oElem.Attributes.GetNamedItem("lastevlavelsave")
                od = Convert.ToInt64(dt.ToString("yyyyMMddHHmmssfff"))
                bd = Convert.ToInt64(oAttr.Value)
                od1 = Math.Abs(od - bd)
                If od1 > 1000 Then
                    ' Differ by more than a second so we all move on
                    ' to updating the evlavel XML
                    oEvlavelXML = Nothing
                End If
            End If

            If oEvlavelXML IsNot Nothing Then
                ' We already have evlavel XML to suggest that conversion has occurred,
                ' let's make sure it's been saved in the relevant file.

                Try
                    oRet.CurrentAction = "Check if already XLSX - check whether target = original"
                    If System.IO.Path.GetDirectoryName(sOriginal) = System.IO.Path.GetDirectoryName(sFinalFile) Then
                        ' Original location and target location are the same. No need to copy
                        oRet.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully
                        oRet.DocManagerAdditionalOutput = "File has already been converted successfully"
                    Else
                        ' Different locations. Copy over the original file
                        IO.File.Copy(sOriginal, sFinalFile, True)
                        oRet.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation
                        oRet.DocManagerAdditionalOutput = "Original file was converted successfully. Copied to new location."
                        oRet.Output = sFinalFile
                    End If

                    ' Make sure final file is not read only and has the correct timestamp
                    IO.File.SetAttributes(sFinalFile, IO.FileAttributes.Normal)
                    IO.File.SetLastWriteTime(sFinalFile, dt)

                    ' Finally, delete the temp path
                    Try
                        If IO.Directory.Exists(sTempFolder) Then
                            IO.Directory.Delete(sTempFolder, True)
                        End If
                    Catch
                    End Try
                    ' We've done what we're there to do
                    Return oRet
                Catch ex As Exception
                    oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
                    oRet.DocManagerException = ex
                    Try
                        If IO.Directory.Exists(sTempFolder) Then
                            IO.Directory.Delete(sTempFolder, True)
                        End If
                    Catch
                    End Try
                    Return oRet
                End Try
            End If
        End If

        oRet.CurrentAction = "Copy Original file to Temporary location"
        sCopyOfOriginal = String.Empty
        sConvertedFile = String.Empty
        Try
            sCopyOfOriginal = IO.Path.Combine(sTempFolder, sFileName)
            ' For a .xlsx input, the copy and the converted file share a path, so Excel saves over
            ' the workbook it has open.
            IO.File.Copy(sOriginal, sCopyOfOriginal, True)

            Dim iDot As Integer = sFileName.LastIndexOf(".")
            If iDot < 0 Then
                sConvertedFile = IO.Path.Combine(sTempFolder, sFileName & ".xlsx")
                sFinalFile = IO.Path.Combine(sPath, sFileName & ".xlsx")
            Else
                sConvertedFile = IO.Path.Combine(sTempFolder, sFileName.Substring(0, iDot) & ".xlsx")
                sFinalFile = IO.Path.Combine(sPath, sFileName.Substring(0, iDot) & ".xlsx")
            End If
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTempFolder) Then
                    IO.Directory.Delete(sTempFolder, True)
                End If
            Catch
            End Try
            Return oRet
        End Try

        oRet.CurrentAction = "Make sure temporary copy is not read only"
        Try
            IO.File.SetAttributes(sCopyOfOriginal, IO.FileAttributes.Normal)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTempFolder) Then
                    IO.Directory.Delete(sTempFolder, True)
                End If
            Catch
            End Try
            Return oRet
        End Try

        oRet.CurrentAction = "Create Excel Application Object"
        Try
            ' Created from the CLSID and cast to Excel.Application. A failure here returns before
            ' any workbook is open.
            Dim oType As Type = System.Type.GetTypeFromCLSID(New Guid("00024500-0000-0000-C000-000000000046"))
            oExcelObject = CType(Activator.CreateInstance(oType), Excel.Application)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTempFolder) Then
                    IO.Directory.Delete(sTempFolder, True)
                End If
            Catch
            End Try
            Return oRet
        End Try

        oRet.CurrentAction = "Open temporary copy"
        Try
            ' The third positional argument is ReadOnly.
            oTempDoc = oExcelObject.Workbooks.Open(sCopyOfOriginal, , False)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        oRet.CurrentAction = "Save Temporary Xlsx"
        Try
            ' DisplayAlerts is turned off only for the save, so Excel does not stop on a prompt
            ' such as overwriting the open copy. It is turned back on only if it was on before.
            Dim bDisplayAlerts As Boolean = False
            If oExcelObject.DisplayAlerts = True Then
                oExcelObject.DisplayAlerts = False
                bDisplayAlerts = True
            End If
            CType(oTempDoc, Excel._Workbook).SaveAs(sConvertedFile, Excel.XlFileFormat.xlOpenXMLWorkbook)
            If bDisplayAlerts Then oExcelObject.DisplayAlerts = True
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        oRet.CurrentAction = "Close Temporary Xlsx"
        Try
            CType(oTempDoc, Excel._Workbook).Close(Excel.XlSaveAction.xlDoNotSaveChanges)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        'Close/Dispose Excel object
        Try
            Try
                If oTempDoc IsNot Nothing Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oTempDoc)
            Catch
            End Try
        Catch
        End Try
        Try
            oTempDoc = Nothing
        Catch
        End Try
        Try
            If Not oExcelObject Is Nothing Then
                ' Excel's Quit takes no save option; the workbook has already been closed without
                ' saving.
                oExcelObject.Quit()
            End If
        Catch
        End Try
        Try
            If oExcelObject IsNot Nothing Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oExcelObject)
        Catch
        End Try
        Try
            oExcelObject = Nothing
        Catch
        End Try

        ' Now the magic.

        ' Write the evlavel design XML
        Try
            Dim exEvlavel As Exception
            exEvlavel = SetEvlavelXML(sConvertedFile, sTempFolder)
            If exEvlavel IsNot Nothing Then
                oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ArchiveHandlerError
                oRet.DocManagerException = exEvlavel
                GoTo errcheck
            End If
        Catch ex As Exception
        End Try

        ' Combine the runs in the xlsx
        Try
            Dim exRun As Exception
            exRun = MergeXlsXRuns(sConvertedFile, sTempFolder)
            If exRun IsNot Nothing Then
                oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ParseError
                oRet.DocManagerException = exRun
                GoTo errcheck
            End If
        Catch ex As Exception
        End Try

        Try
            IO.File.Copy(sConvertedFile, sFinalFile, True)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            GoTo errcheck
        End Try

        oRet.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.Info
        oRet.DocManagerAdditionalOutput = "File saved as: " & sFinalFile
        oRet.Output = sFinalFile

' Same cleanup rules as in ConvertToDOCX: reached on success and on failure, each step guarded,
' temp folder removed last.
errcheck:
        Try
            If oTempDoc IsNot Nothing Then
                CType(oTempDoc, Excel._Workbook).Close(Excel.XlSaveAction.xlDoNotSaveChanges)
            End If
        Catch
        End Try
        Try
            If oTempDoc IsNot Nothing Then
                Marshal.FinalReleaseComObject(oTempDoc)
            End If
        Catch
        End Try
        Try
            oTempDoc = Nothing
        Catch
        End Try
        Try
            If Not oExcelObject Is Nothing Then
                oExcelObject.Quit()
            End If
        Catch
        End Try
        Try
            If oExcelObject IsNot Nothing Then Marshal.FinalReleaseComObject(oExcelObject)
        Catch
        End Try
        Try
            oExcelObject = Nothing
        Catch
        End Try
        Try
            If IO.Directory.Exists(sTempFolder) Then
                IO.Directory.Delete(sTempFolder, True)
            End If
        Catch
        End Try
        Return oRet

    End Function

    ''' <summary>
    ''' Runs MergeXMLRuns in place on each text part of the .docx: document, numbered headers and
    ''' footers, footnotes, endnotes, comments and commentsExtended. Each part is extracted under
    ''' sTempFolder\word, merged and put back with UpdateFile; the archive file changes only at
    ''' Save. Returns the exception met, or Nothing, and each later block is skipped once oEx is
    ''' set.
    ''' </summary>
    Private Shared Function MergeDocXRuns(ByVal sPath As String, ByVal sTempFolder As String) As Exception

        ' This function works to combine runs of text in a .docx file so that items such as
        ' Document Assembly fields do not get split into multiple blocks of XML code by other
        ' converters (e.g. rtf to docx).
        ' The original document to unzip is simply passed as a file name which points to
        ' the location of this document, generally the version that has been saved in the 
        ' temporary location. sTempFolder is the full path to the temporary folder in which
        ' we can open the file.
        ' We open and extract all the xml files based on document.xml using DotNetZip.
        ' We then replace the word\document.xml file with our merged version.

        Dim oZip As ZipFile = Nothing
        Dim oEx As Exception = Nothing

        Try
            ' Open and extract the document.xml file
            oZip = New ZipFile(sPath)

        Catch ex As Exception
            oEx = ex
        End Try

        If oEx Is Nothing Then
            Try
                ' The entry lands at sTempFolder\word\document.xml. A missing entry extracts
                ' nothing, so the existence check that follows doubles as the test for whether the
                ' part is present.
                oZip.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                Dim sXMLPath As String
                sXMLPath = IO.Path.Combine(sTempFolder, "word\document.xml")
                If IO.File.Exists(sXMLPath) Then
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "docx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\document.xml"), "word")
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then

            ' Merge header.xml runs
            Try
                Dim i As Integer = 1
                ' Headers are numbered from 1, and the scan stops at the first missing number. For
                ' example, header1 and header3 with no header2 merges only header1.
                While True
                    Dim sFileName As String = "header" & i.ToString & ".xml"
                    oZip.ExtractSelectedEntries(sFileName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                    Dim sXMLPath As String
                    sXMLPath = IO.Path.Combine(sTempFolder, "word\" & sFileName)
                    If IO.File.Exists(sXMLPath) = False Then Exit While
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "docx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\" & sFileName), "word")
                    i = i + 1
                End While
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then

            ' Merge footer.xml runs
            Try
                ' Footers follow the same numbering rule as headers.
                Dim i As Integer = 1
                While True
                    Dim sFileName As String = "footer" & i.ToString & ".xml"
                    oZip.ExtractSelectedEntries(sFileName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                    Dim sXMLPath As String
                    sXMLPath = IO.Path.Combine(sTempFolder, "word\" & sFileName)
                    If IO.File.Exists(sXMLPath) = False Then Exit While
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "docx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\" & sFileName), "word")
                    i = i + 1
                End While
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then
            ' Now the footnotes.xml
            Try
                oZip.ExtractSelectedEntries("footnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXMLPath As String
                sXMLPath = IO.Path.Combine(sTempFolder, "word\footnotes.xml")
                If IO.File.Exists(sXMLPath) Then
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "docx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\footnotes.xml"), "word")
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then
            ' Now the endnotes.xml
            Try
                oZip.ExtractSelectedEntries("endnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXMLPath As String
                sXMLPath = IO.Path.Combine(sTempFolder, "word\endnotes.xml")
                If IO.File.Exists(sXMLPath) Then
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "docx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\endnotes.xml"), "word")
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then
            ' Now the comments.xml
            Try
                oZip.ExtractSelectedEntries("comments.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXMLPath As String
                sXMLPath = IO.Path.Combine(sTempFolder, "word\comments.xml")
                If IO.File.Exists(sXMLPath) Then
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "docx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\comments.xml"), "word")
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then
            ' Now the commentsExtended.xml
            Try
                oZip.ExtractSelectedEntries("commentsExtended.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXMLPath As String
                sXMLPath = IO.Path.Combine(sTempFolder, "word\commentsExtended.xml")
                If IO.File.Exists(sXMLPath) Then
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "docx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\commentsExtended.xml"), "word")
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then
            ' Save back the .docx file
            Try
                ' Save rewrites the .docx at sPath with every updated entry.
                oZip.Save()
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        ' This Dispose reports its own failure only when everything else succeeded. The one after
        ' it runs in every case and ignores errors, so the archive is released even after a
        ' failure.
        If oEx Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try

        Return oEx

    End Function

    ''' <summary>
    ''' Only xl\sharedStrings.xml is merged; cell text stored anywhere else is not touched. Returns
    ''' the exception met, or Nothing.
    ''' </summary>
    Private Shared Function MergeXlsXRuns(ByVal sPath As String, ByVal sTempFolder As String) As Exception

        ' This function works to combine runs of text in a .xlsx file so that items such as
        ' Document Assembly fields do not get split into multiple blocks of XML code by other
        ' converters (e.g. .xls to .xlsx).
        ' The original document to unzip is simply passed as a file name which points to
        ' the location of this document, generally the version that has been saved in the 
        ' temporary location. sTempFolder is the full path to the temporary folder in which
        ' we can open the file.
        ' We open and extract all the xml files based on shared strings using DotNetZip.
        ' We then replace xl\sharedStrings file with our merged version.

        Dim oZip As ZipFile = Nothing
        Dim oEx As Exception = Nothing

        Try
            ' Open the .xlsx file
            oZip = New ZipFile(sPath)

        Catch ex As Exception
            oEx = ex
        End Try

        If oEx Is Nothing Then
            Try
                ' A workbook with no shared strings extracts nothing, so the existence check skips
                ' the merge and the archive is saved unchanged.
                oZip.ExtractSelectedEntries("sharedStrings.xml", "xl", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                Dim sXMLPath As String
                sXMLPath = IO.Path.Combine(sTempFolder, "xl\sharedStrings.xml")
                If IO.File.Exists(sXMLPath) Then
                    oEx = MergeXMLRuns(sXMLPath, sTempFolder, BespokeStartToken, BespokeEndToken, "xlsx")
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "xl\sharedStrings.xml"), "xl")
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then
            ' Save back the .xlsx file
            Try
                oZip.Save()
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        If oEx Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oEx = ex
            End Try

        End If

        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try

        Return oEx

    End Function

    ''' <summary>
    ''' Rewrites one part file in place. For each token pair, every paragraph (docx) or shared
    ''' string (xlsx) that contains the start token is handled the same way. The code finds the
    ''' first run holding the start token and appends the text of the following runs to it until the
    ''' combined text holds the end token, then removes the runs that were read. Example: runs "Dear
    ''' [Cli", "ent", "Name]," become one run "Dear [ClientName],", and the second and third runs
    ''' go. The first run's formatting then covers the whole field. If no end token appears before
    ''' the paragraph ends, or a run without exactly one text comes first, nothing is changed.
    ''' </summary>
    Private Shared Function MergeXMLRuns(ByVal sPath As String, ByVal sTempFolder As String, ByVal sStartToken As String, _
                                            ByVal sEndToken As String, ByVal sTypeOfDoc As String) As Exception

        ' This function opens the XML defined by sPath and, where runs have been split up
        ' but hold the start and end tokens of a merge field for our own document assembly
        ' engine, reassembles the complete runs.
        ' Note - once all this XML fiddling is complete, the merged XML completely overwrites the file
        ' input as sPath.
        ' If we're looking for bespoke start/end tokens to complement the defaults ([ and ], { and }), these
        ' will be in sStartToken and sEndToken parameters. 
        ' sTempFolder is the temporary folder if needed. sTypeOfDoc is the extension of the document and is
        ' important because .xlsx files need a different type of recognition because we can't apply a paragraph
        ' filter. At present the parameter can be docx or xlsx.
        Dim sStartTokens() As String

        Dim sEndTokens() As String

        Dim oSubNodes As XmlNodeList
        Dim oSubNodesR As XmlNodeList
        Dim oSubNode As XmlElement
        Dim oSubNodeR As XmlElement
        Dim oText As XmlText

        Dim iLoop1 As Integer
        Dim iLoop2 As Integer
        Dim iLoopR As Integer
        Dim iElementLoop1 As Integer
        Dim iStartNodeIndex As Integer

        Dim sFirstTokenInput As String
        Dim sSecondTokenInput As String

        Dim iTokenPair As Integer
        Dim iNodes As Integer

        Dim bContinues As Boolean
        Dim bExitFlag As Boolean

        Dim xDocument As XmlDocument
        Dim xNamespaceManager As XmlNamespaceManager

        Dim sCombined As String

        ' First make sure we have files to try and merge
        If IO.File.Exists(sPath) = False Then Return Nothing

        'Make sure we can open the file and create an XMLdocument. If our sPath is wrong, we just end up with an error.
        xDocument = New XmlDocument
        ' A missing file has already returned Nothing. A file that is not well-formed XML throws
        ' here, and the caller's Try records the exception.
        xDocument.Load(sPath)

        ' We'd better create a Namespace manager for this. It means that we can specify a namespace
        ' when we want to manipulate or find specific nodes.
        xNamespaceManager = New XmlNamespaceManager(xDocument.NameTable)
        ' The XPath below uses w: for docx and s: for xlsx, and each prefix must be bound here.
        ' Any other sTypeOfDoc skips both branches, and the file is only loaded and saved back.
        If sTypeOfDoc = "docx" Then
            xNamespaceManager.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
        ElseIf sTypeOfDoc = "xlsx" Then
            xNamespaceManager.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
        End If

        If String.IsNullOrEmpty(sStartToken) Then
            ' Start and end tokens are paired by index, so [ goes with ] and { with }. With no
            ' bespoke start token set, only these two pairs are applied.
            sStartTokens = New String() {"[", "{"}
            sEndTokens = New String() {"]", "}"}
        Else
            'We have 2 sets of tokens to check - the default ones and the bespoke ones
            sStartTokens = New String() {"[", "{", sStartToken}
            sEndTokens = New String() {"]", "}", sEndToken}

        End If

        ' Work through each pair of start and end tokens
        For iTokenPair = 0 To sStartTokens.Count - 1
            ' First, find all the .docx paragraphs which contain our start token
            If sTypeOfDoc = "docx" Then

                For Each oParagraph As XmlElement In xDocument.SelectNodes(".//w:p", xNamespaceManager)

                    bContinues = False

                    ' We can't guarantee that a start token of { has an end token of }, so the
                    ' start and end tokens are taken from the same position of the two arrays.
                    sFirstTokenInput = sStartTokens(iTokenPair)
                    sSecondTokenInput = sEndTokens(iTokenPair)

                    ' Only w:t directly inside a direct child of the paragraph count, so text in
                    ' hyperlinks or tracked insertions does not select the paragraph. The token is
                    ' placed inside a double-quoted XPath literal.
                    If oParagraph.SelectNodes("*/w:t[contains(text(), """ & Replace(sFirstTokenInput, """", """""") & """)]", _
                                        xNamespaceManager).Count > 0 Then

                        ' iNodes is the live run count. It is reduced each time a run is removed,
                        ' so the loops never index past the end of the shrinking list.
                        iNodes = oParagraph.SelectNodes("w:r", xNamespaceManager).Count

                        ' Find the first run which has a w:t holding the start token
                        iLoop1 = 0
                        While iLoop1 < iNodes

                            ' Runs are re-selected by index on every pass because removals shift
                            ' the positions of later runs.
                            oSubNode = oParagraph.SelectNodes("w:r", xNamespaceManager).Item(iLoop1)
                            oSubNodes = oSubNode.SelectNodes("w:t", xNamespaceManager)

                            bExitFlag = False
                            For iLoopR = 0 To oSubNodes.Count - 1
                                oText = TryCast(oSubNodes.Item(iLoopR).ChildNodes.Item(0), XmlText)
                                If oText IsNot Nothing AndAlso oText.InnerText.IndexOf(sFirstTokenInput) > -1 Then
                                    bExitFlag = True
                                    Exit For
                                End If
                            Next
                            If bExitFlag Then Exit While

                            iLoop1 = iLoop1 + 1

                        End While

                        If iNodes > 0 Then

                            'Establish whether there's a second start token in the w:t nodes of this run.
                            'If there is, we set bContinues to true.
                            oSubNode = oParagraph.SelectNodes("w:r", xNamespaceManager).Item(iLoop1)
                            oSubNodesR = oSubNode.SelectNodes("w:t", xNamespaceManager)
                            For iLoopR = 0 To oSubNodesR.Count - 1
                                oText = TryCast(oSubNodesR.Item(iLoopR).ChildNodes.Item(0), XmlText)
                                iStartNodeIndex = oText.InnerText.IndexOf(sFirstTokenInput)
                                ' Searching again from just past the first hit finds a second
                                ' start token in the same text, e.g. "[A] [B" has hits at 0 and 4.
                                ' Any two start tokens, closed or not, set bContinues.
                                If oText.InnerText.IndexOf(sFirstTokenInput, iStartNodeIndex + 1) > -1 Then
                                    'We have at least 2 start tokens.
                                    bContinues = True
                                End If
                            Next

                        End If

                        While iLoop1 < iNodes

                            'Now move back all text from the following runs into this run until
                            'the end token has been read
                            oSubNode = oParagraph.SelectNodes("w:r", xNamespaceManager).Item(iLoop1)
                            oSubNodes = oSubNode.ChildNodes
                            For iLoop2 = 0 To oSubNodes.Count - 1
                                If oSubNodes.Item(iLoop2).Name = "w:t" Then
                                    oText = TryCast(oSubNodes.Item(iLoop2).ChildNodes.Item(0), XmlText)

                                    ' A run whose text already holds the end token is left as it
                                    ' is. Only text with a start token and without an end token
                                    ' starts gathering of the runs that follow.
                                    If oText IsNot Nothing AndAlso oText.InnerText.IndexOf(sFirstTokenInput) > -1 AndAlso oText.InnerText.IndexOf(sSecondTokenInput) < 0 Then

                                        ' No end token in this run. Read the text of this run and the
                                        ' following ones until we have the end token.
                                        sCombined = String.Empty
                                        iElementLoop1 = iLoop1
                                        While iElementLoop1 < iNodes
                                            oSubNodeR = oParagraph.SelectNodes("w:r", xNamespaceManager).Item(iElementLoop1)
                                            oText = Nothing

                                            ' The start run adds the text that holds the start
                                            ' token. After it, only runs with exactly one w:t add
                                            ' to the combined text. A run with none, such as a
                                            ' break, tab or field code, or with several, ends the
                                            ' gathering and nothing is merged.
                                            If iElementLoop1 = iLoop1 Then
                                                oText = TryCast(oSubNodes.Item(iLoop2).ChildNodes.Item(0), XmlText)
                                            ElseIf oSubNodeR.SelectNodes("w:t", xNamespaceManager).Count = 1 Then
                                                oText = TryCast(oSubNodeR.SelectSingleNode("w:t", xNamespaceManager).ChildNodes.Item(0), XmlText)
                                            End If

                                            If oText IsNot Nothing Then
                                                sCombined = sCombined & oText.InnerText
                                                ' With two start tokens in play, the end token of
                                                ' the first field is not a stopping point. Text is
                                                ' gathered until its last end token follows its last
                                                ' start token, or up to the last run of the
                                                ' paragraph, and is folded into the start run.
                                                If bContinues Then
                                                    If iElementLoop1 = iNodes - 1 OrElse sCombined.LastIndexOf(sSecondTokenInput) > sCombined.LastIndexOf(sFirstTokenInput) Then
                                                        ' Every field read is closed, or we've read up to the last run of the
                                                        ' paragraph. Put everything into the first run and remove the runs after it.
                                                        oText = TryCast(oSubNodes.Item(iLoop2).ChildNodes.Item(0), XmlText)
                                                        oText.InnerText = sCombined
                                                        ' Runs are removed from the last one read back to
                                                        ' the one after the start run. Counting down keeps
                                                        ' the indices of the runs still to be removed valid.
                                                        While iElementLoop1 > iLoop1
                                                            'Remove everything past here
                                                            oSubNodeR = oParagraph.SelectNodes("w:r", xNamespaceManager).Item(iElementLoop1)
                                                            oSubNodeR.ParentNode.RemoveChild(oSubNodeR)
                                                            iElementLoop1 = iElementLoop1 - 1
                                                            iNodes = iNodes - 1
                                                        End While
                                                        Exit While
                                                    End If
                                                    iElementLoop1 = iElementLoop1 + 1
                                                    Continue While
                                                End If

                                                ' One end token anywhere in the combined text is
                                                ' enough to stop, e.g. "[Cli" plus "ent]" stops at
                                                ' the second run.
                                                If sCombined.IndexOf(sSecondTokenInput) < 0 Then
                                                    ' Still no end token, read on
                                                    iElementLoop1 = iElementLoop1 + 1
                                                    Continue While
                                                End If

                                                ' If the run that closed the field also opens
                                                ' another one and leaves it open, gathering carries
                                                ' on as in the two-start case.
                                                If sCombined.LastIndexOf(sFirstTokenInput) > sCombined.LastIndexOf(sSecondTokenInput) Then
                                                    ' This run starts another token too
                                                    bContinues = True
                                                    iElementLoop1 = iElementLoop1 + 1
                                                    Continue While
                                                End If

                                                'Now we have a fully valid pair of open and close field tokens.
                                                'Put the combined text into the first run and remove the runs after it.
                                                oText = TryCast(oSubNodes.Item(iLoop2).ChildNodes.Item(0), XmlText)
                                                oText.InnerText = sCombined
                                                While iElementLoop1 > iLoop1
                                                    'Remove everything past here
                                                    oSubNodeR = oParagraph.SelectNodes("w:r", xNamespaceManager).Item(iElementLoop1)
                                                    oSubNodeR.ParentNode.RemoveChild(oSubNodeR)
                                                    iElementLoop1 = iElementLoop1 - 1
                                                    iNodes = iNodes - 1
                                                End While
                                                Exit While
                                            End If
                                            Exit While
                                        End While
                                    End If
                                End If
                            Next

                            iLoop1 = iLoop1 + 1

                        End While

                    End If

                Next oParagraph

            End If

            If sTypeOfDoc = "xlsx" Then

                ' Selects si elements that are children of the root element of sharedStrings.xml.
                For Each oSiNode As XmlElement In xDocument.SelectNodes("*/s:si", xNamespaceManager)

                    bContinues = False

                    sFirstTokenInput = sStartTokens(iTokenPair)
                    sSecondTokenInput = sEndTokens(iTokenPair)

                    ' The filter looks two levels down, so only rich-text strings (s:si/s:r/s:t)
                    ' can match. A plain s:si/s:t string has no runs to merge and is skipped.
                    If oSiNode.SelectNodes("*/s:t[contains(text(), """ & Replace(sFirstTokenInput, """", """""") & """)]", xNamespaceManager).Count > 0 Then

                        iNodes = oSiNode.SelectNodes("s:r", xNamespaceManager).Count

                        ' Find the first run which holds the start token
                        iLoop1 = 0
                        While iLoop1 < iNodes
                            oSubNode = oSiNode.SelectNodes("s:r", xNamespaceManager).Item(iLoop1)
                            oText = TryCast(oSubNode.SelectSingleNode("s:t", xNamespaceManager).ChildNodes.Item(0), XmlText)

                            If oText IsNot Nothing AndAlso oText.InnerText.IndexOf(sFirstTokenInput) > -1 Then
                                Exit While
                            End If
                            iLoop1 = iLoop1 + 1
                        End While

                        If iNodes > 0 Then

                            'Establish whether there's a second start token in this run. If there is,
                            'we set bContinues to true.
                            oSubNode = oSiNode.SelectNodes("s:r", xNamespaceManager).Item(iLoop1)
                            oText = TryCast(oSubNode.SelectSingleNode("s:t", xNamespaceManager).ChildNodes.Item(0), XmlText)
                            iStartNodeIndex = oText.InnerText.IndexOf(sFirstTokenInput)
                            If oText.InnerText.IndexOf(sFirstTokenInput, iStartNodeIndex + 1) > -1 Then
                                'We have at least 2 start tokens.
                                bContinues = True
                            End If

                        End If

                        While iLoop1 < iNodes

                            oSubNode = oSiNode.SelectNodes("s:r", xNamespaceManager).Item(iLoop1)
                            oText = TryCast(oSubNode.SelectSingleNode("s:t", xNamespaceManager).ChildNodes.Item(0), XmlText)

                            If oText IsNot Nothing AndAlso oText.InnerText.IndexOf(sFirstTokenInput) > -1 AndAlso oText.InnerText.IndexOf(sSecondTokenInput) < 0 Then

                                'A start token and no end token in this run. Read the text of this run and the following
                                'ones until we have the end token.
                                sCombined = String.Empty
                                iElementLoop1 = iLoop1
                                While iElementLoop1 < iNodes
                                    oSubNodeR = oSiNode.SelectNodes("s:r", xNamespaceManager).Item(iElementLoop1)
                                    oText = TryCast(oSubNodeR.SelectSingleNode("s:t", xNamespaceManager).ChildNodes.Item(0), XmlText)
                                    sCombined = sCombined & oText.InnerText

                                    ' Same rules as the docx branch written as one If chain. With
                                    ' two starts, text is gathered until every field read is closed,
                                    ' or to the end. Otherwise gathering stops at the first end
                                    ' token, unless the closing run leaves a new field open.
                                    If bContinues Then
                                        If iElementLoop1 = iNodes - 1 OrElse sCombined.LastIndexOf(sSecondTokenInput) > sCombined.LastIndexOf(sFirstTokenInput) Then
                                            'Every field read is closed, or we've read up to the last run of the
                                            'element. Put everything into the first run and remove the runs after it.
                                            oText = TryCast(oSubNode.SelectSingleNode("s:t", xNamespaceManager).ChildNodes.Item(0), XmlText)
                                            oText.InnerText = sCombined
                                            While iElementLoop1 > iLoop1
                                                'Remove everything past here
                                                oSubNodeR = oSiNode.SelectNodes("s:r", xNamespaceManager).Item(iElementLoop1)
                                                oSubNodeR.ParentNode.RemoveChild(oSubNodeR)
                                                iElementLoop1 = iElementLoop1 - 1
                                                iNodes = iNodes - 1
                                            End While
                                            Exit While
                                        End If
                                        iElementLoop1 = iElementLoop1 + 1
                                    ElseIf sCombined.IndexOf(sSecondTokenInput) < 0 Then
                                        'Still no end token, read on
                                        iElementLoop1 = iElementLoop1 + 1
                                    ElseIf sCombined.LastIndexOf(sFirstTokenInput) > sCombined.LastIndexOf(sSecondTokenInput) Then
                                        'This run starts another token too
                                        bContinues = True
                                        iElementLoop1 = iElementLoop1 + 1
                                    Else
                                        'Now we have a fully valid pair of open and close field tokens.
                                        'Put the combined text into the first run and remove the runs after it.
                                        oText = TryCast(oSubNode.SelectSingleNode("s:t", xNamespaceManager).ChildNodes.Item(0), XmlText)
                                        oText.InnerText = sCombined
                                        While iElementLoop1 > iLoop1
                                            'Remove everything past here
                                            oSubNodeR = oSiNode.SelectNodes("s:r", xNamespaceManager).Item(iElementLoop1)
                                            oSubNodeR.ParentNode.RemoveChild(oSubNodeR)
                                            iElementLoop1 = iElementLoop1 - 1
                                            iNodes = iNodes - 1
                                        End While
                                        Exit While
                                    End If
                                End While
                            End If

                            iLoop1 = iLoop1 + 1

                        End While

                    End If

                Next oSiNode

            End If

        Next iTokenPair

        ' Finally, overwrite the original XML file with the merged XML.
        xDocument.Save(sPath)

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds and returns LocalApplicationData\SolveTra\Temp\yyyyMMdd\HHmmss, creating each level as
    ''' needed. Output carries the path and DocManagerException carries any failure. Two calls in
    ''' the same second get the same folder.
    ''' </summary>
    Private Shared Function CreateTempPath() As DocManagerResult

        Dim oRet As New DocManagerResult
        Dim sTempPath As String = String.Empty

        oRet.CurrentAction = "Check Temporary Path Location"
        Try
            ' This is the local Application Data folder, not the roaming one.
            sTempPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Return oRet
        End Try

        oRet.CurrentAction = "Check Temporary Path Location - Create app data path if it doesn't exist"
        Try
            sTempPath = IO.Path.Combine(sTempPath, "SolveTra")
            If Not IO.Directory.Exists(sTempPath) Then
                IO.Directory.CreateDirectory(sTempPath)
            End If
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Return oRet
        End Try

        oRet.CurrentAction = "Check Temporary Path Location - Create temp path if it doesn't exist"
        Try
            sTempPath = IO.Path.Combine(sTempPath, "Temp")
            If Not IO.Directory.Exists(sTempPath) Then
                IO.Directory.CreateDirectory(sTempPath)
            End If
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Return oRet
        End Try

        Dim sDate As String
        Dim sDocumentPath As IEnumerable(Of String)
        Dim sDocumentList As List(Of String)
        Dim iLoop As Integer
        Dim exEx As Exception

        Try

            ' Now create a temp path based on the date
            ' First delete all sub-directories in the path that don't have today's
            ' date
            sDate = String.Empty
            sDate = Date.Now.ToString("yyyyMMdd")

            ' Delete all subdirectories that are not today's date
            sDocumentPath = IO.Directory.EnumerateDirectories(sTempPath)
            sDocumentList = New List(Of String)
            iLoop = 0
            ' The lazy directory listing is copied into a list first, so the deletions below
            ' happen only after the listing has been read.
            While iLoop < sDocumentPath.Count
                sDocumentList.Add(sDocumentPath.ElementAtOrDefault(iLoop))
                iLoop = iLoop + 1
            End While
            iLoop = 0
            While iLoop < sDocumentList.Count
                Try
                    ' Only today's folder is kept; every other folder under Temp is removed with
                    ' its contents. A folder that cannot be deleted is skipped, and its exception
                    ' goes only into exEx.
                    If Not sDocumentList(iLoop) = IO.Path.Combine(sTempPath, sDate) Then
                        IO.Directory.Delete(sDocumentList(iLoop), True)
                    End If
                Catch ex As Exception
                    exEx = ex
                End Try
                iLoop = iLoop + 1
            End While

            sTempPath = IO.Path.Combine(sTempPath, sDate)

            If Not IO.Directory.Exists(sTempPath) Then
                IO.Directory.CreateDirectory(sTempPath)
            End If
        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Return oRet
        End Try

        Dim sTime As String
        Try
            sTime = String.Empty
            sTime = Date.Now.ToString("HHmmss")

            sTempPath = IO.Path.Combine(sTempPath, sTime)
            If Not IO.Directory.Exists(sTempPath) Then
                IO.Directory.CreateDirectory(sTempPath)
            End If

        Catch ex As Exception
            oRet.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRet.DocManagerException = ex
            Return oRet
        End Try

        oRet.Output = sTempPath
        Return oRet

    End Function

    ''' <summary>
    ''' Reads evlavel.xml from the root of the package at sPath into sTempFolder, overwriting any
    ''' earlier copy there. Every error is swallowed, and Nothing means no usable stamp.
    ''' </summary>
    Private Shared Function GetEvlavelXML(ByVal sPath As String, ByVal sTempFolder As String) As XmlDocument

        Dim oZip As ZipFile = Nothing
        Dim oRet As XmlDocument = Nothing

        Try
            ' Open and extract the evlavel.xml file
            oZip = New ZipFile(sPath)
            oZip.ExtractSelectedEntries("evlavel.xml", "", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

            Dim sXMLPath As String
            sXMLPath = IO.Path.Combine(sTempFolder, "evlavel.xml")
            'If the evlavel XML file doesn't exist, then let's not waste too much time figuring out
            'if a lastsave property exists.
            If IO.File.Exists(sXMLPath) Then
                oRet = New XmlDocument
                oRet.Load(sXMLPath)
            End If

        Catch
        End Try

        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try

        Return oRet

    End Function

    ''' <summary>
    ''' Stamps the package at sPath with a root-level evlavel.xml that holds the save time, and
    ''' registers it in _rels\.rels the first time. Returns the exception met, or Nothing.
    ''' </summary>
    Private Shared Function SetEvlavelXML(ByVal sPath As String, ByVal sTempFolder As String) As Exception

        Dim bPreviouslyConverted As Boolean = False
        Dim oZip As ZipFile = Nothing
        Dim oRet As Exception = Nothing

        Try
            ' Open and extract the evlavel.xml file
            oZip = New ZipFile(sPath)

            ' Whether this entry is present decides two things: whether .rels needs a new
            ' relationship, and whether the new file is added or replaces the old one.
            oZip.ExtractSelectedEntries("evlavel.xml", "", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

            Dim sXMLPath As String
            sXMLPath = IO.Path.Combine(sTempFolder, "evlavel.xml")
            'The package's own entry decides: a copy that GetEvlavelXML extracted from the original
            'may already stand in the temp folder.
            If oZip.ContainsEntry("evlavel.xml") Then
                bPreviouslyConverted = True
            End If

            ' If we don't have a evlavel.xml, we need to add it to .rels

            Dim oDoc As XmlDocument = Nothing
            Dim oAttr As XmlAttribute = Nothing

            If bPreviouslyConverted = False Then

                ' Open the .rels file
                oZip.ExtractSelectedEntries(".rels", "_rels", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                oDoc = New XmlDocument
                oDoc.Load(IO.Path.Combine(sTempFolder, "_rels\.rels"))

                Dim ons As XmlNamespaceManager
                ons = New XmlNamespaceManager(oDoc.NameTable)
                ons.AddNamespace("w", "http://schemas.openxmlformats.org/package/2006/relationships")

                Dim oElem As XmlElement

                ' A relationship already pointing at evlavel.xml is reused, so repeated stamping
                ' does not add duplicates.
                oElem = oDoc.SelectSingleNode("w:Relationships/w:Relationship[@Target=""evlavel.xml""]", ons)

                If oElem Is Nothing Then
                    ' Find the id of the last item in .rels
                    Dim iMaxId As Integer
                    iMaxId = 0
                    ' Ids of the form rIdN give N. Ids of another form, a non-numeric tail, or N =
                    ' 0 are ignored. For example, rId1, rId2 and rId7 give rId8 for the new
                    ' relationship.
                    For Each oElem In oDoc.SelectNodes("w:Relationships/w:Relationship", ons)
                        oAttr = oElem.Attributes.GetNamedItem("Id")
                        If Not String.IsNullOrEmpty(oAttr.Value) Then
                            If oAttr.Value.IndexOf("rId") = 0 Then
                                Dim s As String = oAttr.Value.Substring(3)
                                Dim i As Integer = 0
                                Try
                                    i = CInt(s)
                                Catch
                                End Try
                                If Not i = 0 Then
                                    If i > iMaxId Then
                                        iMaxId = i
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Created in the relationships namespace, so it is written as a plain
                    ' Relationship under the existing default namespace. Id, Type and Target are
                    ' unprefixed, as in the other relationships.
                    oElem = oDoc.CreateElement("Relationship", "http://schemas.openxmlformats.org/package/2006/relationships")
                    oDoc.SelectSingleNode("w:Relationships", ons).AppendChild(oElem)

                    oAttr = oDoc.CreateAttribute("Id")
                    oAttr.Value = "rId" & (iMaxId + 1).ToString
                    oElem.Attributes.SetNamedItem(oAttr)

                    oAttr = oDoc.CreateAttribute("Type")
                    oAttr.Value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/xml"
                    oElem.Attributes.SetNamedItem(oAttr)

                    oAttr = oDoc.CreateAttribute("Target")
                    oAttr.Value = "evlavel.xml"
                    oElem.Attributes.SetNamedItem(oAttr)

                    oDoc.Save(IO.Path.Combine(sTempFolder, "_rels\.rels"))
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "_rels\.rels"), "_rels")
                End If

            End If

            ' Now update evlavel.xml.
            ' First create the document
            oDoc = New XmlDocument
            ' Create the root element
            Dim oElement As XmlElement
            ' The new evlavel.xml holds only the root and its stamp; nothing else from an earlier
            ' copy is carried over.
            oElement = oDoc.CreateElement("evlavel")
            oDoc.AppendChild(oElement)

            Dim dt As Date = Date.Now
            oAttr = oDoc.CreateAttribute("lastevlavelsave")
            ' Same format that ConvertToDOCX and ConvertToXLSX parse with Convert.ToInt64;
            ' changing one without the other breaks the already-converted check.
            oAttr.Value = dt.ToString("yyyyMMddHHmmssfff")
            oElement.Attributes.SetNamedItem(oAttr)

            oDoc.Save(sXMLPath)

            ' DotNetZip's AddFile fails when the entry already exists, while UpdateFile replaces
            ' it, hence the choice by bPreviouslyConverted.
            If bPreviouslyConverted Then
                oZip.UpdateFile(sXMLPath, "")
            Else
                oZip.AddFile(sXMLPath, "")
            End If

            oZip.Save()
            ' The file time is set to the same instant as the stamp, so a later GetEvlavelXML
            ' check finds the two within a second of each other.
            IO.File.SetLastWriteTime(sPath, dt)

        Catch ex As Exception
            oRet = ex
        End Try

        If oRet Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oRet = ex
            End Try
        End If

        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try

        Return oRet

    End Function

    ''' <summary>
    ''' Function to find the evlavel document properties (specifically the file reference, 
    ''' matter reference and version number) within the custom properties of an office document.
    ''' This function will put them back in if they are removed.
    ''' </summary>
    ''' <param name="sPath">A string holding that path of the office document (this currently only
    ''' works for .docx documents)</param>
    ''' <param name="sEvlavelTrackReference">A string holding the evlavel track (or file) reference</param>
    ''' <param name="sEvlavelMatterReference">A string holding the evlavel matter reference</param>
    ''' <param name="sEvlavelVersionNumber">A string holding the evlavel version number</param>
    ''' <returns>A DocManagerResult object. If unsuccessful an error is returned in the
    ''' DocManagerResult.DocManagerException property.</returns>
    ''' <remarks>The function will abort if the document is not a .docx or .xlsx document</remarks>
    Public Shared Function SetEvlavelDocumentProperties(ByVal sPath As String, _
                                                        ByVal sEvlavelTrackReference As String, _
                                                        ByVal sEvlavelMatterReference As String, _
                                                        ByVal sEvlavelVersionNumber As String) As DocManagerResult

        Dim bPreviouslyConverted As Boolean = False
        Dim oZip As ZipFile = Nothing
        Dim oRet As Exception = Nothing
        Dim oDMRet As DocManagerResult
        Dim oDMRetExc As DocManagerResult

        Dim sTempstring As String

        ' Path.GetExtension keeps the dot, which is stripped here, so "Report.DOCX" and
        ' "report.docx" both give DOCX. A path with no extension gets the no-extension error
        ' result.
        Dim sType As String = System.IO.Path.GetExtension(sPath)
        If Not String.IsNullOrEmpty(sType) Then
            If sType.Substring(0, 1) = "." Then sType = sType.Substring(1)
            sType = sType.ToUpper
            If sType = "DOCX" Or sType = "XLSX" Then
                'All OK. We're just going to have to fiddle about a bit.
            Else
                oDMRetExc = New DocManagerResult
                oDMRetExc.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
                oDMRetExc.DocManagerException = New Exception("We cannot add evlavel properties to this type of document")
                oDMRetExc.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
                oDMRetExc.DocManagerAdditionalOutput = "Cannot add evlavel properties to document " & sPath & " of type """ & sType & """"
                Return oDMRetExc
            End If
        Else
            oDMRetExc = New DocManagerResult
            oDMRetExc.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
            oDMRetExc.DocManagerException = New Exception("We cannot add evlavel properties to this type of document")
            oDMRetExc.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
            oDMRetExc.DocManagerAdditionalOutput = "Cannot convert document " & sPath & ". It contains no extension so we cannot establish its type"
            Return oDMRetExc
        End If

        ' Start the zip stuff.
        If sPath.LastIndexOf(".") < 0 Then
            sType = String.Empty
        Else
            sType = sPath.Substring(sPath.LastIndexOf(".") + 1).ToUpper
        End If

        Dim sTempFolder As String

        ' First get a temporary folder
        oDMRet = CreateTempPath()
        If oDMRet.DocManagerException IsNot Nothing Then
            Return oDMRet
        Else
            sTempFolder = oDMRet.Output
        End If
        oDMRet = Nothing

        'Now unzip the document
        oDMRetExc = New DocManagerResult
        Try
            ' Open and extract the custom.xml file
            oZip = New ZipFile(sPath)

            ' docProps\custom.xml holds the custom document properties. If it is absent, a
            ' skeleton is written and registered in .rels before the three properties are set.
            oZip.ExtractSelectedEntries("custom.xml", "docProps", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

            Dim sXMLPath As String
            sXMLPath = IO.Path.Combine(sTempFolder, "docProps", "custom.xml")
            'If the custom XML file doesn't exist, we'll need to create it.
            If IO.File.Exists(sXMLPath) Then
                bPreviouslyConverted = True
            End If

            ' If we don't have a custom.xml, we need to add it to .rels

            Dim oDoc As XmlDocument = Nothing
            Dim oAttr As XmlAttribute = Nothing

            If bPreviouslyConverted = False Then

                ' Open the .rels file
                oZip.ExtractSelectedEntries(".rels", "_rels", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                oDoc = New XmlDocument
                oDoc.Load(IO.Path.Combine(sTempFolder, "_rels\.rels"))

                Dim ons As XmlNamespaceManager
                ons = New XmlNamespaceManager(oDoc.NameTable)
                ons.AddNamespace("w", "http://schemas.openxmlformats.org/package/2006/relationships")

                Dim oElem As XmlElement

                oElem = oDoc.SelectSingleNode("w:Relationships/w:Relationship[@Target=""docProps/custom.xml""]", ons)

                If oElem Is Nothing Then
                    ' Find the id of the last item in .rels
                    Dim iMaxId As Integer
                    iMaxId = 0
                    For Each oElem In oDoc.SelectNodes("w:Relationships/w:Relationship", ons)
                        oAttr = oElem.Attributes.GetNamedItem("Id")
                        If Not String.IsNullOrEmpty(oAttr.Value) Then
                            If oAttr.Value.IndexOf("rId") = 0 Then
                                Dim s As String = oAttr.Value.Substring(3)
                                Dim i As Integer = 0
                                Try
                                    i = CInt(s)
                                Catch
                                End Try
                                If Not i = 0 Then
                                    If i > iMaxId Then
                                        iMaxId = i
                                    End If
                                End If
                            End If
                        End If
                    Next

                    oElem = oDoc.CreateElement("Relationship", "http://schemas.openxmlformats.org/package/2006/relationships")
                    oDoc.SelectSingleNode("w:Relationships", ons).AppendChild(oElem)

                    oAttr = oDoc.CreateAttribute("Id")
                    oAttr.Value = "rId" & (iMaxId + 1).ToString
                    oElem.Attributes.SetNamedItem(oAttr)

                    oAttr = oDoc.CreateAttribute("Type")
                    oAttr.Value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties"
                    oElem.Attributes.SetNamedItem(oAttr)

                    oAttr = oDoc.CreateAttribute("Target")
                    oAttr.Value = "docProps/custom.xml"
                    oElem.Attributes.SetNamedItem(oAttr)

                    oDoc.Save(IO.Path.Combine(sTempFolder, "_rels\.rels"))
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "_rels\.rels"), "_rels")
                End If

            End If

            ' Now update custom.xml.
            ' First create the document
            oDoc = New XmlDocument

            If bPreviouslyConverted = False Then
                If Not IO.Directory.Exists(IO.Path.Combine(sTempFolder, "docProps")) Then
                    IO.Directory.CreateDirectory(IO.Path.Combine(sTempFolder, "docProps"))
                End If
                ' An empty Properties element with the custom-properties default namespace and the
                ' vt prefix bound. The XPath and the vt:lpwstr elements below rely on both.
                IO.File.WriteAllText(sXMLPath, "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbNewLine & _
                    "<Properties xmlns=""http://schemas.openxmlformats.org/officeDocument/2006/custom-properties"" " & _
                    "xmlns:vt=""http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes""" & _
                    "></Properties>")
            End If

            Dim oElement As XmlElement
            oDoc.Load(sXMLPath)

            Dim oPropertyElem As XmlElement
            Dim oLPWSTRElem As XmlElement
            Dim oNSMan As XmlNamespaceManager
            oNSMan = New XmlNamespaceManager(oDoc.NameTable)
            oNSMan.AddNamespace("x", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
            oNSMan.AddNamespace("vt", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")

            oElement = oDoc.SelectSingleNode("x:Properties", oNSMan)
            ' New pids go above the highest existing one and are never below 3. With pids 2 and 5
            ' present, the three new properties get 6, 7 and 8; with none, they get 3, 4 and 5. A
            ' missing or non-numeric pid is ignored.
            Dim iMaxPID As Integer = 2
            For Each oPropertyElem In oElement.SelectNodes("x:property", oNSMan)
                oAttr = oPropertyElem.Attributes.GetNamedItem("pid")
                If Not oAttr Is Nothing Then
                    Dim z As Integer = 0
                    Try
                        z = CInt(oAttr.Value)
                    Catch
                    End Try
                    If z > 0 Then
                        If iMaxPID < z Then iMaxPID = z
                    End If
                End If
            Next
            iMaxPID = iMaxPID + 1

            ' First the evlavel track reference
            oPropertyElem = oElement.SelectSingleNode("x:property[@name=""EvlavelTrackReference""]", oNSMan)
            If oPropertyElem Is Nothing Then
                oPropertyElem = oDoc.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oElement.AppendChild(oPropertyElem)

                oAttr = oDoc.CreateAttribute("fmtid")
                oAttr.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oPropertyElem.Attributes.SetNamedItem(oAttr)

                oAttr = oDoc.CreateAttribute("pid")
                oAttr.Value = iMaxPID.ToString
                oPropertyElem.Attributes.SetNamedItem(oAttr)
                ' A pid is used up only when a property is created.
                iMaxPID = iMaxPID + 1

                oAttr = oDoc.CreateAttribute("name")
                oAttr.Value = "EvlavelTrackReference"
                oPropertyElem.Attributes.SetNamedItem(oAttr)
            End If
            oLPWSTRElem = oPropertyElem.SelectSingleNode("vt:lpwstr", oNSMan)
            If oLPWSTRElem Is Nothing Then
                ' Created with the vt prefix and namespace, so it is written using the prefix
                ' already declared on the root.
                oLPWSTRElem = oDoc.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oPropertyElem.AppendChild(oLPWSTRElem)
            End If
            ' An empty or Nothing value leaves an empty vt:lpwstr.
            oLPWSTRElem.InnerText = sEvlavelTrackReference

            ' Then the evlavel matter reference
            oPropertyElem = oElement.SelectSingleNode("x:property[@name=""EvlavelMatterReference""]", oNSMan)
            If oPropertyElem Is Nothing Then
                oPropertyElem = oDoc.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oElement.AppendChild(oPropertyElem)

                oAttr = oDoc.CreateAttribute("fmtid")
                oAttr.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oPropertyElem.Attributes.SetNamedItem(oAttr)

                oAttr = oDoc.CreateAttribute("pid")
                oAttr.Value = iMaxPID.ToString
                oPropertyElem.Attributes.SetNamedItem(oAttr)
                iMaxPID = iMaxPID + 1

                oAttr = oDoc.CreateAttribute("name")
                oAttr.Value = "EvlavelMatterReference"
                oPropertyElem.Attributes.SetNamedItem(oAttr)
            End If
            oLPWSTRElem = oPropertyElem.SelectSingleNode("vt:lpwstr", oNSMan)
            If oLPWSTRElem Is Nothing Then
                oLPWSTRElem = oDoc.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oPropertyElem.AppendChild(oLPWSTRElem)
            End If
            oLPWSTRElem.InnerText = sEvlavelMatterReference

            ' Then the evlavel version number
            oPropertyElem = oElement.SelectSingleNode("x:property[@name=""EvlavelVersionNumber""]", oNSMan)
            If oPropertyElem Is Nothing Then
                oPropertyElem = oDoc.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oElement.AppendChild(oPropertyElem)

                oAttr = oDoc.CreateAttribute("fmtid")
                oAttr.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oPropertyElem.Attributes.SetNamedItem(oAttr)

                oAttr = oDoc.CreateAttribute("pid")
                oAttr.Value = iMaxPID.ToString
                oPropertyElem.Attributes.SetNamedItem(oAttr)
                iMaxPID = iMaxPID + 1

                oAttr = oDoc.CreateAttribute("name")
                oAttr.Value = "EvlavelVersionNumber"
                oPropertyElem.Attributes.SetNamedItem(oAttr)
            End If
            oLPWSTRElem = oPropertyElem.SelectSingleNode("vt:lpwstr", oNSMan)
            If oLPWSTRElem Is Nothing Then
                oLPWSTRElem = oDoc.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oPropertyElem.AppendChild(oLPWSTRElem)
            End If
            oLPWSTRElem.InnerText = sEvlavelVersionNumber

            oDoc.Save(sXMLPath)
            If bPreviouslyConverted Then
                oZip.UpdateFile(sXMLPath, "docProps")
            Else
                oZip.AddFile(sXMLPath, "docProps")
            End If

        Catch ex As Exception
            oRet = ex
        End Try

        ' Runs only if the custom.xml step succeeded. A .xlsx has no word\document.xml, so for it
        ' this block does nothing and only the properties change.
        If oRet Is Nothing Then
            ' Open and extract the document.xml file
            Try
                oZip.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                Dim sXMLPath As String
                sXMLPath = IO.Path.Combine(sTempFolder, "word\document.xml")
                If IO.File.Exists(sXMLPath) Then
                    ' Open the document.xml file
                    Dim oDoc As New XmlDocument
                    oDoc.Load(sXMLPath)

                    ' We'd better create a Namespace manager for this. It means that we can specify a namespace
                    ' when we want to manipulate or find specific nodes.
                    Dim xNamespaceManager As XmlNamespaceManager = New XmlNamespaceManager(oDoc.NameTable)
                    If sType = "DOCX" Then
                        xNamespaceManager.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
                    ElseIf sType = "XLSX" Then
                        xNamespaceManager.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
                    End If
                    ' Find the document reference and replace it with the evlavel track reference
                    ' Look for
                    ' w:instrText has ' DOCPROPERTY EvlavelTrackReference '
                    ' w:instrText has ' DOCPROPERTY EvlavelVersionNumber '
                    Dim oElem As XmlElement
                    Dim oNextElem As XmlElement
                    Dim bSeparate As Boolean

                    ' Finds complex-field instructions naming the property, with spaces around the
                    ' name. The instruction text is rewritten. When the next run holds the
                    ' "separate" fldChar, the run after that is taken as the displayed result and
                    ' given the new value, so the document shows it without a field update. The
                    ' expected layout is run(instrText), run(fldChar separate), run(w:t).
                    For Each oElem In oDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelTrackReference "")]", xNamespaceManager)

                        ' Replace the inner text with the evlavel track reference
                        sTempstring = " DOCPROPERTY EvlavelTrackReference " & sEvlavelTrackReference & " \* MERGEFORMAT "
                        oElem.InnerText = sTempstring

                        ' Look for the w:fldChar fieldtype="separate" on the next node
                        oNextElem = oElem.ParentNode
                        bSeparate = False
                        If Not oNextElem Is Nothing Then
                            ' Only the run right after the instruction's run is checked. A field
                            ' split any other way has only its instruction rewritten, and its
                            ' displayed text stays.
                            oNextElem = oNextElem.NextSibling
                            If Not oNextElem.SelectSingleNode("w:fldChar", xNamespaceManager) Is Nothing Then
                                ' GetNamedItem with "w:fldCharType" matches by qualified name, so
                                ' it depends on the document using the w prefix for that
                                ' attribute.
                                If Not oNextElem.SelectSingleNode("w:fldChar", xNamespaceManager).Attributes.GetNamedItem("w:fldCharType") Is Nothing Then
                                    If oNextElem.SelectSingleNode("w:fldChar", xNamespaceManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                        bSeparate = True
                                    End If
                                End If
                            End If
                        End If

                        If bSeparate = False Then oNextElem = Nothing

                        If Not oNextElem Is Nothing Then
                            oNextElem = oNextElem.NextSibling
                            If Not oNextElem Is Nothing Then
                                ' A field that shows nothing has no w:t there, and only its
                                ' instruction is rewritten.
                                oNextElem = oNextElem.SelectSingleNode("w:t", xNamespaceManager)
                                If Not oNextElem Is Nothing Then oNextElem.InnerText = sEvlavelTrackReference
                            End If
                        End If

                    Next

                    ' Same handling for the version number. The matter reference gets no field
                    ' update here; it is stored as a property only.
                    For Each oElem In oDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelVersionNumber "")]", xNamespaceManager)

                        ' Replace the inner text with the evlavel version number
                        sTempstring = " DOCPROPERTY EvlavelVersionNumber " & sEvlavelVersionNumber & " \* MERGEFORMAT "
                        oElem.InnerText = sTempstring

                        ' Look for the w:fldChar fieldtype="separate" on the next node
                        oNextElem = oElem.ParentNode
                        bSeparate = False
                        If Not oNextElem Is Nothing Then
                            oNextElem = oNextElem.NextSibling
                            If Not oNextElem.SelectSingleNode("w:fldChar", xNamespaceManager) Is Nothing Then
                                If Not oNextElem.SelectSingleNode("w:fldChar", xNamespaceManager).Attributes.GetNamedItem("w:fldCharType") Is Nothing Then
                                    If oNextElem.SelectSingleNode("w:fldChar", xNamespaceManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                        bSeparate = True
                                    End If
                                End If
                            End If
                        End If

                        If bSeparate = False Then oNextElem = Nothing

                        If Not oNextElem Is Nothing Then
                            oNextElem = oNextElem.NextSibling
                            If Not oNextElem Is Nothing Then
                                ' A field that shows nothing has no w:t there, and only its
                                ' instruction is rewritten.
                                oNextElem = oNextElem.SelectSingleNode("w:t", xNamespaceManager)
                                If Not oNextElem Is Nothing Then oNextElem.InnerText = sEvlavelVersionNumber
                            End If
                        End If

                    Next

                    oDoc.Save(IO.Path.Combine(sTempFolder, "word\document.xml"))
                    oZip.UpdateFile(IO.Path.Combine(sTempFolder, "word\document.xml"), "word")
                End If
            Catch ex As Exception
                oRet = ex
            End Try
        End If

        If oRet Is Nothing Then
            ' Save back the document
            Try
                oZip.Save()
            Catch ex As Exception
                Try
                    If oZip IsNot Nothing Then
                        oZip.Dispose()
                        oZip = Nothing
                    End If
                Catch
                End Try
                oRet = ex
            End Try
        End If

        If oRet Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oRet = ex
            End Try
        End If

        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try

        ' The temp folder goes, so a later call in the same second reads nothing of this package.
        Try
            If IO.Directory.Exists(sTempFolder) Then
                IO.Directory.Delete(sTempFolder, True)
            End If
        Catch
        End Try

        ' Output is not set. Success is signalled by DocManagerException being Nothing.
        oDMRetExc.DocManagerException = oRet
        Return oDMRetExc

    End Function

    ''' <summary>
    ''' Splits on the last backslash only: "C:\Docs\Letter.rtf" gives "Letter.rtf" and "C:\Docs".
    ''' With no backslash, the name is taken as is and the path is the current directory. On failure
    ''' it fills oRes, deletes sTemp and returns False.
    ''' </summary>
    Private Shared Function ExtractFilePath(ByVal sOriginal As String, ByVal sTemp As String, _
                                            ByVal oRes As DocManagerResult, ByRef sFileName As String, _
                                            ByRef sFilePath As String) As Boolean


        Try
            Dim iBackSlash As Integer
            iBackSlash = sOriginal.LastIndexOf("\")
            If iBackSlash < 0 Then
                sFileName = sOriginal
                sFilePath = IO.Directory.GetCurrentDirectory
                If IO.File.Exists(IO.Path.Combine(sFilePath, sFileName)) Then
                    sOriginal = IO.Path.Combine(sFilePath, sFileName)
                End If
            Else
                sFileName = sOriginal.Substring(iBackSlash + 1)
                sFilePath = sOriginal.Substring(0, iBackSlash)
            End If
            Return True
        Catch ex As Exception
            oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileNameError
            oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
            oRes.DocManagerAdditionalOutput = sOriginal
            oRes.DocManagerException = ex

            Try
                If IO.Directory.Exists(sTemp) Then IO.Directory.Delete(sTemp, True)
            Catch
            End Try

            Return False
        End Try

    End Function

    ''' <summary>
    ''' The extension is everything after the last dot of the full path, without the dot and in its
    ''' original case. A path with no dot gives an empty string. On failure it fills oRes, deletes
    ''' sTemp and returns False.
    ''' </summary>
    Private Shared Function ExtractFileExtension(ByVal sOriginal As String, ByVal sTemp As String, _
                                            ByVal sFileName As String, ByVal oRes As DocManagerResult, _
                                            ByRef sFileExtension As String) As Boolean


        Try
            ' Now get the extension to see what we do next
            Dim iDot As Integer
            iDot = sOriginal.LastIndexOf(".")
            If iDot < 0 Then
                sFileExtension = String.Empty
            Else
                sFileExtension = sOriginal.Substring(iDot + 1)
            End If
            Return True
        Catch ex As Exception
            oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
            oRes.DocManagerAdditionalOutput = sFileName
            oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileNameError
            oRes.DocManagerException = ex

            Try
                If IO.Directory.Exists(sTemp) Then IO.Directory.Delete(sTemp, True)
            Catch
            End Try

            Return False
        End Try

    End Function

    Private Shared Function CheckTargetPath(ByVal oRes As DocManagerResult, ByVal sTemp As String, _
                                            ByVal sFilePath As String, ByRef sPath As String) As Boolean


        ' A blank target means the original's folder. Because sPath is ByRef, the caller sees the
        ' substitution.
        If String.IsNullOrEmpty(sPath) Then sPath = sFilePath

        Try
            Dim bDirectoryExists As Boolean = IO.Directory.Exists(sPath)
            If Not bDirectoryExists Then
                ' The code is set before throwing so the catch keeps PathDoesNotExist. Any other
                ' failure keeps whatever code oRes already holds.
                oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.PathDoesNotExist
                Throw New Exception("Directory " & sPath & " does not exist")
            End If
            Return True
        Catch ex As Exception
            oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
            oRes.DocManagerAdditionalOutput = sPath
            oRes.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTemp) Then IO.Directory.Delete(sTemp, True)
            Catch
            End Try
            Return False
        End Try

    End Function

    ''' <summary>
    ''' GetAttributes serves only as a probe that the file exists and can be reached; its value is
    ''' not used. On failure it fills oRes, deletes sTemp and returns False.
    ''' </summary>
    Private Shared Function CheckOriginalFile(ByVal sOriginal As String, ByVal oRes As DocManagerResult, ByVal sTemp As String) As Boolean

        Try
            IO.File.GetAttributes(sOriginal)
            Return True
        Catch ex As Exception
            oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
            oRes.DocManagerAdditionalOutput = sOriginal
            oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            oRes.DocManagerException = ex
            Try
                If IO.Directory.Exists(sTemp) Then IO.Directory.Delete(sTemp, True)
            Catch
            End Try
            Return False
        End Try

    End Function

End Class
End Namespace
