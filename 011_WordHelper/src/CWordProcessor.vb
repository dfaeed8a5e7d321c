' Drives Word through late-bound COM automation to print a document or export it as PDF, PDF/A or
' XPS, as the process command line asks. WordHelperLoadCMD must run first: it fills the public
' fields for action, document path, printer, copies, page ranges, output format and path, and
' password, and every later step reads them. ProcessWordFile then checks the source, gets a
' Word.Application object, opens the document through OpenWordFile and hands it to PrintWordFile
' or ConvertWordFile. Both of those turn m_PagesRange items into Word page ranges and add to
' m_ProcessedPagesCounter. Once the processable path has been obtained, ProcessWordFile removes it
' on every exit.
Option Explicit On

Imports System.Diagnostics.Debug
Imports OOHelper.CMath
Imports System.Runtime

''' <summary>
''' Its state lives in public fields that WordHelperLoadCMD writes and ProcessWordFile,
''' PrintWordFile, ConvertWordFile and ExportWordFile read, so these calls only work in that order.
''' </summary>
Class CWordProcessor
    Inherits CCommon

    'WdPrintRange
    Const wdPrintRangeOfPages As Int32 = &H4
    'WdStatisticUnit
    Const wdStatisticPages As Int32 = &H2

    'WdAlertLevel
    Const wdAlertsNone As Integer = 0

    'WdSaveOptions.
    Const wdDoNotSaveChanges As Integer = 0
    'WdPrintOutRange
    Const wdPrintAllDocument As Int32 = 0

    'The WdExportFormat
    Const wdExportFormatPDF As Integer = 17
    Const wdExportFormatXPS As Integer = 18

    'The WdExportOptimizeFor object.
    Const wdExportOptimizeForPrint As Integer = 0

    'The WdExportRange object.
    Const wdExportAllDocument As Integer = 0
    Const wdExportFromTo As Integer = 3

    'The WdExportItem object.
    Const wdExportDocumentWithMarkup As Integer = 7

    'The WdExportCreateBookmarks object.
    Const wdExportCreateWordBookmarks As Integer = 2

    'The WdExportDocStructureTags object.
    Const wdExportDocumentContent As Integer = 0


    ''' <summary>
    ''' Acts as the open end of a page range: a last page of "-1" is replaced by this value in
    ''' PrintWordFile and ExportWordFile, and a print range from "0" to it makes PrintWordFile
    ''' switch to printing the whole document.
    ''' </summary>
    Const m_nMaxDOCPages As Int32 = 9999999

    Public m_sPrinterName As String
    ''' <summary>
    ''' PrintWordFile refuses to print when this is below 1, and the page counter is multiplied by
    ''' it.
    ''' </summary>
    Public m_nCopiesToPrint As Int32
    Public m_bCollatePrintedCopies As Boolean
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String
    Public Const m_bOwervriteExistingFile As Boolean = True

    Public m_sDocFile As String
    ''' <summary>
    ''' Each item exposes sFirst and sLast as strings; a first page of "0" counts from page 1 and a
    ''' last page of "-1" means up to the end of the document.
    ''' </summary>
    Public m_PagesRange As New CWordRangesCollection

    ''' <summary>
    ''' OpenWordFile passes this field, not its own password parameter, to both Word open calls.
    ''' </summary>
    Public m_sPassword As String

    Sub New()
        ' Starts at zero, so printing is refused unless the command line has set a copy count.
        m_nCopiesToPrint = 0
    End Sub

    ''' <summary>
    ''' Returns True only for the print or convert action when at least 9 arguments are present,
    ''' with args(0) being the program itself; for any other action the result stays False.
    ''' Convert.ToInt32 and Convert.ToBoolean are not wrapped in a Try, so a non-numeric copies or
    ''' collate argument throws out of this function.
    ''' </summary>
    Public Function WordHelperLoadCMD() As Boolean
        WordHelperLoadCMD = False
        Dim args() As String = System.Environment.GetCommandLineArgs()
        ' A default log setting is applied first, and the real one from argument 8 replaces it
        ' only after the arguments have been counted.
        SetLogFilePath("no")
        ' 0 element = command line, 1 - second, etc;
        If (args.Length < 2) Then
            MsgToConsole("WordHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        ' The action is lower-cased before it is compared with m_sPRINT and m_sCONVERT.
        m_sHelperAction = args.GetValue(1).ToString.ToLower

        If (m_sHelperAction = m_sPRINT) Then

            ' Print layout: 2 document, 3 printer, 4 copies, 5 collate flag, 6 page range, 7
            ' password, 8 log path.
            Dim nMinArgsQuantity As Int32 = 9
            If (args.Length < nMinArgsQuantity) Then
                MsgToConsole("WordHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & args.Length & " of " & nMinArgsQuantity & ".")
                Return False
            End If
            m_sDocFile = CStr(args.GetValue(2))
            m_sPrinterName = CStr(args.GetValue(3))
            m_nCopiesToPrint = Convert.ToInt32(args.GetValue(4))
            ' The collate flag arrives as an integer, so "0" gives False and any other number
            ' gives True.
            m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(args.GetValue(5)))
            ' The whole range argument is handed to m_PagesRange.Add, which later yields the items
            ' with sFirst and sLast.
            m_PagesRange.Add(CStr(args.GetValue(6)))
            m_sPassword = CStr(args.GetValue(7))
            SetLogFilePath((args.GetValue(8)).ToString.ToLower)
            WordHelperLoadCMD = True
        ElseIf (m_sHelperAction = m_sCONVERT) Then
            ' Convert layout: 2 document, 3 output format, 4 page range, 5 output path, 7
            ' password, 8 log path.
            Dim nMinArgsQuantity As Int32 = 9
            If (args.Length < nMinArgsQuantity) Then
                MsgToConsole("WordHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & args.Length & " of " & nMinArgsQuantity & ".")
                Return False
            End If
            m_sDocFile = CStr(args.GetValue(2))
            ' Lower-cased so that the "pdf", "pdf/a" and "xps" comparisons in ExportWordFile
            ' match.
            m_sOutputFMT = (args.GetValue(3).ToLower)

            m_PagesRange.Add(CStr(args.GetValue(4)))

            m_sOutputFilePath = CStr(args.GetValue(5))
            m_sPassword = CStr(args.GetValue(7))

            SetLogFilePath((args.GetValue(8)).ToString.ToLower)
            WordHelperLoadCMD = True
        End If
        SpannedMsgToLog("WordHelperLoadCMD() succeed.")
    End Function
    ''' <summary>
    ''' Passed to GetCOMServerObject as a callback; it receives the Word application object and
    ''' calls its Quit method late-bound.
    ''' </summary>
    Public Function WordQuit(ByVal x As Object) As Boolean
        x.Quit()
        SpannedMsgToLog("WordQuit() function succeed.")
        Return True
    End Function

    ''' <summary>
    ''' Reports failure as False instead of throwing, so that OpenWordFile can keep retrying
    ''' activation.
    ''' </summary>
    Public Function ActivateDOC(ByRef WordDoc As Object) As Boolean
        Try
            SpannedMsgToLog("ActivateDOC(): try activate the document.")

            WordDoc.Activate()
        Catch ex As Exception
            ErrorMsgToLog("ActivateDOC(): document activation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try
        SpannedMsgToLog("ActivateDOC() succed.")
        Return True
    End Function

    ''' <summary>
    ''' bOpenNoRepairDialog works both ways: True on entry asks for OpenNoRepairDialog first, and on
    ''' return it is True only if that call succeeded, False if Open was used. On success WordDoc
    ''' holds an activated document with proofing marks hidden.
    ''' </summary>
    Public Function OpenWordFile(ByRef WordApp As Object, ByVal sProcessableDocument As String, ByVal sPassword As String, ByRef WordDoc As Object, ByRef bOpenNoRepairDialog As Boolean) As Boolean
        Try
            If (bOpenNoRepairDialog = False) Then
                ' This throw is caught by the Catch below, so passing False does not fail the
                ' call; it skips straight to the fallback Open call.
                Throw New System.Exception("OpenWordFile(): Go use Open() instead of OpenNoRepairDialog()!")
            End If
            SpannedMsgToLog("OpenWordFile(): Attempt to open file '" & sProcessableDocument & "'.")

            ' Opens read-only, not added to recent files, invisible, with OpenAndRepair and
            ' NoEncodingDialog set and the password from m_sPassword.
            WordDoc = WordApp.Documents.OpenNoRepairDialog(sProcessableDocument, False, True, False, m_sPassword, , , , , , , False, True, , True, )

            SpannedMsgToLog("OpenWordFile(): OpenNoRepairDialog() succeed!")
            bOpenNoRepairDialog = True
        Catch ex As Exception
            ' Cleared here so the caller knows the document came from the plain Open call.
            bOpenNoRepairDialog = False
            Try
                SpannedMsgToLog("OpenWordFile(): OpenNoRepairDialog() failed! Exception message: '" & ex.Message & "'. Try use Open() method.")
                ' The third argument, 1, is the ReadOnly position of Documents.Open, and the fifth
                ' is the document password.
                WordDoc = WordApp.Documents.Open(sProcessableDocument, , 1, , m_sPassword)

                SpannedMsgToLog("OpenWordFile(): Open() succeed!")
            Catch ex2 As Exception
                ErrorMsgToLog("OpenWordFile(): '" & sProcessableDocument & "' file loading failed! Exception message: '" & ex2.Message & "'.")
                Return False
            End Try
        End Try

        Try
            SpannedMsgToLog("OpenWordFile(): before 'IsComObject(WordDoc)' call.")
            If (False = IsComObject(WordDoc)) Then
                Throw New System.Exception("WordDoc is not a COM object!")
            End If
            SpannedMsgToLog("OpenWordFile(): Document is loaded: '" & sProcessableDocument & "'.")

            Dim Version As Object
            Dim nTryCount As Int32 = 1
            ' Activation is retried with a 2 second pause: attempt k fails with nTryCount = k, so
            ' the document is closed and the exception raised only after the 65th failure, about
            ' 128 seconds of waiting.
            Do Until ActivateDOC(WordDoc)

                If (nTryCount > 64) Then
                    Try
                        ' Marking the document saved before Close with wdDoNotSaveChanges keeps
                        ' Word from asking about changes, and FinalReleaseComObject drops the
                        ' reference before giving up.
                        WordDoc.Saved = True
                        WordDoc.Close(wdDoNotSaveChanges)
                        FinalReleaseComObject(WordDoc)
                    Catch ex As Exception
                        ErrorMsgToLog("OpenWordFile(): failed attempt in skiping Word document activation! Exception message: '" & ex.Message & "'.")
                    End Try

                    ' Caught by the enclosing Catch, so the caller receives False rather than an
                    ' exception.
                    Throw New System.Exception("Quantity of failed attemts of the document activations is " & nTryCount)
                End If

                'Это некое извращение, чтобы не вызывать сабвей, но чтобы при этом не подлежала оптимизации инструкция
                Version = WordApp.Version

                ' Pauses between activation attempts; the loop has no other delay.
                System.Threading.Thread.Sleep(2000)
                nTryCount += 1
            Loop

        Catch ex As Exception
            ErrorMsgToLog("OpenWordFile(): failed attempt in accessing to Word document! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        ' These settings are best effort: a failure is only logged and the function still returns
        ' True.
        Try
            WordApp.ActiveWindow.Visible = False
            WordDoc.ShowGrammaticalErrors = False
            WordDoc.ShowSpellingErrors = False
            WordDoc.Saved = True ' это устанавливает, чтобы в случае отмены при завершении приложения Word автоматически закрывало документ.
        Catch ex1 As Exception
            ErrorMsgToLog("OpenWordFile(): failed attempt in changing Word document features! Exception message: '" & ex1.Message & "'.")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the print or convert result, or False when an earlier step fails; Word is released
    ''' and the processable file removed on every path after they were obtained.
    ''' </summary>
    Public Function ProcessWordFile() As Boolean
        Dim sProcessableDocument As String
        Dim WordApp As Object = Nothing
        Dim WordDoc As Object = Nothing
        Dim retBoolVal As Boolean = False

        SpannedMsgToLog("ProcessWordFile(): Attempt to process document file '" & m_sDocFile & "'.")

        If (IsFileExists(m_sDocFile) = False) Then
            ErrorMsgToLog("ProcessWordFile(): Unable to find file '" & m_sDocFile & "'.")
            Return False
        End If

        ' From here on, every return and the normal end remove sProcessableDocument.
        sProcessableDocument = GetProcessableDocumentFile(m_sDocFile, "WordHelper")

        If (CanReadTheFile(sProcessableDocument) = False) Then
            ErrorMsgToLog("ProcessWordFile(): Unable to read from file '" & sProcessableDocument & "'.")
            RemoveFile(sProcessableDocument)
            Return False
        End If

        Try
            ' WordQuit is registered with the server object so that it can be called on the Word
            ' instance.
            WordApp = GetCOMServerObject("Word.Application", AddressOf WordQuit)
        Catch pEx1 As Exception
            ErrorMsgToLog("ProcessWordFile(): 'Word.Application' instance creation failed! Exception message: '" & pEx1.Message & "'.")
            RemoveFile(sProcessableDocument)
            Return False
        End Try

        Try
            SpannedMsgToLog("ProcessWordFile(): WordApp.ActivePrinter = " + WordApp.ActivePrinter + "'.")
        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): Unable to read WordApp.ActivePrinter value! Exception message: '" & ex.Message & "'.")
        End Try

        Try
            ' Application-wide settings such as hidden window, no alerts and disabled auto macros
            ' are applied only when the creation status is nCreateObject; errors are logged and
            ' processing continues.
            If (GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject) Then
                'Отключение видимости ворд. В случае, когда видимость не отключена, pdf диалог сохранения файла отображается на рабочем столе и удаление файла выдает ошибку.
                WordApp.Visible = False

                'AutomationSecurity 3- зачем-то это надо
                WordApp.DisplayAlerts = wdAlertsNone
                WordApp.DisplayRecentFiles = False
                WordApp.FeatureInstall = 0
                WordApp.AutomationSecurity = 3
                With WordApp.Options
                    .WarnBeforeSavingPrintingSendingMarkup = False
                    .BackgroundSave = True
                    .SavePropertiesPrompt = False
                    .PromptUpdateStyle = False
                    .ConfirmConversions = False
                    WordApp.WordBasic.DisableAutoMacros(1)
                    .DoNotPromptForConvert = True
                    .UpdateFieldsAtPrint = False
                    .UpdateLinksAtPrint = False
                End With
                WordApp.DisplayDocumentInformationPanel = False
            End If
        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): FAIL in changing application visibility. Exception message: '" & ex.Message & "'.")
        End Try

        Try
            SpannedMsgToLog("ProcessWordFile(): Attempt to skip word addins loading to increase document processing speed.")
            ' Unload(False) removes add-ins from the list without deleting them; a failure is only
            ' logged.
            WordApp.AddIns.Unload(False)
        Catch ex As Exception
            ErrorMsgToLog("ProcessWordFile(): FAIL in WordApp.AddIns.Unload() call. Exception message: '" & ex.Message & "'.")
        End Try

        ' True makes the first open try OpenNoRepairDialog.
        Dim bOpenNoRepairDlgFlag As Boolean = True

        If (OpenWordFile(WordApp, sProcessableDocument, m_sPassword, WordDoc, bOpenNoRepairDlgFlag) = False) Then
            ReleaseCOMServerObject()
            RemoveFile(sProcessableDocument)
            Return False
        End If

        Try
            If (bOpenNoRepairDlgFlag = True) Then

                ' Runs only when OpenNoRepairDialog succeeded: the document is saved under a
                ' unique backup name, the processable file is deleted, the backup is reopened and
                ' saved back under the processable name, the backup is deleted, and the result is
                ' opened again. Any failure throws to the outer Catch, which leaves retBoolVal
                ' False.
                Dim sBackupFile As String = CreateUnicueFileName(sProcessableDocument)

                'Создание резервной копии файла.
                WordDoc.SaveAs(sBackupFile)
                WordDoc.Close(wdDoNotSaveChanges)
                FinalReleaseComObject(WordDoc)
                WordDoc = Nothing

                'удаление обрабатываемого файла.
                If (RemoveFile(sProcessableDocument) = False) Then
                    ' Without this removal the following SaveAs could not write back to the same
                    ' path.
                    Throw New System.Exception("Unable to remove file '" & sProcessableDocument & "'")
                End If

                'Быстрая форматирующая конвертация резервной копии в обрабатываемый формат.
                If (OpenWordFile(WordApp, sBackupFile, m_sPassword, WordDoc, bOpenNoRepairDlgFlag) = False) Then
                    Throw New System.Exception("Unable to open file '" & sBackupFile & "'")
                End If
                WordDoc.SaveAs(sProcessableDocument)
                WordDoc.Close(wdDoNotSaveChanges)
                FinalReleaseComObject(WordDoc)
                WordDoc = Nothing

                'удаление резервной копии.
                RemoveFile(sBackupFile)

                ' The parenthesised expression passes a copy, so the flag keeps its value. If the
                ' reopen of the backup used OpenNoRepairDialog (flag True), this call gets False
                ' and goes straight to Open; if it fails, the next call passes True and tries
                ' OpenNoRepairDialog first.
                If (OpenWordFile(WordApp, sProcessableDocument, m_sPassword, WordDoc, (bOpenNoRepairDlgFlag = False)) = False) Then
                    If (OpenWordFile(WordApp, sProcessableDocument, m_sPassword, WordDoc, (bOpenNoRepairDlgFlag)) = False) Then
                        Throw New System.Exception("Unable to open file '" & sBackupFile & "'")
                    End If
                End If
            End If


            ' An action that is neither print nor convert leaves retBoolVal False, but the
            ' document is still closed below.
            If (m_sHelperAction = m_sPRINT) Then

                retBoolVal = PrintWordFile(WordDoc)

            ElseIf (m_sHelperAction = m_sCONVERT) Then

                retBoolVal = ConvertWordFile(WordDoc)

            Else
                ErrorMsgToLog("ProcessWordFile() error: Invalid action name: '" & m_sHelperAction & "'!")
            End If

            'Проверка возможности завершения работы
            Try
                ' A close failure is only logged and does not change the result already obtained.
                SpannedMsgToLog("ProcessWordFile(): try close Word document.")
                WordDoc.Saved = True
                WordDoc.Close(wdDoNotSaveChanges)
                FinalReleaseComObject(WordDoc)
                WordDoc = Nothing
            Catch ex As Exception
                ErrorMsgToLog("ProcessWordFile(): Word document closing failed! Exception message: '" & ex.Message & "'.")
            End Try
        Catch ex2 As Exception
            ErrorMsgToLog("ProcessWordFile(): failed attempt in accessing to Word document! Exception message: '" & ex2.Message & "'.")
        End Try

        ' Reached on success and after any exception in the block above, so the COM server is
        ' released and the processable file removed in both cases.
        ReleaseCOMServerObject()
        RemoveFile(sProcessableDocument)

        Return retBoolVal
    End Function

    ''' <summary>
    ''' Needs m_nCopiesToPrint of at least 1, a printer Word accepts as ActivePrinter and a paper
    ''' size CPrinterInfo can report; each of these failing returns False before anything is
    ''' printed.
    ''' </summary>
    Private Function PrintWordFile(ByRef WordDoc As Object) As Boolean

        Dim retBoolVal As Boolean = False

        If (m_nCopiesToPrint < 1) Then
            SpannedMsgToLog(" ErrorMsgToLog() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Return False
        End If

        Dim twipsPaperWidth As Int32 = 0
        Dim twipsPaperHeight As Int32 = 0

        Try
            WordDoc.Application.ActivePrinter = m_sPrinterName
            SpannedMsgToLog(" PrintWordFile(): New ActivePrinter value is: '" + WordDoc.Application.ActivePrinter + "'.")
        Catch pEx1 As Exception
            ErrorMsgToLog(" PrintWordFile(): ActivePrinter value changing failed! Exception message = '" & pEx1.Message & "'.")
            Return False
        End Try

        Try
            Dim printInfo As New CPrinterInfo
            ' The selected paper width and height of the named printer are turned into twips for
            ' PrintOut's zoom paper size.
            twipsPaperWidth = printInfo.InchesToTwips(printInfo.GetSelectedPaperWidth(m_sPrinterName))
            twipsPaperHeight = printInfo.InchesToTwips(printInfo.GetSelectedPaperHeight(m_sPrinterName))

            SpannedMsgToLog(" PrintWordFile(): twipsPaperWidth = " & twipsPaperWidth & ", twipsPaperHeight = " & twipsPaperHeight)

        Catch pEx2 As Exception
            ErrorMsgToLog(" PrintWordFile(): Twips page size request failed! Exception message = '" & pEx2.Message & "'.")
            Return False
        End Try

        Try
            Dim ItemsQuantity As Integer
            Dim sPages As String = ""

            ' With no ranges nothing is printed and the result stays False.
            ItemsQuantity = m_PagesRange.GetItemsQuantity
            If (ItemsQuantity > 0) Then
                ' Stays at range-of-pages unless some item spans 0 to the open end; once switched
                ' it does not switch back.
                Dim nWDPrint As Int32 = wdPrintRangeOfPages
                Dim i As Integer
                Dim sPrintstart As String
                Dim sPrintEnd As String
                For i = 0 To ItemsQuantity - 1
                    sPrintstart = m_PagesRange.GeItem(i).sFirst
                    sPrintEnd = m_PagesRange.GeItem(i).sLast
                    ' Example: items (1,1) and (3,-1) give sPages "1,3-9999999"; an item (0,-1)
                    ' gives "0-9999999" and selects whole-document printing.
                    If ("-1" = sPrintEnd) Then
                        sPrintEnd = m_nMaxDOCPages.ToString
                    End If

                    If (sPages.Length <> 0) Then
                        sPages &= ","
                    End If
                    If (sPrintstart = sPrintEnd) Then
                        sPages &= sPrintstart
                    Else
                        sPages &= (sPrintstart & "-" & sPrintEnd)
                    End If

                    ' Both values are compared as strings, so a first page written as "00" would
                    ' not match.
                    If (("0" = sPrintstart) And (m_nMaxDOCPages.ToString = sPrintEnd)) Then
                        nWDPrint = wdPrintAllDocument
                    End If

                    Dim nTotalPagesNum As Int32
                    Try
                        ' Page statistics are recomputed for each item; if this or the number
                        ' conversions throw, only that item's count is skipped and printing still
                        ' goes ahead.
                        nTotalPagesNum = CInt(WordDoc.ComputeStatistics(wdStatisticPages))
                        ' Pages handled times copies. For example, range 3 to 9999999 on a 10-page
                        ' document with 2 copies adds min(min(9999999, 10) - 3 + 1, 10) * 2 = 16. Page 0
                        ' counts from page 1, and a range past the last page adds nothing.
                        m_ProcessedPagesCounter += Maximum(0, Minimum((Minimum(Convert.ToInt32(sPrintEnd), nTotalPagesNum) - Maximum(1, Convert.ToInt32(sPrintstart)) + 1), nTotalPagesNum)) * m_nCopiesToPrint

                    Catch pEx1 As Exception
                        ErrorMsgToLog(" PrintWordFile(): Unable to calculate processed pages quantity! Exception message = '" & pEx1.Message & "'.")
                    End Try

                Next i


                SpannedMsgToLog(" PrintWordFile(): try call PrintOut( False, , " & nWDPrint & ", , , , , " & m_nCopiesToPrint & ", '" & sPages & "', , , " & m_bCollatePrintedCopies & ", , , , 1, 1, " & twipsPaperWidth & ", " & twipsPaperHeight & " )")

                ' Positional PrintOut arguments: Background False, Range nWDPrint, Copies, Pages
                ' sPages, Collate, zoom 1 by 1 and the paper size in twips. The page counter has
                ' already been increased before this call.
                WordDoc.PrintOut(False, , nWDPrint, , , , , m_nCopiesToPrint, sPages, , , m_bCollatePrintedCopies, , , , 1, 1, twipsPaperWidth, twipsPaperHeight)
                retBoolVal = True
                SpannedMsgToLog(" PrintWordFile(): PrintOut succeed")
            Else
                ErrorMsgToLog(" PrintWordFile(): Document printing failed! No page ranges to print!")
            End If

        Catch ex As Exception
            retBoolVal = False
            ErrorMsgToLog(" PrintWordFile(): Document printing failed! Exception message = '" & ex.Message & "'.")
            Return retBoolVal
        End Try

        Return retBoolVal
    End Function

    ''' <summary>
    ''' Each range is exported separately to the same m_sOutputFilePath, so with several ranges the
    ''' file left there is the one from the last successful export. The result is True if any range
    ''' exported, unless an exception ends the loop, which returns False.
    ''' </summary>
    Private Function ConvertWordFile(ByRef WordDoc As Object) As Boolean
        Dim retBoolVal As Boolean = False

        Try
            Dim nItemsQuantity As Integer
            Dim sPrintStart As String
            Dim sPrintEnd As String
            nItemsQuantity = m_PagesRange.GetItemsQuantity
            If (nItemsQuantity > 0) Then
                Dim i As Integer
                For i = 0 To nItemsQuantity - 1

                    sPrintStart = m_PagesRange.GeItem(i).sFirst
                    sPrintEnd = m_PagesRange.GeItem(i).sLast

                    SpannedMsgToLog(" ConvertWordFile(): try call ExportWordFile()")
                    ' CLng throws on a non-numeric bound; the Catch below then returns False even
                    ' if earlier ranges were exported.
                    If (Me.ExportWordFile(WordDoc, CLng(sPrintStart), CLng(sPrintEnd)) = True) Then
                        retBoolVal = True

                        ' Pages are counted only for ranges whose export succeeded.
                        Dim nTotalPagesNum As Object = WordDoc.ComputeStatistics(wdStatisticPages)
                        If (("-1" = sPrintEnd) Or (Convert.ToInt32(sPrintEnd) > nTotalPagesNum)) Then
                            sPrintEnd = CStr(nTotalPagesNum)
                        End If
                        ' For example, with a 10-page document, range 3 to -1 makes sPrintEnd 10
                        ' and adds min(10, 8) = 8. Start 0 counts from page 1, as the export does.
                        m_ProcessedPagesCounter += CMath.Minimum(CInt(nTotalPagesNum), (Convert.ToInt32(sPrintEnd) - Maximum(1, Convert.ToInt32(sPrintStart))) + 1)

                        SpannedMsgToLog(" ConvertWordFile(): ExportWordFile() succeed")
                    Else
                        ErrorMsgToLog(" ConvertWordFile(): ExportWordFile() failed!")
                    End If
                Next i
            Else
                ErrorMsgToLog(" ConvertWordFile(): Document converting failed! No page ranges to convert!")
            End If

        Catch ex As Exception
            retBoolVal = False
            ErrorMsgToLog(" ConvertWordFile(): Document converting failed! Exception message = '" & ex.Message & "'.")
            Return retBoolVal
        End Try

        Return retBoolVal
    End Function

    ''' <summary>
    ''' Exports the requested pages to a temporary file next to the output path and moves it onto
    ''' m_sOutputFilePath, returning the move result; an export exception returns False and nothing
    ''' is moved.
    ''' </summary>
    Private Function ExportWordFile(ByRef WordDoc As Object, ByVal nStart As Long, ByVal nEnd As Long) As Boolean
        Dim retBoolVal As Boolean = False
        Dim exportFormat As Integer
        Dim bPDFa As Boolean = False
        Dim permanentFilePath As String

        permanentFilePath = m_sOutputFilePath
        ' "pdf" and "pdf/a" both select the PDF format; only "pdf/a" sets bPDFa.
        If ("pdf" = m_sOutputFMT) Then
            exportFormat = wdExportFormatPDF
        ElseIf ("pdf/a" = m_sOutputFMT) Then
            exportFormat = wdExportFormatPDF
            bPDFa = True
        ElseIf ("xps" = m_sOutputFMT) Then
            exportFormat = wdExportFormatXPS
        End If
        ' Any existing output is removed before exporting, so a failed export leaves no old file
        ' at the output path.
        RemoveFile(permanentFilePath)
        Dim tempFilePath As String = CreateUnicueFileName(permanentFilePath)

        Try
            ' Only the pair 0 and -1 exports the whole document. Example: (0,5) goes to the
            ' From/To branch as pages 1 to 5, and (3,-1) as 3 to 9999999.
            If ((wdExportAllDocument = nStart) And (-1 = nEnd)) Then

                SpannedMsgToLog(" ExportWordFile(): try call ExportAsFixedFormat('" & tempFilePath & "', " & exportFormat & ", False ," & wdExportOptimizeForPrint & ", " & wdExportAllDocument & ", , , " & wdExportDocumentWithMarkup & ", True, True, " & wdExportCreateWordBookmarks & ", True, True, " & bPDFa & ")") '- работает
                ' The last ExportAsFixedFormat argument is UseISO19005_1, so bPDFa
                ' True asks Word for PDF/A output. The fourth argument is OptimizeFor, where 0
                ' means optimize for print.
                WordDoc.ExportAsFixedFormat(tempFilePath, exportFormat, False, wdExportOptimizeForPrint, wdExportAllDocument, , , wdExportDocumentContent, True, True, wdExportCreateWordBookmarks, True, True, bPDFa)
            Else
                ' Example: nStart 0 becomes 1, while 4 stays 4.
                nStart = CLng(Maximum(1, CInt(nStart)))   'Попытка части стандартных ворд - инструментев работать с индексацией с 0, так что всё, с чем не может справиться ворд (ошибки ворда или глюки ворда (разбираться самим лень)), мы переводим впотоке в виду (поэтому будьте внимательны и не смешивайте тип экспортуемого документа).
                If (-1 = nEnd) Then
                    nEnd = m_nMaxDOCPages
                End If

                SpannedMsgToLog(" ExportWordFile(): try call ExportAsFixedFormat('" & tempFilePath & "', " & exportFormat & ", False ," & wdExportOptimizeForPrint & ", " & wdExportFromTo & ", " & nStart & ", " & nEnd & ", " & wdExportDocumentWithMarkup & ", True, True, " & wdExportCreateWordBookmarks & ", True, True, " & bPDFa & ")") '- работает
                ' Same arguments as the whole-document call, but with wdExportFromTo and the
                ' adjusted nStart and nEnd as the From and To pages.
                WordDoc.ExportAsFixedFormat(tempFilePath, exportFormat, False, wdExportOptimizeForPrint, wdExportFromTo, nStart, nEnd, wdExportDocumentContent, True, True, wdExportCreateWordBookmarks, True, True, bPDFa)
            End If

            retBoolVal = True

        Catch ex As Exception
            ErrorMsgToLog("  ExportWordFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")
            Return False
        End Try

        If (retBoolVal = True) Then
            SpannedMsgToLog("  ExportWordFile(): Document is exported to '" & tempFilePath & "'.")

            ' The temporary file reaches the permanent path only after ExportAsFixedFormat
            ' returned without throwing.
            retBoolVal = MoveFile(tempFilePath, permanentFilePath)

        Else
            ErrorMsgToLog("  ExportWordFile(): Document export attempt failed!'")
        End If

        Return retBoolVal
    End Function
End Class
