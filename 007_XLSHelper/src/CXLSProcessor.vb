Partial Class CXLSProcessor
    Inherits CCommon
    Private Const m_sHelperID As String = "XLSHelper"

    Private Const xlSheetVisible As Integer = -1
    Private Const xlQualityStandard As Integer = 0

    Private Const xlLandscape As Integer = 2
    Private Const xlPortrait As Integer = 1

    Public m_sPrinterName As String '@ name of printer in which XLS file is to be printed
    Public m_nCopiesToPrint As Integer = 0 '@ number of copies to print
    Public m_bCollatePrintedCopies As Boolean '@ true if printed copies are to be collated
    Public m_bPrintDefaultWSOnly As Boolean = False '@ if true, print only default worksheet
    Public m_WSheetsRangeToPrint As New CRangesCollection '@ worksheet indexes to be printed.
    '@ integer value of fitting:
    '@ if >=0 specific zoom value ia applied
    '@ -1 - EFit.fitWidth
    '@ -2 - EFit.fitHeight
    '@ -3 - EFit.fitToPage
    Public m_nWSZoom As Integer
    ''' <summary>
    ''' The fit modes are negative so they never clash with zoom percentages, which are 0 or
    ''' more, in m_nWSZoom.
    ''' </summary>
    Public Enum EFit
        fitWidth = -1
        fitHeight = -2
        fitToPage = -3
    End Enum
    Public m_OutputFMT As ExcelFileFormat '@ file format of exported file
    Public m_sOutputFilePath As String '@ path of exported file 
    Public m_bOwervriteExistingFile As Boolean = True '@ if True - owervrite existing file
    Public m_sSRCFile As String '@ source Excel file path
    Public m_PagesRange As New CRangesCollection '@ page rnages to be exported/converted
    Public m_nPageOrientation As EPageOrientation = EPageOrientation.PrinterDefault '@ value of page orientation
#Region " ShowWindow() declaration "
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowWindow", SetLastError:=True)> _
    Public Shared Function ShowWindow(ByVal handle As System.IntPtr, ByVal nCmdShow As Integer) As Integer
    End Function
