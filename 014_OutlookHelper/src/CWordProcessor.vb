' Drives Word through late-bound COM automation to print, convert, or count the pages of one
' document named on the command line. WordHelperLoadCMD must run first: it fills the public fields
' (source file, password, printer, page ranges, output format and path, markup mode, repair flag)
' that ProcessWordFile and its helpers read. ProcessWordFile gets the Word.Application object from
' the CCommon base and turns off Word's prompts and macros. It then opens the document, optionally
' round-trips it through the helper folder, and dispatches on m_sHelperAction to PrintWordFile,
' ConvertWordFile or GetWordFileInfo. The getinfo and convert paths add to the inherited
' m_ProcessedPagesCounter, and conversions are written to the helper folder before being copied to
' their destination. Once Word has been obtained, every path ends by closing the document unsaved,
' restoring the active printer and releasing the COM server.
Partial Friend Class CWordProcessor : Inherits CCommon

    Private Const m_sHelperID As String = "WordHelper"

    ''' <summary>
    ''' Values of Word and Office enumeration members, spelled out as plain constants because every
    ''' Word object here is reached through late binding on Object variables, with no type library
    ''' reference.
    ''' </summary>
    Private Const wdPrintRangeOfPages As Integer = 4
    Private Const wdStatisticPages As Integer = 2

    Private Const wdAlertsNone As Integer = 0
    Private Const wdDoNotSaveChanges As Integer = 0

    Private Const wdPropertyPages As Integer = 14

    Private Const wdPrintAllDocument As Integer = 0

    Private Const wdOrientLandscape As Integer = 1
    Private Const wdOrientPortrait As Integer = 0

    ''' <summary>
    ''' Encoding IDs returned by EncodingName2ID, which maps a charset name onto one of these four
    ''' or onto -1.
    ''' </summary>
    Public Const msoEncodingUTF8 As Integer = 65001
    Public Const msoEncodingKOI8R As Integer = 20866
    Public Const msoEncodingUSASCII As Integer = 20127
    Public Const msoEncodingWestern As Integer = 1252

    Private Const wdExportFormatPDF As Integer = 17
    Private Const wdExportFormatXPS As Integer = 18

    Private Const wdExportOptimizeForPrint As Integer = 0

    Private Const wdExportAllDocument As Integer = 0
    Private Const wdExportFromTo As Integer = 3

    Private Const wdExportDocumentWithMarkup As Integer = 7

    Private Const wdExportCreateWordBookmarks As Integer = 2
    Private Const wdExportDocumentContent As Integer = 0

    ''' <summary>
    ''' WordHelperLoadCMD sets this to "" when -prn is absent. GetWordFileInfo reads its Length, so
    ''' it must not still be Nothing by the time that method runs.
    ''' </summary>
    Public m_sPrinterName As String = Nothing
    ''' <summary>
    ''' Multiplier applied by GetWordFileInfo to every counted page; WordHelperLoadCMD defaults it
    ''' to 1.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Object = True
    Public m_bFitPagesToPrinterPageSize As Object = False
    ''' <summary>
    ''' Chosen from -outfmt by WordHelperLoadCMD. ExportWordFile turns it into a PDF, XPS or PDF/A
    ''' export, or into a plain SaveAs when it is Doc.
    ''' </summary>
    Public m_OutputFMT As WordFileFormat
    Public m_sOutputFilePath As String = Nothing
    ''' <summary>
    ''' When false, ExportWordFile replaces the destination with a unique name instead of writing
    ''' over an existing file.
    ''' </summary>
    Public m_bOwervriteExistingFile As Boolean
    Public m_sDocFile As String = Nothing
    ''' <summary>
    ''' WordHelperLoadCMD adds the -prange value (default "all") as one entry. ConvertWordFile
    ''' exports one file per entry, and GetWordFileInfo counts pages per entry.
    ''' </summary>
    Public m_PagesRange As New CWordRangesCollection
    Public m_sPassword As String = Nothing

    ''' <summary>
    ''' An empty header skips the whole header-insertion block in ProcessWordFile; any non-empty
    ''' text is written at the top of the document before the action runs.
    ''' </summary>
    Public m_sMailHeader As String = ""
    Public m_bSkipComments As Boolean = False
    Public m_bUpdateFields As Boolean = False
    Public m_bDisableAutoMacros As Boolean = True

    ''' <summary>
    ''' When true, ProcessWordFile records Word's recent-file list and hides it before opening the
    ''' document, then re-adds the recorded entries during cleanup.
    ''' </summary>
    Private m_bKeepRecentFiles As Object = False

    ''' <summary>
    ''' -1 is a sentinel meaning "leave the document window's markup view as Word opened it"; any
    ''' other value is applied in ProcessWordFile.
    ''' </summary>
    Private m_nMarkupMode As EMarkupMode = CType(-1, EMarkupMode)

    ''' <summary>
    ''' Only used when the action is print or convert. It then triggers the save-and-reopen round
    ''' trip through the helper folder in ProcessWordFile.
    ''' </summary>
    Public m_bOpenDocWithRepairing As Boolean = False

    Public m_nPageOrientation As EPageOrientation = EPageOrientation.PrinterDefault

    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    ''' <summary>
    ''' Parses the process command line into the fields above and returns True only for a recognised
    ''' verb. Switches that are absent fall back to the defaults written in each call.
    ''' </summary>
    Public Function WordHelperLoadCMD() As Boolean

        Dim bRet As Boolean = False
        Dim objCMD As New CCmdLineParser(System.Environment.GetCommandLineArgs)

        ' The log path is set before anything else, so every later message, including the echoed
        ' command line, reaches the file chosen by -log.
        Call SetLogFilePath(objCMD.GetFeatureValue("-log", "no"))


        Call SpannedMsgToLog("WordHelperLoadCMD() begins")

        ' The -spwd value is replaced by *** in both logged strings so the document password is
        ' not written to the log; masking only runs when a value was given.
        Dim sSecret As String = objCMD.GetFeatureValue("-spwd", "")
        Dim sCmdLine As String = objCMD.GetCommandLine()
        Dim sFeatures As String = objCMD.GetFeaturesList()
        If Not String.IsNullOrEmpty(sSecret) Then
            sCmdLine = Replace(sCmdLine, sSecret, "***")
            sFeatures = Replace(sFeatures, sSecret, "***")
        End If

        Call SpannedMsgToLog("WordHelperLoadCMD() command line: " & sCmdLine)
        Call SpannedMsgToLog("WordHelperLoadCMD() parsed features list: " & sFeatures)

        Me.m_sHelperAction = objCMD.GetFeatureValue("-verb", "")
        Me.m_sDocFile = objCMD.GetFeatureValue("-src", "")
        Me.m_sPassword = objCMD.GetFeatureValue("-spwd", " ")

        'printing settings
        Me.m_sPrinterName = objCMD.GetFeatureValue("-prn", "")
        Me.m_nCopiesToPrint = objCMD.GetIntegerFeatureValue("-copies", 1)
        Me.m_bCollatePrintedCopies = objCMD.GetBooleanFeatureValue("-collate", True)

        ' The range text is handed to the collection as one entry; how it is split into first and
        ' last pages is up to CWordRangesCollection.
        Me.m_PagesRange.Add(objCMD.GetFeatureValue("-prange", "all"))
        Me.m_bFitPagesToPrinterPageSize = objCMD.GetBooleanFeatureValue("-fit2prn", False)

        'conversion settings
        Dim sFmt As String = objCMD.GetFeatureValue("-outfmt", "pdf").ToLower
        Select Case sFmt
            Case "xps"
                Me.m_OutputFMT = WordFileFormat.Xps
            Case "pdfa", "pdf/a"
                Me.m_OutputFMT = WordFileFormat.PdfA
            Case "doc"
                Me.m_OutputFMT = WordFileFormat.Doc
            Case Else
                Me.m_OutputFMT = WordFileFormat.Pdf
        End Select
        Me.m_sOutputFilePath = objCMD.GetFeatureValue("-outfile", "")
        Me.m_bOwervriteExistingFile = objCMD.GetBooleanFeatureValue("-overwrite", False)

        'getinfo settings
        Me.m_bSkipComments = objCMD.GetBooleanFeatureValue("-skipcomments", False)
        Me.m_bUpdateFields = objCMD.GetBooleanFeatureValue("-updatefields", False)

        Me.m_bDisableAutoMacros = objCMD.GetBooleanFeatureValue("-disablemacros", True)

        Me.m_nMarkupMode = CType(objCMD.GetIntegerFeatureValue("-markupmode", -1), EMarkupMode)

        ' Passing the current field as the default keeps the class default when the switch is
        ' absent; the same pattern is used for -pageorient below.
        Me.m_bOpenDocWithRepairing = objCMD.GetBooleanFeatureValue("-repairing", Me.m_bOpenDocWithRepairing)

        Me.m_nPageOrientation = objCMD.GetIntegerFeatureValue("-pageorient", Me.m_nPageOrientation)

        ' Only the three known verbs make the load succeed. Any other -verb value, including an
        ' empty one, returns False even though every field has already been filled.
        Select Case m_sHelperAction
            Case Me.m_sPRINT, Me.m_sGETINFO, Me.m_sCONVERT
                bRet = True
        End Select

        If bRet Then
            Call SpannedMsgToLog("WordHelperLoadCMD() succeed.")
        Else
            Call ErrorMsgToLog("WordHelperLoadCMD() failed.")
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Handed to GetCOMServerObject as the COMServerQuit callback. It calls Quit on the late-bound
    ''' application and returns True unconditionally, so an error inside Quit surfaces as an
    ''' exception, not as False.
    ''' </summary>
    Public Function WordQuit(ByVal x As Object) As Boolean

        x.Quit()
        Call SpannedMsgToLog("WordQuit() function succeed.")

        Return True

    End Function

    ''' <summary>
    ''' Any COM error during Activate is logged and turned into a False result instead of
    ''' propagating to the caller.
    ''' </summary>
    Public Function ActivateDOC(ByRef WordDoc As Object) As Boolean

        Try
            Call SpannedMsgToLog("ActivateDOC(): try activate the document.")

            WordDoc.Activate()

        Catch ex As Exception
            Call ErrorMsgToLog("ActivateDOC(): document activation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        Call SpannedMsgToLog("ActivateDOC() succed.")

        Return True

    End Function

    ''' <summary>
    ''' Case-insensitive lookup of the four charset names that have a constant above. Any other
    ''' name, for example "iso-8859-5", yields -1.
    ''' </summary>
    Public Function EncodingName2ID(ByVal sEnc As String) As Integer
        Select Case sEnc.ToLower
            Case "utf-8"
                Return msoEncodingUTF8
            Case "koi8-r"
                Return msoEncodingKOI8R
            Case "us-ascii"
                Return msoEncodingUSASCII
            Case "windows-1252"
                Return msoEncodingWestern
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' Reads the whole file and looks for the first charset=" followed by a quote; an unquoted
    ''' charset=utf-8 does not match. The value runs up to the first carriage return, comma,
    ''' semicolon, '&gt;' or ')', and surrounding quotes are trimmed. For charset="utf-8"; the cut
    ''' gives utf-8" and trimming leaves utf-8, which maps to 65001. No marker at all also returns
    ''' -1.
    ''' </summary>
    Public Function GetMHTEncoding(ByVal sFile As String) As Integer
        Dim sHead As String = System.IO.File.ReadAllText(sFile)
        Dim sStartMark As String = "charset="""
        Dim acDqoutesMark() As Char = """".ToCharArray
        Dim acDelimetersMark() As Char = (ChrW(13) & ",;>)").ToCharArray
        Dim sEnc As String = Nothing
        Dim iPos As Integer = sHead.IndexOf(sStartMark)
        If iPos < 0 Then
            Return -1
        End If
        sHead = sHead.Substring(iPos + sStartMark.Length)
        sEnc = sHead.Substring(0, sHead.IndexOfAny(acDelimetersMark))
        sEnc = sEnc.Trim(acDqoutesMark)
        Return EncodingName2ID(sEnc)
    End Function

    ''' <summary>
    ''' Takes the major number before the first dot or comma of Application.Version and maps it to a
    ''' release year: "16.0" gives 2016 and "14.0" gives 2010. Majors without a case, such as 13 or
    ''' anything above 16, return -1, which makes every iWordVer &gt;= 2007 check in ProcessWordFile
    ''' false.
    ''' </summary>
    Public Function GetWordVersion(ByVal WordApp As Object) As Integer
        Dim iDotPos As Object = WordApp.Version.IndexOfAny(New Char() {","c, "."c})
        Dim sBegin As Object = WordApp.Version.Substring(0, iDotPos)
        Select Case Convert.ToInt32(sBegin)
            Case 9
                Return 2000
            Case 10
                Return 2002
            Case 11
                Return 2003
            Case 12
                Return 2007
            Case 14
                Return 2010
            Case 15
                Return 2013
            Case 16
                Return 2016
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' Runs the requested action on one document and returns the action's result. It also returns
    ''' False when Word cannot be obtained, the document does not open or a repair save fails. Each
    ''' group of setup steps has its own Try, so a failing preference does not stop processing.
    ''' Every path past the Word creation reaches the CleanDoc label, where the document is closed
    ''' and the printer restored.
    ''' </summary>
    Public Function ProcessWordFile() As Boolean

        Dim objApp As Object = Nothing
        Dim objDoc As Object = Nothing

        Dim iWordVer As Integer = 0
        Dim bRet As Boolean = False
        Dim sCurrentPrinter As String = Nothing

        Dim bRefreshRecentFiles As Boolean = True
        Dim iRecentFilesCount As Integer = 0
        Dim aRecentFiles As New List(Of String)

        Dim bOpenWithRepairing As Boolean = Me.m_bOpenDocWithRepairing

        Call SpannedMsgToLog("ProcessWordFile(): Attempt to process document file '" & Me.m_sDocFile & "'.")

        ' Every open and every derived file name below uses this returned path rather than
        ' m_sDocFile itself.
        Dim sProcessableDocFile As String = GetProcessableDocumentFile(Me.m_sDocFile)

        Try
            ' On failure the method returns at once and skips the cleanup section entirely.
            objApp = Me.GetCOMServerObject("Word.Application", New COMServerQuit(AddressOf WordQuit))
        Catch ex As Exception
            Call ErrorMsgToLog("ProcessWordFile(): 'Word.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        'get current printer of current instance of Word
        Try
            ' Saved so the cleanup section can set it back, because GetWordFileInfo switches
            ' ActivePrinter on this Word instance when a printer was given. If the read fails, the
            ' value stays Nothing and is still assigned back later.
            sCurrentPrinter = objApp.ActivePrinter
            Call SpannedMsgToLog("ProcessWordFile(): WordApp.ActivePrinter = '" & sCurrentPrinter & "'.")
        Catch exx As Exception
            Call ErrorMsgToLog("ProcessWordFile(): Unable to read WordApp.ActivePrinter value! Exception message: '" & exx.Message & "'.")
        End Try

        'get word version
        iWordVer = GetWordVersion(objApp)

        Try

            Call SpannedMsgToLog("ProcessWordFile(): MS Word " & iWordVer.ToString & " found.")

            ' Visibility is changed only when the creation status is nCreateObject; a Word
            ' obtained any other way keeps its window state.
            If Me.GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                objApp.Visible = False
            End If
        Catch ex As Exception
            Call ErrorMsgToLog("ProcessWordFile(): FAIL in changing application visibility. Exception message: '" & ex.Message & "'.")
        End Try

        Dim objIter As Object, objWordOptions As Object
        'remove all recent files from recent docs list, check if "Ask to update automatic links" option is off
        Try
            ' All preference changes share one Try, so the first failing assignment skips the rest
            ' of them. The document is still opened afterwards.
            objApp.DisplayAlerts = wdAlertsNone

            If Me.m_bKeepRecentFiles Then
                ' The display setting and the list maximum are kept so cleanup can restore them.
                ' The list itself is copied entry by entry because documents opened here would
                ' otherwise be added to it.
                bRefreshRecentFiles = objApp.DisplayRecentFiles()
                iRecentFilesCount = objApp.RecentFiles.Maximum

                If objApp.RecentFiles.Count > 0 Then
                    Call SpannedMsgToLog("ProcessWordFile(): List of recent files to save:")
                Else
                    Call SpannedMsgToLog("ProcessWordFile(): No recent files found.")
                End If

                For Each objIter In objApp.RecentFiles
                    Dim sCurFile As String = CombinePath(objIter.Path, objIter.Name)
                    Call SpannedMsgToLog(sCurFile)
                    aRecentFiles.Add(sCurFile)
                Next

                objApp.DisplayRecentFiles = False
            End If

            objApp.FeatureInstall = 0 'disable search unavailable features

            objWordOptions = objApp.Options
            objWordOptions.WarnBeforeSavingPrintingSendingMarkup = False 'disable message "Do you want to print that file anyway?"
            objWordOptions.BackgroundSave = True
            objWordOptions.SavePropertiesPrompt = False
            objWordOptions.PromptUpdateStyle = False
            objWordOptions.ConfirmConversions = False

            If Me.m_bDisableAutoMacros Then
                'see http://msdn.microsoft.com/en-us/library/office/aa195410(v=office.11).aspx
                objApp.AutomationSecurity = 3
            End If

            objApp.WordBasic.DisableAutoMacros(Me.m_bDisableAutoMacros) 'disable template macroses(!!!)

            ' These options are gated on the detected version, so an unrecognised version (-1)
            ' skips them just like an older Word.
            If iWordVer >= 2007 Then
                objWordOptions.DoNotPromptForConvert = True 'disable open following files in different versions
                objWordOptions.UpdateFieldsAtPrint = False 'disable update links before printing
                objWordOptions.UpdateLinksAtPrint = False 'disable update links before printing
                objApp.DisplayDocumentInformationPanel = False 'disable show document information panel
            End If

            objApp.AddIns.Unload(False) 'unload all add-ins after disabling their load (for not current user?)

        Catch ex As Exception
            Call ErrorMsgToLog("ProcessWordFile(): FAIL in changing Word application preferences. Exception message: '" & ex.Message & "'.")
        End Try


        ' OpenWordFile returns the opened document through objDoc. A failed open jumps to CleanDoc
        ' with bRet still False.
        If Not Me.OpenWordFile(objApp, sProcessableDocFile, Me.m_sPassword, objDoc, bOpenWithRepairing) Then
            GoTo CleanDoc
        End If

        Try

            ' Target of the repair round trip: .docx with format 16 when Word is 2007 or newer,
            ' otherwise .doc with format 0.
            Dim sSaveAsExt As String = ".doc"
            Dim iFormat As Integer = 0

            If iWordVer >= 2007 Then
                sSaveAsExt = ".docx"
                iFormat = 16
            End If

            Select Case Me.m_sHelperAction
                Case Me.m_sPRINT, Me.m_sCONVERT

                    ' The repaired document is saved to a "(1)" copy in the helper folder, closed
                    ' and reopened with repairing, then saved again under the plain name and
                    ' reopened once more. Later steps therefore act on a file copy in the helper
                    ' folder, not on the source document.
                    If bOpenWithRepairing Then 'in order to save document folded as file

                        Dim sSaveAsPath As String = CombinePath(GetHelperFolderPath(), GetFileName(sProcessableDocFile) & "(1)" & sSaveAsExt)
                        Dim sSaveAsFileName As String = CreateUnicueFileName(sSaveAsPath, False)

                        Try
                            objDoc.SaveAs(sSaveAsFileName, iFormat)
                        Catch ex As Exception
                            Call SpannedMsgToLog("ProcessWordFile() failed in SaveAs('" & sSaveAsFileName & "'). Exception message: " & ex.Message)
                            ' The document that is still open is closed by the CleanDoc section,
                            ' and the method returns False.
                            GoTo CleanDoc
                        End Try

                        ' Each copy is closed and released before the next open, so objDoc only
                        ' ever refers to one open document.
                        objDoc.Close(wdDoNotSaveChanges)
                        FinalReleaseComObject(objDoc)
                        objDoc = Nothing

                        If Not Me.OpenWordFile(objApp, sSaveAsFileName, Me.m_sPassword, objDoc, bOpenWithRepairing) Then
                            Throw New Exception("Unable to open file '" & sSaveAsFileName & "'")
                        End If

                        ' The second save drops the "(1)" suffix and passes no format argument, so
                        ' Word picks the format.
                        sSaveAsPath = CombinePath(GetHelperFolderPath(), GetFileName(sProcessableDocFile) & sSaveAsExt)
                        sSaveAsFileName = CreateUnicueFileName(sSaveAsPath)

                        Try
                            objDoc.SaveAs(sSaveAsFileName)
                        Catch ex As Exception
                            Call SpannedMsgToLog("ProcessWordFile() failed in SaveAs('" & sSaveAsFileName & "'). Exception message: " & ex.Message)
                            GoTo CleanDoc
                        End Try

                        objDoc.Close(wdDoNotSaveChanges)
                        FinalReleaseComObject(objDoc)
                        objDoc = Nothing

                        ' This branch only runs when repairing was requested, so the first attempt
                        ' is a plain open; only if that fails is the file opened again with
                        ' repairing.
                        If Not Me.OpenWordFile(objApp, sSaveAsFileName, Me.m_sPassword, objDoc, Not bOpenWithRepairing) Then
                            If Not Me.OpenWordFile(objApp, sSaveAsFileName, Me.m_sPassword, objDoc, (bOpenWithRepairing)) Then
                                Throw New Exception("Unable to open file '" & sSaveAsFileName & "'")
                            End If
                        End If

                    End If

            End Select

            ' Applied before any header is inserted or the action runs, so printing and exporting
            ' use the requested markup view.
            If CType(-1, EMarkupMode) <> Me.m_nMarkupMode Then
                objDoc.ActiveWindow.View.MarkupMode = Me.m_nMarkupMode
            End If

            ' Writes m_sMailHeader as its own paragraph at the top of the document and underlines
            ' it with a bottom border. Each step has its own Try, so a failure in one is logged
            ' and the next is still attempted.
            If Me.m_sMailHeader.Length > 0 Then
                Try
                    ' Splitting repeats while the selection lies inside a table, so the header is
                    ' not placed in a table cell.
                    While (objApp.Selection.Tables.Count > 0)
                        objApp.Selection.SplitTable()
                    End While
                Catch ex As Exception
                    Call SpannedMsgToLog("ProcessWordFile(): WordApp.Selection.Tables exception: " & ex.Message)
                End Try
                Try
                    ' A paragraph break is inserted at position 0 first, so the header text
                    ' inserted next at position 0 ends up in its own paragraph ahead of the
                    ' original content.
                    With objDoc.Range(Start:=0, End:=0)
                        .Font.Size = 10
                        .Text = vbCrLf
                    End With
                Catch ex As Exception
                    Call SpannedMsgToLog("ProcessWordFile(): exception in adding mailing helper: " & ex.Message)
                End Try
                Try
                    ' Selecting the inserted header makes the following Selection.Borders call
                    ' apply to it.
                    With objDoc.Range(Start:=0, End:=0)
                        .Font.Size = 10
                        .Text = Me.m_sMailHeader
                        .Select()
                    End With
                Catch ex As Exception
                    Call SpannedMsgToLog("ProcessWordFile(): exception in adding mailing helper: " & ex.Message)
                End Try
                Try
                    ' Uses Word's default border style, width and colour for the line separating
                    ' the header from the body.
                    With objApp.Selection.Borders(-3) 'wdBorderBottom
                        .LineStyle = objApp.Options.DefaultBorderLineStyle
                        .LineWidth = objApp.Options.DefaultBorderLineWidth
                        .Color = objApp.Options.DefaultBorderColor
                    End With
                Catch ex As Exception
                    Call SpannedMsgToLog("ProcessWordFile(): exception in adding border under mailing helper: " & ex.Message)
                End Try
            End If

            ' The verb was already checked by WordHelperLoadCMD; Case Else only logs and leaves
            ' bRet False.
            Select Case m_sHelperAction

                Case Me.m_sPRINT
                    bRet = Me.PrintWordFile(objDoc)
                Case Me.m_sCONVERT
                    bRet = Me.ConvertWordFile(objDoc)
                Case Me.m_sGETINFO
                    bRet = Me.GetWordFileInfo(objDoc)
                Case Else
                    Call ErrorMsgToLog("ProcessWordFile() error: Invalid action name: '" & m_sHelperAction & "'!")
            End Select

        Catch ex As Exception
            Call ErrorMsgToLog("ProcessWordFile(): failed attempt in accessing to Word document! Exception message: '" & ex.Message & "'.")
        End Try
' Setting Saved to True before Close marks the document as unchanged, so the header insertion and
' repair edits are thrown away without a prompt.
CleanDoc:
        Try
            Call SpannedMsgToLog("ProcessWordFile(): try close Word document.")
            If Not IsNothing(objDoc) Then
                objDoc.Saved = True
                objDoc.Close(wdDoNotSaveChanges)
                FinalReleaseComObject(objDoc)
                objDoc = Nothing
            End If
        Catch ex As Exception
            Call ErrorMsgToLog("ProcessWordFile(): Word document closing failed! Exception message: '" & ex.Message & "'.")
        End Try

        ' Recent-file and printer restores share one Try, so a failure while re-adding recent
        ' files also skips restoring the printer.
        Try

            If Me.m_bKeepRecentFiles Then
                objApp.DisplayRecentFiles = bRefreshRecentFiles
                objApp.RecentFiles.Maximum = iRecentFilesCount

                If aRecentFiles.Count > 0 Then
                    Call SpannedMsgToLog("ProcessWordFile(): Restoring list of recent files:")
                Else
                    Call SpannedMsgToLog("ProcessWordFile(): No recent files to restore.")
                End If

                For Each sFile As String In aRecentFiles
                    Call SpannedMsgToLog(sFile)
                    objApp.RecentFiles.Add(sFile)
                Next

            End If

            'set document printer to previous value
            objApp.ActivePrinter = sCurrentPrinter
            Call SpannedMsgToLog("ProcessWordFile(): WordApp.ActivePrinter is restored to '" & sCurrentPrinter & "'.")

        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): Unable to restore WordApp.ActivePrinter value! Exception message: '" & ex.Message & "'.")
        End Try

        ' Released last, after the document is closed and Word's state restored; bRet is returned
        ' whatever the cleanup outcome.
        Call Me.ReleaseCOMServerObject()

        Return bRet


    End Function

    ''' <summary>
    ''' Counts pages without printing: every range in m_PagesRange is clipped to pages 1 through the
    ''' document's page count, and each clipped length times m_nCopiesToPrint is added to
    ''' m_ProcessedPagesCounter.
    ''' </summary>
    Private Function GetWordFileInfo(ByRef WordDoc As Object) As Boolean

        Dim bRet As Boolean = False

        Try
            ' The printer is switched before repaginating because Word lays out pages for the
            ' active printer, so the count follows that printer's page setup.
            If Me.m_sPrinterName.Length > 0 Then
                Call SpannedMsgToLog("GetWordFileInfo(): Attempt to change 'WordDoc.Application.ActivePrinter' to: '" & Me.m_sPrinterName & "'")
                WordDoc.Application.ActivePrinter = Me.m_sPrinterName
            End If

            Call SpannedMsgToLog("GetWordFileInfo(): Attempt to call WordDoc.Repaginate()")
            WordDoc.Repaginate()

            Call SpannedMsgToLog("GetWordFileInfo(): Attempt to call WordDoc.ComputeStatistics(wdStatisticPages)")

            Dim objPages As Object = WordDoc.ComputeStatistics(wdStatisticPages)
            Dim iI As Integer
            For iI = 0 To m_PagesRange.GetItemsQuantity - 1

                ' A range that misses the document entirely comes back as Nothing and adds
                ' nothing. For example, a clipped length of 2 with 3 copies adds 6.
                Dim objRange As CWordRange = m_PagesRange.GeItem(iI).IntersectionWith((New CWordRange("1", objPages)))

                If Not IsNothing(objRange) Then
                    m_ProcessedPagesCounter += objRange.Length() * m_nCopiesToPrint
                End If

            Next

            bRet = True

        Catch ex As Exception
            Call ErrorMsgToLog("GetWordFileInfo(): failed attempt in getting to Word document info! Exception message: '" & ex.Message & "'.")
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Exports one file per page range and returns True if at least one export succeeded. An
    ''' exception, for instance from converting a range bound to Long, resets the result to False
    ''' even after earlier successes.
    ''' </summary>
    Private Function ConvertWordFile(ByRef WordDoc As Object) As Boolean

        Dim bRet As Boolean = False

        Try
            Dim iItemsQ As Integer = m_PagesRange.GetItemsQuantity

            If iItemsQ > 0 Then

                Dim iI As Integer
                For iI = 0 To iItemsQ - 1

                    Dim objRange As CWordRange = m_PagesRange.GeItem(iI)

                    Call SpannedMsgToLog(" ConvertWordFile(): try call ExportWordFile()")

                    ' The range bounds are text and are converted with CLng; a non-numeric bound
                    ' throws and ends the whole loop in the Catch below.
                    If Me.ExportWordFile(WordDoc, CLng(objRange.m_sFirst), CLng(objRange.m_sLast)) Then

                        bRet = True

                        ' Only the pages actually present in the document count: the exported
                        ' range is clipped to 1 through the page count before its length is added,
                        ' and nothing is added when they do not overlap.
                        Dim objPages As Object = WordDoc.ComputeStatistics(wdStatisticPages)
                        Dim objDocRange As CWordRange = objRange.IntersectionWith((New CWordRange("1", objPages)))
                        If Not IsNothing(objDocRange) Then m_ProcessedPagesCounter += objDocRange.Length()

                        Call SpannedMsgToLog(" ConvertWordFile(): ExportWordFile() succeed")

                    Else
                        Call ErrorMsgToLog(" ConvertWordFile(): ExportWordFile() failed!")
                    End If
                Next
            Else
                Call ErrorMsgToLog(" ConvertWordFile(): Document converting failed! No page ranges to convert!")
            End If

        Catch ex As Exception
            bRet = False
            Call ErrorMsgToLog(" ConvertWordFile(): Document converting failed! Exception message = '" & ex.Message & "'.")
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the document to a unique file in the helper folder, then copies it to the
    ''' destination, and returns the copy's result. A successful export whose copy fails still
    ''' reports False.
    ''' </summary>
    Private Function ExportWordFile(ByRef WordDoc As Object, ByVal nStart As Long, ByVal nEnd As Long) As Boolean

        Dim IsNativelyExported As Boolean = False
        Dim nFileFormat As Integer = wdExportFormatPDF
        Dim bPDFa As Boolean = False

        Dim sDestinationPath As String = Me.m_sOutputFilePath

        ' Without overwrite, the destination becomes a unique name, so repeated ranges sent to one
        ' -outfile produce separate files.
        If Not Me.m_bOwervriteExistingFile Then
            sDestinationPath = CreateUnicueFileName(sDestinationPath)
        End If
        ' The working file keeps the destination's name and extension but sits in the helper
        ' folder, made unique so a leftover file there is not reused.
        Dim sExportedFilePathName As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileNameExt(sDestinationPath)))

        ' PDF/A is a PDF export with the final ISO 19005-1 argument set to True; XPS only changes
        ' the export format.
        Select Case Me.m_OutputFMT
            Case WordFileFormat.PdfA
                bPDFa = True
            Case WordFileFormat.Xps
                nFileFormat = wdExportFormatXPS
        End Select

        Try
            ' Doc output is a SaveAs to the working path with no format argument, so the page
            ' range has no effect.
            If Me.m_OutputFMT = WordFileFormat.Doc Then
                WordDoc.SaveAs(sExportedFilePathName)
            ElseIf nStart = 0 And -1 = nEnd Then
                Call SpannedMsgToLog(" ExportWordFile(): try call ExportAsFixedFormat('" & sExportedFilePathName & "', " & nFileFormat & _
                        ", False ," & wdExportOptimizeForPrint & ", " & wdExportAllDocument & ", , , " & _
                        wdExportDocumentWithMarkup & ", True, True, " & wdExportCreateWordBookmarks & _
                        ", True, True, " & bPDFa & ")")
                WordDoc.ExportAsFixedFormat(sExportedFilePathName, nFileFormat, False, wdExportOptimizeForPrint, wdExportAllDocument, , , wdExportDocumentContent, True, True, wdExportCreateWordBookmarks, True, True, bPDFa)
            Else
                ' Other ranges are clamped to start at page 1, and a last page of -1 means "to
                ' CWordRange.MAXVALUE": 0 to 5 exports pages 1 to 5, and 3 to -1 exports page 3
                ' onward.
                nStart = CMath.Maximum(1, nStart)
                If -1 = nEnd Then
                    nEnd = CWordRange.MAXVALUE
                End If

                Call SpannedMsgToLog(" ExportWordFile(): try call ExportAsFixedFormat('" & sExportedFilePathName & "', " & nFileFormat & _
                    ", False ," & wdExportOptimizeForPrint & ", " & wdExportFromTo & ", " & nStart & ", " & _
                    nEnd & ", " & wdExportDocumentWithMarkup & ", True, True, " & wdExportCreateWordBookmarks & _
                    ", True, True, " & bPDFa & ")")
                WordDoc.ExportAsFixedFormat(sExportedFilePathName, nFileFormat, False, wdExportOptimizeForPrint, wdExportFromTo, nStart, nEnd, wdExportDocumentContent, True, True, wdExportCreateWordBookmarks, True, True, bPDFa)
            End If

            IsNativelyExported = True

        Catch ex As Exception
            Call ErrorMsgToLog("  ExportWordFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")

            ' On a failed export the partial output is removed, and so is the destination when it
            ' is only the empty file reserved by CreateUnicueFileName; an existing file stays.
            Call RemoveFile(sExportedFilePathName)
            If Not Me.m_bOwervriteExistingFile Then Call RemoveFile(sDestinationPath)

            Return False
        End Try

        If IsNativelyExported Then
            Call SpannedMsgToLog("  ExportWordFile(): Document is exported to '" & _
                                 sExportedFilePathName & "' (" & GetFileLength(sExportedFilePathName).ToString & " bytes).")
            IsNativelyExported = CopyFile(sExportedFilePathName, sDestinationPath)
        Else
            ErrorMsgToLog("  ExportWordFile(): Document export attempt failed!'")
        End If

        Return IsNativelyExported

    End Function

End Class
