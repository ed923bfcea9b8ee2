Imports EvlavelData
Imports System.IO
Imports Microsoft.Office.Interop

Class MainWindow
    Private bActivated As Boolean = False
    Private msLog As String = String.Empty
    Private moWApp As Word.Application = Nothing

    Private Sub ProcessTemplates(oKHData As EvlavelData.KHData)
        ' Get the Template Documents from the DB for processing
        Dim sSQL As String = String.Empty

        'txtCode.Text will be empty to process all Template Documents, otherwise only the Template Document with that Code is processed
        Dim sTDOCCODE As String = String.Empty
        ' A code of only whitespace counts as empty and processes every template.
        If Not String.IsNullOrEmpty(txtCode.Text) Then
            If Not String.IsNullOrEmpty(txtCode.Text.Trim) Then
                sTDOCCODE = txtCode.Text.Trim
            End If
        End If
        If String.IsNullOrEmpty(sTDOCCODE) Then
            ' A drive-letter path is swapped for its UNC alias when a UNCAlias row has a matching
            ' Drive. For "K:\T\a.doc" (10 characters), SUBSTRING(path, 3, 8) gives "\T\a.doc",
            ' which is appended to the trimmed UNC. Paths shorter than 3 characters, or without
            ' ':' as the second character, match no alias and are used as stored, and a NULL path
            ' becomes ''.
            sSQL = "SELECT CASE WHEN [UNC].[Drive] IS NULL
                 THEN RTRIM(ISNULL([TDOC].[FILEPATH], ''))
            ELSE RTRIM([UNC].[UNC]) + RTRIM(SUBSTRING([TDOC].[FILEPATH], 3, LEN([TDOC].[FILEPATH]) - 2)) END AS [FILEPATH]
  FROM [dbo].[TemplateDocuments] [TDOC]
       LEFT OUTER JOIN [dbo].[UNCAlias] [UNC]
                    ON CASE WHEN LEN(ISNULL([TDOC].[FILEPATH], '')) < 3
                                 THEN 0
                            WHEN SUBSTRING([TDOC].[FiLEPATH], 2, 1) <> ':'
                                 THEN 0
                            WHEN SUBSTRING([TDOC].[FILEPATH], 1, 1) <> [UNC].[Drive]
                                 THEN 0
                            ELSE 1 END = 1"
        Else
            ' This differs from the query above only by the CODE filter. Single quotes in the code
            ' are doubled.
            sSQL = "SELECT CASE WHEN [UNC].[Drive] IS NULL
                 THEN RTRIM(ISNULL([TDOC].[FILEPATH], ''))
            ELSE RTRIM([UNC].[UNC]) + RTRIM(SUBSTRING([TDOC].[FILEPATH], 3, LEN([TDOC].[FILEPATH]) - 2)) END AS [FILEPATH]
  FROM [dbo].[TemplateDocuments] [TDOC]
       LEFT OUTER JOIN [dbo].[UNCAlias] [UNC]
                    ON CASE WHEN LEN(ISNULL([TDOC].[FILEPATH], '')) < 3
                                 THEN 0
                            WHEN SUBSTRING([TDOC].[FiLEPATH], 2, 1) <> ':'
                                 THEN 0
                            WHEN SUBSTRING([TDOC].[FILEPATH], 1, 1) <> [UNC].[Drive]
                                 THEN 0
                            ELSE 1 END = 1
 WHERE [TDOC].[CODE] = '" & sTDOCCODE.Replace("'", "''") & "'"
        End If
        Dim oDS As DataSet = Nothing
        Dim oDT As DataTable = Nothing
        Try
            oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL, True)
            oDT = oDS.Tables(0)
            With oDT
                'Set up the Progress Bar
                pbProgress.Minimum = 0
                pbProgress.Maximum = .Rows.Count
                pbProgress.Value = 0

                ' This starts at 1 because ProcessFile increments the value before showing it.
                tbPrecNo.Text = (pbProgress.Value + 1).ToString
                tbPrecTotal.Text = .Rows.Count.ToString

                For Each oRow As DataRow In .Rows
                    ProcessFile(oRow("FILEPATH"))
                Next

            End With
        Catch ex As Exception
            ' Word errors inside ProcessFile are caught there, so one bad file does not end the
            ' loop.
            LogAction("ERROR: Unable to get list of Templates")
            LogAction("        " & ex.Message)
        Finally
            If oDT IsNot Nothing Then
                Try
                    oDT.Dispose()
                Catch

                End Try
                oDT = Nothing
            End If
            If oDS IsNot Nothing Then
                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing
            End If
        End Try
        ' Completion is logged even after a query error.
        LogAction("")
        LogAction("COMPLETION: Processing Complete")
    End Sub

    Private Sub ProcessFile(ByVal sFile As String)
        LogAction("PROGRESS: Processing File: " & sFile)
        tbFile.Text = sFile

        ' The counter advances before the existence and extension checks, so skipped files still
        ' move the bar.
        pbProgress.Value = pbProgress.Value + 1
        tbPrecNo.Text = pbProgress.Value.ToString
        'Nudge the Screen to show the progress has occurred
        Me.Dispatcher.Invoke(New Action(AddressOf DummySub), System.Windows.Threading.DispatcherPriority.Render)

        'Test for file being non existent
        Dim bExists As Boolean = False
        Try
            bExists = File.Exists(sFile)
        Catch

        End Try
        If Not bExists Then
            LogAction("    DATA ISSUE: File does not exist")
            Exit Sub
        End If

        Dim sExt As String = String.Empty
        Try
            ' Lower-casing lets ".DOC" match. A path with no extension gives "", and it is skipped
            ' like any other non-Word type.
            sExt = Path.GetExtension(sFile).ToLower
            If sExt <> ".doc" And sExt <> ".docx" And sExt <> ".rtf" Then
                LogAction("    SKIP: File is not a Word document and does not need to be processed")
                Exit Sub
            End If
        Catch ex As Exception
            LogAction("    ERROR: Error getting File Extension")
            LogAction("    ERROR: " & ex.Message)
            Exit Sub
        End Try


        Dim oWDoc As Word.Document = Nothing
        Dim sWDocCurrentAction As String = String.Empty
        Dim sTempFile As String = String.Empty

        Try
            Dim dtstart As Date = Date.Now

            'Set an Object to a copy of Microsoft Word
            sWDocCurrentAction = "Instantiate Word"
            ' One Word instance is shared by every file. It is created on first use and quit in
            ' btnGo_Click, or after an open or temp-save failure.
            If moWApp Is Nothing Then
                moWApp = New Word.Application
                moWApp.Visible = True
                moWApp.Activate()
            End If

            'Open the File
            sWDocCurrentAction = "Open Document"
            If sExt = ".docx" Then 'Hopefully the testing that told us that we need to use .docx over .doc is no longer needed. I still want to check in case they forget.
                oWDoc = moWApp.Documents.Open(FileName:=sFile)
            Else
                oWDoc = moWApp.Documents.Open(FileName:=sFile, ConfirmConversions:=True, OpenAndRepair:=True)
            End If

            ' Word opens .doc and .rtf files, saves them as a .docx in the temp folder, closes the
            ' original and reopens the copy. The original file is not written again until the
            ' final SaveAs2 in its own format.
            If sExt <> ".docx" Then
                'It's a .doc or .rtf file so create a Temp .docx version firstly and then open that instead.
                Try
                    sTempFile = Path.GetTempPath
                    If Not Directory.Exists(sTempFile) Then
                        LogAction("ERROR: Cannot get Temp folder for DOCs")
                    End If
                    ' The temp name is built only from the source's base name, so sources with the
                    ' same name in different folders share one temp file. That is why any earlier
                    ' copy is deleted before saving.
                    sTempFile = Path.Combine(sTempFile, Path.GetFileNameWithoutExtension(sFile) & ".docx")

                    sWDocCurrentAction = "Check older version of Temporary Document"
                    If File.Exists(sTempFile) Then
                        sWDocCurrentAction = "Check older version of Temporary Document"
                        File.Delete(sTempFile)
                    End If

                    'Save the Temp file
                    sWDocCurrentAction = "Save Temporary Document"
                    oWDoc.SaveAs2(FileName:=sTempFile, FileFormat:=Word.WdSaveFormat.wdFormatDocumentDefault,
                                  CompatibilityMode:=Word.WdCompatibilityMode.wdCurrent)

                    Try
                        ' The original is closed unsaved, so it stays untouched until the final
                        ' save.
                        oWDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                    Catch

                    End Try

                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oWDoc)
                    Catch

                    End Try

                    'Open the Temporary document to continue processing
                    oWDoc = moWApp.Documents.Open(FileName:=sTempFile)

                Catch ex As Exception
                    If oWDoc IsNot Nothing Then
                        Try
                            oWDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch

                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWDoc)
                        Catch

                        End Try
                        oWDoc = Nothing
                    End If

                    LogAction("ERROR: Cannot create Temporary Copy for DOCs")
                    LogAction("        " & ex.Message)
                    Throw
                End Try
            End If

            'Declare this here so we can use it in between paragraph blocks
            Dim iParCount As Integer = 0
            Dim iLoop As Integer = 0

            ' From here on, for .doc and .rtf, oWDoc is the temporary .docx. For .docx it is the
            ' original, so the Save below already writes the source file.
            With oWDoc 'This now applies even if processing .docx and the open document is the temporary .docx
                'Set the Compatibility Mode to the latest version of Word
                sWDocCurrentAction = "Set Compatibility Mode"
                .SetCompatibilityMode(Word.WdCompatibilityMode.wdCurrent)
                sWDocCurrentAction = "Save after setting Compatibility Mode"
                .Save()

                'Loop through word doc causing spellcheck option to become false
                'Spell Checking Bug Overcome by checking spell check status of sentence, when turned to TRUE recheck it as FALSE
                Dim oPar As Word.Paragraph = Nothing
                Dim oRange As Word.Range = Nothing

                ' The count is read once. Paragraphs are 1-based, so iLoop runs from 1 to
                ' iParCount.
                iParCount = .Paragraphs.Count
                iLoop = 0

                pbParagraphProgress.Value = 0
                pbParagraphProgress.Minimum = 0
                pbParagraphProgress.Maximum = iParCount

                Do While iLoop < iParCount

                    iLoop = iLoop + 1

                    pbParagraphProgress.Value = iLoop
                    tbParNo.Text = iLoop.ToString
                    tbParTotal.Text = iParCount.ToString

                    'Nudge the Screen to show the progress has occurred
                    Me.Dispatcher.Invoke(New Action(AddressOf DummySub), System.Windows.Threading.DispatcherPriority.Render)

                    sWDocCurrentAction = "Process Paragraph Number " & iLoop.ToString
                    Try

                        oPar = .Paragraphs(iLoop)
                        oRange = oPar.Range

                        Try

                            ' Only paragraphs marked NoProofing are changed. SpellingChecked is
                            ' reset only inside those, and any failure leaves that paragraph as it
                            ' was.
                            If oRange.NoProofing Then
                                oRange.NoProofing = False
                                If oRange.SpellingChecked Then
                                    oRange.SpellingChecked = False
                                End If
                            End If
                        Catch

                        End Try

                    Catch ex As Exception
                        'Just drop to the next paragraph

                    Finally
                        'Need to be SUUUPER sure to release these or Word won't let go of the Word.exe process

                        'Do not log this as an issue just swallow the error and move on

                        If oRange IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRange)
                            Catch

                            End Try
                            oRange = Nothing
                        End If
                        If oPar IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPar)
                            Catch

                            End Try
                            oPar = Nothing
                        End If
                    End Try

                Loop
                ' dtstart is taken before Word is opened, so this time includes the opening,
                ' conversion and compatibility save.
                LogAction("Processed " & iParCount.ToString & " paragraphs. Processing took " & DateDiff(DateInterval.Second, dtstart, Date.Now).ToString & " seconds")

                'Save Temporary Document with SpellingChecked Option set to False.
                sWDocCurrentAction = "Turn Off Document Spelling Checked for """ & sFile & """"
                ' Clearing the document-level flag makes Word recheck spelling across the whole
                ' document, not just the paragraphs changed above.
                .SpellingChecked = False

                sWDocCurrentAction = "Save """ & sFile & """ after processing"
                If sExt = ".docx" Then
                    'Save the .docx
                    .Save()
                ElseIf sExt = ".doc" Then
                    If File.Exists(sFile) Then
                        'wdFormatDocument = 0, 'Format document (.doc)
                        Try
                            ' The original is deleted so SaveAs2 can write the same path in its
                            ' original format. A failed delete is ignored and SaveAs2 still tries
                            ' the path.
                            File.Delete(sFile)
                        Catch

                        End Try
                    End If
                    'Save the .doc
                    .SaveAs2(FileName:=sFile, FileFormat:=Word.WdSaveFormat.wdFormatDocument)
                ElseIf sExt = ".rtf" Then
                    If File.Exists(sFile) Then
                        'wdFormatRTF = 6, 'Format RTF (.rtf)
                        Try
                            File.Delete(sFile)
                        Catch

                        End Try
                    End If
                    'Save the .rtf
                    .SaveAs2(FileName:=sFile, FileFormat:=Word.WdSaveFormat.wdFormatRTF)
                End If

                'Close Temporary Document
                sWDocCurrentAction = "Close """ & sFile & """ after saving"
                ' After SaveAs2 the document is already saved under sFile, so closing discards
                ' nothing.
                .Close(Word.WdSaveOptions.wdDoNotSaveChanges)
            End With

            'Release word doc
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWDoc)
            Catch

            End Try
            oWDoc = Nothing

            LogAction("PROGRESS: COMPLETION: SUCCESS: File """ & sFile & """ Processed Successfully")
        Catch ex As Exception
            LogAction("ERROR: Error processing File """ & sFile & """")
            LogAction("        Current Action: " & sWDocCurrentAction)
            LogAction("            " & ex.Message)
            If oWDoc IsNot Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oWDoc)
                Catch

                End Try
                oWDoc = Nothing
            End If
            ' Word is quit only when opening or saving the temp copy failed. With moWApp set to
            ' Nothing, the next ProcessFile creates a fresh instance.
            If sWDocCurrentAction = "Open Document" Or sWDocCurrentAction = "Save Temporary Document" Then
                'We tried to open the document but an error occurred when doing so. Whether we had an instance of Word running or not, shut it down gracefully here cos if we don't, Word could hang
                If moWApp IsNot Nothing Then
                    Try
                        moWApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                    Catch

                    End Try
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(moWApp)
                    Catch

                    End Try
                    moWApp = Nothing
                End If
            End If
        Finally
            'Tried and Much cringing later and here it is - the Final Fix! Hopefully!
            If oWDoc IsNot Nothing Then
                ' Marking the document Saved keeps Close from prompting in the visible Word
                ' instance.
                If Not oWDoc.Saved Then
                    Try
                        oWDoc.Saved = True
                    Catch

                    End Try
                End If
                Try
                    oWDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                Catch ex As Exception

                End Try
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oWDoc)
                Catch

                End Try
                oWDoc = Nothing
            End If

        End Try

    End Sub

    Private Sub DummySub()
        'Contains nothing to Nudge the Screen to show the progress has occurred
    End Sub

    Private Sub LogAction(ByVal sAction As String)
        ' The log is kept in memory and written to a file once, at the end of btnGo_Click.
        msLog &= sAction
        msLog &= vbNewLine
    End Sub

    Private Sub btnGo_Click(sender As Object, e As RoutedEventArgs) Handles btnGo.Click
        ' A single run per window is allowed, because the window closes when the run finishes.
        If Not bActivated Then
            LogAction("INITIALISATION: Window Activated")
            bActivated = True
            'Open DB connection
            Dim oKHData As KHData = Nothing
            Try
                oKHData = New KHData
                ' A trivial statement is run first so the connection state and KHErrorCode can be
                ' checked before any template work.
                oKHData.ExecuteStatement("select 1", True)
                If oKHData.ConnectionIsOpen Then
                    tbServer.Text = oKHData.EvlavelServer
                    tbDatabase.Text = oKHData.EvlavelDatabase
                    tbConnection.Text = "Connected OK"
                End If
                If oKHData.KHErrorCode <> 0 Then
                    LogAction("ERROR: " & oKHData.KHErrorCode.ToString & " - " & oKHData.KHError)
                    LogAction("Processing Aborted")
                    tbConnection.Text = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                Else
                    Try
                        LogAction("INITIALISATION: Start Processing Templates")
                        ProcessTemplates(oKHData)
                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception
                LogAction("ERROR: " & ex.Message)
                LogAction("Processing Aborted")
            Finally
                If oKHData IsNot Nothing Then
                    Try
                        oKHData.CloseConnection()
                    Catch

                    End Try

                    Try
                        oKHData.Dispose()
                    Catch

                    End Try
                    oKHData = Nothing
                End If
            End Try

            ' Word is quit after the database is closed, whether or not processing succeeded.
            If moWApp IsNot Nothing Then
                Try
                    moWApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                Catch

                End Try

                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(moWApp)
                Catch

                End Try
                moWApp = Nothing
            End If

            LogAction("COMPLETION: Finished")
            'Output Log File
            Try
                ' The timestamp goes to the second, so each run gets its own log file.
                ' Process.Start opens it with the default handler for .txt.
                Dim sLogFile As String = Path.Combine(Path.GetTempPath(), "KHTemplateCorrectSpellCheckingLog" & Date.Now.ToString("yyyyMMddHHmmss") & ".txt")
                File.WriteAllText(sLogFile, msLog)
                System.Diagnostics.Process.Start(sLogFile)
            Catch

            End Try

            MsgBox("Finished")

            Me.Close()

        End If
    End Sub
End Class