#End Region

    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    ''' <summary>
    ''' load command line - related variables from the command line
    ''' </summary>
    Public Function XLSHelperLoadCMD() As Boolean
        XLSHelperLoadCMD = False
        Dim parser As New CCmdLineParser(Environment.GetCommandLineArgs)
        ' Set first so every later message goes to the chosen log.
        SetLogFilePath(parser.GetFeatureValue("-log", "no"))
        SpannedMsgToLog("XLSHelperLoadCMD() begins")
        SpannedMsgToLog("XLSHelperLoadCMD() command line: " + parser.GetCommandLine)
        SpannedMsgToLog("XLSHelperLoadCMD() parsed features list: " + parser.GetFeaturesList)

        m_sHelperAction = parser.GetFeatureValue("-verb", "")
        '============================================================
        '@ Type of feature: universal feature
        '@ "-src" : path to Excel file to be printes/converted
        '============================================================
        m_sSRCFile = parser.GetFeatureValue("-src", "")

        '============================================================
        '@ Type of feature: printing feature
        '@ "-prn" : printer name - name of printer in which Excel document will be printed
        '============================================================
        m_sPrinterName = parser.GetFeatureValue("-prn", "")
        '============================================================
        '@ Type of feature: printing feature
        '@ "-copies": integer - number of copies to print
        '@ "-collate": boolean - 1/0 - if ste to 1 or omited - collate  printed copies. 
        '============================================================
        m_nCopiesToPrint = parser.GetIntegerFeatureValue("-copies", 1)
        m_bCollatePrintedCopies = parser.GetBooleanFeatureValue("-collate", True)

        '============================================================
        '@ Type of feature: printing feature
        '@ "-srange": range of document work sheets to be printed:
        '@ valid values are:
        '@ "all": to print all worksheets
        '@ "default": (to print default worksheet - activated worksheet of the document)
        '@ "a-b" (to select WSs form A to B like: 2-8;
        '@ "a" to select only one WS with index "A"
        '@ "a-" to select all from A to last WS
        '@ "-b" - all WS from 1 to "B"
        '@ if omitted default value is "default" (only active worksheet to be  printed) 
        '============================================================
        Dim sWSRangeToPrint As String = parser.GetFeatureValue("-srange", "default").ToLower
        ' Anything other than "default" goes to the range collection as is, including "all".
        If sWSRangeToPrint = "default" Then
            m_bPrintDefaultWSOnly = True
        Else
            m_bPrintDefaultWSOnly = False
            m_WSheetsRangeToPrint.Add(sWSRangeToPrint)
        End If

        '============================================================
        '@ Type of feature: converting feature
        '@ "-prange": range of document work sheets to be converted to PDF or XPS :
        '@ valid values are:
        '@ "all": to convert all worksheets to a single PDF file
        '@ "a-b" to select pages form A to B like: 2-8;
        '@ "a" to select only one page with number "A"
        '@ "a-" to select all from A to last page
        '@ "-b" - all pages from 1 to "B"
        '@ if omitted default value is  "all" (all pages to be converted) 
        '============================================================
        m_PagesRange.Add(parser.GetFeatureValue("-prange", "all"))

        '============================================================
        '@ Type of "print only" action scenarios: universal feature.
        '@ Feature "-zoom": size scaling factor by the value on "default" (if key omitted or value = "default")  reads worksheet zoom setting and uses this zoom value;
        '@ if value is "fit-width" to fit worksheet print range on paper width;
        '@ if value is "fit-height" to fit worksheet to paper height;
        '@ if value is "fit-to-page" to fit worksheet to paper;
        '============================================================
        Dim sWsZooom As String = (parser.GetFeatureValue("-zoom", "default")).ToLower

        If sWsZooom = "fit-width" Then
            ' fit worksheet width:
            m_nWSZoom = EFit.fitWidth
        ElseIf sWsZooom = "fit-height" Then
            ' fit worksheet height:
            m_nWSZoom = EFit.fitHeight
        ElseIf sWsZooom = "fit-to-page" Then
            ' fit worksheet to page:
            m_nWSZoom = EFit.fitToPage
        Else
            Try
                ' "default" and any other non-numeric text fail here and end as 100. Numeric
                ' -1, -2 or -3 parse straight through and act as the EFit modes.
                m_nWSZoom = Convert.ToInt32(sWsZooom)
            Catch ex As Exception
                m_nWSZoom = 100
            End Try
        End If

        '============================================================
        '@ Type of feature: converting feature (for action "convert")
        '@ "-outfmt": type of output file format;
        '@ possible values are: "pdf" - portable document format (default value),  or "xps" - Microsoft XML Paper Specification document 
        '============================================================
        Dim outfmt As String = parser.GetFeatureValue("-outfmt", "pdf").ToLower
        If outfmt = "xps" Then
            m_OutputFMT = ExcelFileFormat.XPS
        ElseIf outfmt = "xls" Then
            m_OutputFMT = ExcelFileFormat.XLS
        ElseIf outfmt = "xlsx" Then
            m_OutputFMT = ExcelFileFormat.XLSX
        Else
            m_OutputFMT = ExcelFileFormat.Pdf
        End If
        '============================================================
        '@ Type of feature: converting feature
        '@ "-outfile": path of converted PDF or XPS file; if omitted, the path to source file is used as path to converted file;
        '@ if last simvol of file path is "*" - file name will be equal to source file name onle with another extension 
        '============================================================
        m_sOutputFilePath = parser.GetFeatureValue("-outfile", CombinePath(GetFileDirectory(m_sSRCFile), "*"))
        '============================================================
        '@ Type of feature: converting feature
        '@ "-overwrite": 0 or 1 - is 1 - then owerwrite existing file 
        '============================================================
        m_bOwervriteExistingFile = parser.GetBooleanFeatureValue("-overwrite", False)

        '  Additional logic to ignore zoom setting at Print action on
        '  universal document converter printers
        Try
            Dim prnInfo As New CPrinterInfo
            Dim sDriverName As String = prnInfo.GetPrinterDriverName(m_sPrinterName)
            ' This runs after the zoom parsing above so that it overrides any zoom or fit
            ' mode. For printers whose driver name contains this text, zoom is forced back to
            ' 100.
            If sDriverName.ToLower.Contains("universal document converter") _
                And m_nWSZoom <> 100 Then m_nWSZoom = 100
        Catch ex As Exception
            SpannedMsgToLog("XLSHelperLoadCMD() fail in printer driver name detection. Exception message: " + ex.ToString)
        End Try

        '============================================================
        '@ Type of feature: universal feature.
        '@ Feature "-pageorient": page orientation. Valid values are:
        '@ -1 -  default printer setting will be used 
        '@ 1 - portrait orientation
        '@ 2 - landscape orientation
        '============================================================
        m_nPageOrientation = parser.GetIntegerFeatureValue("-pageorient", CInt(m_nPageOrientation))

        ' Only these three verbs succeed. Settings above are loaded whatever the verb.
        Select Case m_sHelperAction
            Case m_sPRINT, m_sGETINFO, m_sCONVERT
                XLSHelperLoadCMD = True
        End Select

        If XLSHelperLoadCMD Then SpannedMsgToLog("XLSHelperLoadCMD() succeed.") Else ErrorMsgToLog("XLSHelperLoadCMD() failed.")
    End Function

    ''' <summary>
    ''' Callback handed to GetCOMServerObject. Its late-bound argument must expose Quit, and the
    ''' function always reports True.
    ''' </summary>
    Public Function ExcelQuit(ByVal x As Object) As Boolean
        x.Quit()
        SpannedMsgToLog("ExcelQuit() function succeed.")
        Return True
    End Function

    Public Function GetExcelVersion(ByVal ExcelApp As Object) As Integer
        ' The major version is the text before the first comma or dot. "16.0" gives index 2,
        ' Substring "16", and so 2016.
        Dim nIndx As Object = ExcelApp.Version.IndexOfAny(New Char() {","c, "."c})
        Dim nVersion As Integer = Convert.ToInt32(ExcelApp.Version.Substring(0, nIndx))
        Select Case nVersion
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
            ' An unknown major version, including anything above 16, returns -1. The >= 2010
            ' check then fails, so those versions skip the macro and file-validation settings.
            Case Else
                Return -1
        End Select
    End Function

    Public Sub HideMainWindow(ByVal ExcelApp As Object)
        Try
            ' 6 minimizes the window before Visible is set, so the window only becomes visible
            ' in its minimized state. Errors are ignored because hiding is cosmetic.
            ShowWindow(New IntPtr(CInt(ExcelApp.Hwnd)), 6) ' SW_MINIMIZE - minimize window
            ExcelApp.Visible = True
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' process the Excel file according to the action that is command to do - print or convert
    ''' </summary>
    Public Function ProcessExcelFile() As Boolean
        Dim ExcelApp As Object = Nothing
        Dim itfxlWbooks As Object = Nothing
        Dim itfxlWBook As Object = Nothing

        Dim bSuccess As Boolean = False

        SpannedMsgToLog("ProcessExcelFile(): Attempt to process document file '" & m_sSRCFile & "'.")

        Dim sDocFile As String = GetProcessableDocumentFile(m_sSRCFile)
        ' The extension comes from m_sSRCFile, not sDocFile, so CSV handling follows the name
        ' given on the command line.
        Dim slcDocExt As String = GetFileExt(m_sSRCFile).ToLower

        Dim culture As Globalization.CultureInfo
        Dim prnInfo As CPrinterInfo

        Try
            SpannedMsgToLog(" ProcessExcelFile(): attempt to load list of available printers")
            prnInfo = New CPrinterInfo
            Dim prnList As Specialized.StringCollection = prnInfo.GetInstalledPrinters
            SpannedMsgToLog(" ProcessExcelFile(): List of available printers is loaded")

            Dim sDefPrnName As String = prnInfo.GetDefaultPrinterName()
            SpannedMsgToLog("Default printer name is: '" + sDefPrnName + "'")
            ' The system default printer is changed only when none is reported and at least
            ' one is installed. Failures here are logged and processing continues.
            If prnList.Count > 0 And IsNothing(sDefPrnName) Then
                SpannedMsgToLog("Try set as default printer: '" + prnList(0) + "'")
                prnInfo.SetDefaultPrinter(prnList(0))
                SpannedMsgToLog("Default printer name NOW is: '" + prnInfo.GetDefaultPrinterName + "'")
            End If

        Catch ex As Exception
            SpannedMsgToLog("  ProcessExcelFile(): Printer info collection failed!' Exception message = '" + ex.Message + "'.")
        End Try

        Try
            ' create Excel.Application Interface:
            ExcelApp = GetCOMServerObject("Excel.Application", AddressOf ExcelQuit)
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): 'Excel.Application' instance creation failed! Exception message: '" + ex.Message + "'.")
            Return False
        End Try

        culture = System.Threading.Thread.CurrentThread.CurrentCulture
        ' Switch the thread to en-US for all the automation calls below, because late-bound
        ' calls can depend on the thread culture. Every exit after this line must restore the
        ' saved culture (see the open failure and the end of the method). The early return
        ' when the server cannot be created comes before the switch, so it has nothing to restore.
        System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        '============================================================================================
        '@ Hide Main window
        '============================================================================================
        Try
            ' Only called when the creation status is nCreateObject, so an instance in any
            ' other state keeps its window as is.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then HideMainWindow(ExcelApp)
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): fail in changing application visibility. Exception message: '" + ex.Message + "'.")
        End Try

        '============================================================================================
        '@ Suppress displey of alert window
        '============================================================================================
        Try
            ' All assignments share one Try, so a failure stops every assignment after it.
            ' Keep the order in mind when adding settings.
            ExcelApp.UserControl = True
            ExcelApp.Interactive = False
            ExcelApp.AskToUpdateLinks = False
            ExcelApp.DisplayAlerts = False
            ExcelApp.EnableLargeOperationAlert = False
            ExcelApp.AlertBeforeOverwriting = False
            ExcelApp.FeatureInstall = 0
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): fail in changing Excel application visibility. Exception message: '" + ex.Message + "'.")
        End Try


        '============================================================================================
        '@ Prevent displaying MSO UI "Macros Must Be Enabled":
        '@ get Excel version: if >= 2010 - suppress displaying "Macros Must Be Enabled"
        '============================================================================================
        If GetExcelVersion(ExcelApp) >= 2010 Then
            ExcelApp.AutomationSecurity = 3 ' - msoAutomationSecurityForceDisable
            ExcelApp.FileValidation = 1 ' - msoFileValidationDefault 
        End If

        Try
            SpannedMsgToLog(" ProcessExcelFile(): attempt to read ActivePrinter value")
            ' Logged only; a failure to read the active printer does not stop processing.
            SpannedMsgToLog(" ProcessExcelFile(): ExcelApp.ActivePrinter = " + ExcelApp.ActivePrinter)
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): fail in reading ActivePrinter value. Exception message: '" + ex.Message + "'.")
        End Try

        Try
            SpannedMsgToLog("ProcessExcelFile(): Attempt to open file '" & sDocFile & "'.")
            itfxlWbooks = ExcelApp.Workbooks
            If slcDocExt = ".csv" Then
                ' OpenText returns no workbook, so the opened one is taken as item 1. If the
                ' collection is empty, itfxlWBook stays Nothing and the IsComObject check
                ' below skips all processing, so the result is False.
                itfxlWbooks.OpenText(sDocFile, , , , , , , , , , , , , , , , , True)
                If (ExcelApp.Workbooks.Count > 0) Then
                    itfxlWBook = itfxlWbooks.Item(1)
                End If
            Else
                ' Opened read-only (third argument) with IgnoreReadOnlyRecommended (seventh)
                ' set. The last argument keeps the file off the recent-files list. The source
                ' file is never written; output goes to new paths.
                itfxlWBook = itfxlWbooks.Open(sDocFile, , True, , , , True, , , , , , False)
            End If

        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): '" + sDocFile + "' file loading failed! Exception message: '" + ex.Message + "'.")
            ' On open failure, restore the culture and release the server before returning
            ' False.
            System.Threading.Thread.CurrentThread.CurrentCulture = culture
            ReleaseCOMServerObject()
            Return False
        End Try

        Try
            If IsComObject(itfxlWBook) Then
                SpannedMsgToLog("ProcessExcelFile(): Document is loaded: '" + sDocFile + "'.")
                Select Case m_sHelperAction
                    Case m_sPRINT
                        bSuccess = PrintExcelFile(itfxlWBook)
                    Case m_sCONVERT
                        bSuccess = ConvertExcelFile(itfxlWBook)
                    Case Else
                        For Each objXLSWS As Object In itfxlWBook.Worksheets
                            ' Counts pages of every worksheet, hidden ones included, unlike
                            ' printing. Sheets with 3 and 2 pages give 5. Any action other
                            ' than print or convert ends here.
                            m_ProcessedPagesCounter += objXLSWS.PageSetup.Pages.Count()
                        Next
                        bSuccess = m_ProcessedPagesCounter > 0
                End Select

                ' Marked saved and closed without saving so no prompt can block.
                ' Workbooks.Close then closes whatever else is open in the instance. The COM
                ' references are fully released and GC runs so the Excel process is not held
                ' alive by stale wrappers.
                itfxlWBook.Saved = True
                itfxlWBook.Close(False)
                FinalReleaseComObject(itfxlWBook)
                itfxlWbooks.Close()
                FinalReleaseComObject(itfxlWbooks)
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        Catch ex As Exception
            SpannedMsgToLog("ProcessExcelFile(): failed attempt in accessing to Excel document! Exception message: '" + ex.Message + "'.")
        End Try
        ' Reached on success and on failure inside the Try above, so culture and the server
        ' are always released here.
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
        ReleaseCOMServerObject()
        Return bSuccess
    End Function

    ''' <summary>
    ''' print the requested worksheet of the Excel document -
    ''' set the needed printer, zoom settings, duplex and page orientation
    ''' excepting the zoom settings that is not accepted by the standard 
    ''' printer driver by PCL language, which is used in hp6500 driver for example
    ''' </summary>
    Private Function PrintExcelFile(ByRef itfXLBook As Object) As Boolean
        Dim nActiveWSIndx As Integer
        Dim nProcessedWSCounter As Integer

        ' Fails before touching any sheet when copies is 0 or negative.
        If m_nCopiesToPrint < 1 Then
            SpannedMsgToLog(" PrintExcelFile() failed: m_nCopiesToPrint = " + CStr(m_nCopiesToPrint))
            Return False
        End If

        '============================================================================================
        '@ Print Active WS only if "PrintDefaultWS" is True:
        '============================================================================================
        If m_bPrintDefaultWSOnly Then
            ' The default-sheet path ignores the visibility check and the worksheet range.
            Dim ActiveSheet As Object = itfXLBook.ActiveSheet
            Dim bSuccess As Boolean = PrintWorksheet(ActiveSheet)
            If bSuccess Then
                SpannedMsgToLog(" PrintExcelFile(): Active Worksheet - PrintWorksheet() succeed")
            Else
                SpannedMsgToLog(" PrintExcelFile(): Active Worksheet - PrintWorksheet() failed")
            End If
            Return bSuccess
        End If

        '============================================================================================
        '@ enum Worksheets:
        '============================================================================================
        nActiveWSIndx = 0
        nProcessedWSCounter = 0
        For Each objXLSWS As Object In itfXLBook.Worksheets
            ' The index counts every worksheet, hidden ones included, so range numbers are
            ' positions in the Worksheets collection, not among visible sheets. With sheets 1
            ' visible, 2 hidden and 3 visible, range "2-3" prints only sheet 3.
            nActiveWSIndx += 1
            ' Any value other than -1 is skipped, so every non-visible state is left out.
            If objXLSWS.Visible <> xlSheetVisible Then
                SpannedMsgToLog(" PrintExcelFile(): Worksheet #" + CStr(nActiveWSIndx) + " is skiped because it is hidden")
            Else
                If Not m_WSheetsRangeToPrint.IsItemInCollection(nActiveWSIndx) Then
                    SpannedMsgToLog(" PrintExcelFile(): Worksheet #" + CStr(nActiveWSIndx) + " is skiped because it is out of range")
                Else
                    If PrintWorksheet(objXLSWS) Then
                        nProcessedWSCounter += 1
                        SpannedMsgToLog(" PrintExcelFile(): Worksheet #" + CStr(nActiveWSIndx) + " - PrintWorksheet() succeed")
                    Else
                        SpannedMsgToLog(" PrintExcelFile(): Worksheet #" + CStr(nActiveWSIndx) + " - PrintWorksheet() failed")
                    End If
                End If
            End If
        Next

        ' One printed sheet is enough for success; failures of other sheets are only logged.
        Return nProcessedWSCounter > 0
    End Function

    Private Function ConvertExcelFile(ByRef itfXLBook As Object) As Boolean
        ConvertExcelFile = False
        Try
            Dim nStart As Integer
            Dim nEnd As Integer
            Dim nRanges As Integer = m_PagesRange.GetItemsQuantity()
            If nRanges > 0 Then
                Dim nMaxPageNumber As Integer = 32767
                For nRngCounter As Integer = 0 To nRanges - 1
                    ' The start is clamped to at least 1. A negative or too large end is taken
                    ' as 32767, so an open-ended range exports to the last page. Range 3 with
                    ' end -1 becomes 3-32767.
                    nStart = CInt(CMath.Maximum(1, m_PagesRange.GeItem(nRngCounter).m_nFirst))
                    nEnd = m_PagesRange.GeItem(nRngCounter).m_nLast
                    If nStart > nMaxPageNumber Then
                        SpannedMsgToLog(" ConvertExcelFile(): Pages range '" + CStr(nStart) + "-" + CStr(nEnd) + "' is out of the document!")
                        ' A start beyond 32767 stops the loop, so later ranges are not
                        ' exported.
                        Exit For
                    Else
                        If nEnd < 0 Or nEnd > nMaxPageNumber Then nEnd = nMaxPageNumber
                    End If
                    SpannedMsgToLog(" ConvertExcelFile(): try call ExportExcelFile()")
                    If ExportExcelFile(itfXLBook, nStart, nEnd) Then
                        ConvertExcelFile = True
                        ' Counts exported ranges, not pages. Every range writes to the same
                        ' output path.
                        m_ProcessedPagesCounter += 1
                        SpannedMsgToLog(" ConvertExcelFile(): ExportExcelFile() succeed")
                    Else
                        SpannedMsgToLog(" ConvertExcelFile(): ExportExcelFile() failed!")
                    End If
                Next
            Else
                SpannedMsgToLog(" ConvertExcelFile(): Document converting failed! No page ranges to convert!")
            End If
        Catch ex As Exception
            ConvertExcelFile = False
            SpannedMsgToLog(" ConvertExcelFile(): Document converting failed! Exception message = '" + ex.Message + "'.")
        End Try
    End Function

    ''' <summary>
    ''' Export the Excel document 
    ''' </summary>
    Private Function ExportExcelFile(ByRef itfXLBook As Object, ByVal nStart As Integer, ByVal nEnd As Integer) As Boolean
        Dim bSuccess As Boolean = False
        '================================================================
        '@ nExportFormat 
        '@ if = xlTypePDF or xlTypeXPS - export as PDF or XPS fixed format file type
        '@ if = xlTypeXLSX or xlTypeXLS - save as workbook file of that type
        '================================================================
        Dim nExportFormat As Integer
        Dim sConvertedFile As String = m_sOutputFilePath
        Dim slcConvExt As String = Nothing
        Select Case m_OutputFMT
            Case ExcelFileFormat.Pdf
                nExportFormat = XlFixedFormatType.xlTypePDF
                slcConvExt = "pdf"
            Case ExcelFileFormat.XPS
                nExportFormat = XlFixedFormatType.xlTypeXPS
                slcConvExt = "xps"
            Case ExcelFileFormat.XLS
                nExportFormat = XlFixedFormatType.xlTypeXLS
                slcConvExt = "xls"
            Case Else
                nExportFormat = XlFixedFormatType.xlTypeXLSX
                slcConvExt = "xlsx"
        End Select
        ' A trailing "*" means "this directory": the name is built from GetFileName of the
        ' source plus the new extension, e.g. "pdf".
        If sConvertedFile.Substring(sConvertedFile.Length - 1) = "*" Then
            sConvertedFile = CombinePath(sConvertedFile.Substring(0, sConvertedFile.Length - 1), GetFileName(m_sSRCFile) + "." + slcConvExt)
        End If
        If m_bOwervriteExistingFile Then
            RemoveFile(sConvertedFile)
        End If
        ' The export is written under a separate unique name. With overwrite on it is moved to the
        ' final path after the export call returns, and the result becomes the move's result;
        ' with overwrite off it stays under the unique name, so an existing file is kept.
        Dim sConvFileNewName As String = CreateUnicueFileName(sConvertedFile, True)
        Try
            SpannedMsgToLog(" ExportExcelFile(): attempt to read ActivePrinter value")
            SpannedMsgToLog(" ExportExcelFile(): itfXLBook.Application.ActivePrinter = " + itfXLBook.Application.ActivePrinter)
        Catch ex As Exception
            SpannedMsgToLog("  ExportExcelFile(): ActivePrinter request failed!' Exception message = '" + ex.Message + "'.")
        End Try


        Try
            Select Case nExportFormat
                Case XlFixedFormatType.xlTypePDF, XlFixedFormatType.xlTypeXPS
                    SpannedMsgToLog(" ExportExcelFile(): try call ExportAsFixedFormat('" + sConvFileNewName + "', " + CStr(nExportFormat) + ")")
                    ' Arguments are type, file, quality 0 (standard), include document
                    ' properties, keep print areas, pages nStart to nEnd, and don't open after
                    ' publishing.
                    itfXLBook.ExportAsFixedFormat(nExportFormat, sConvFileNewName, xlQualityStandard, True, False, nStart, nEnd, False)
                    bSuccess = True
                Case XlFixedFormatType.xlTypeXLSX, XlFixedFormatType.xlTypeXLS
                    SpannedMsgToLog(" ExportExcelFile(): try call SaveAs('" + sConvFileNewName + "', " + CStr(nExportFormat) + ")")
                    ' SaveAs ignores nStart and nEnd and always writes the whole workbook.
                    itfXLBook.SaveAs(sConvFileNewName, nExportFormat)
                    bSuccess = True
            End Select
        Catch ex As Exception
            SpannedMsgToLog("  ExportExcelFile(): Document export attempt failed!' Exception message = '" + ex.Message + "'.")
            Return False
        End Try

        If bSuccess Then
            SpannedMsgToLog("  ExportExcelFile(): Document is exported to '" + sConvFileNewName + "'.")
            If m_bOwervriteExistingFile Then bSuccess = MoveFile(sConvFileNewName, sConvertedFile)
        Else
            SpannedMsgToLog("  ExportExcelFile(): Document export attempt failed!'")
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' 0 and 1 are fixed-format types for ExportAsFixedFormat. 51 and 56 are SaveAs file-format
    ''' codes, used only in the SaveAs branch.
    ''' </summary>
    Public Enum XlFixedFormatType As Integer
        xlTypePDF = 0
        xlTypeXPS = 1
        xlTypeXLS = 56
        xlTypeXLSX = 51
    End Enum
End Class
