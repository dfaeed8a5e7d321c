Imports System
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices

''' <summary>
''' Runs one action per process: opens the document read-only in CorelDRAW through late-bound COM,
''' then prints or exports it and adds the processed pages to m_ProcessedPagesCounter.
''' </summary>
Class CCorelProcessor
    Inherits CCommon
    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    Private Const m_sHelperID As String = "CorelHelper"     'Helper ID name
    ''' <summary>
    ''' These are passed as plain integers to late-bound calls, so each must equal the CorelDRAW
    ''' enumeration value of the same name.
    ''' </summary>
    Private Const cdrStartupDoNothing As Integer = 6        ' constant for startup mode of Corel application.
    Private Const prnPlaceFitToPage As Integer = 1          ' constant for changing trigger of page resizing.
    Private Const prnPlaceAsInDocument As Integer = 0
    Private Const cdrTIFF As Integer = 772
    Private Const cdrJPEG As Integer = 774
    Private Const cdrAllPages As Integer = 0

    Public m_sPrinterName As String                         ' Printer name
    ''' <summary>
    ''' Zero by default, and PrintCorelFile rejects any value below 1.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0                  ' Number of copies.
    Public m_bCollatePrintedCopies As Boolean               ' Need collate printed pages?
    Public m_bBestFit As Boolean = True                     ' Need best fit print?
    Public m_sOutputFMT As String                           ' output file format name ("tiff", "pdf")
    Public m_sOutputFilePath As String                      ' output file path
    Public m_bOwervriteExistingFile As Boolean = False      ' need overwrite the existing file? (default: no)
    Public m_sDocFile As String                             ' Input file to processing


    ''' <summary>
    ''' Returns True only for the print or convert action with enough arguments. Flags go through
    ''' Convert.ToInt32 then ToBoolean, so any nonzero integer means True ("2" gives True). A
    ''' non-numeric value throws and is not caught here.
    ''' </summary>
    Public Function CorelHelperLoadCMD() As Boolean

        Dim bResult As Boolean = False
        Dim args As String() = System.Environment.GetCommandLineArgs
        Dim nArgsCount As Integer

        ' Check args count
        SetLogFilePath("no")                            ' No log-file
        ' args(0) is the executable path, so fewer than two entries means no action name.
        If (args.Length < 2) Then
            MsgToConsole("CorelHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        ' 1 arg (after link to a main exe file) must contain a name of helper action
        m_sHelperAction = args.GetValue(1).ToString.ToLower     ' ***** Internal Action name value assignment *****

        If m_sHelperAction = m_sPRINT Then
            ' args recorded for process
            '  args(2)           ' file path
            '  args(3)           ' printer name
            '  args(4)           ' num copies
            '  args(5)           ' need collate (1 or 0)
            '  args(6)           ' Need best-fit print (1 or 0)
            '  args(7)           ' log file path

            'Try parse and store parameter values
            nArgsCount = 8
            ' Eight entries: the executable path, the action and six parameters args(2) to
            ' args(7).
            If args.Length < nArgsCount Then
                MsgToConsole("CorelHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & args.Length & " of " & nArgsCount & ".")
                Return False
            End If

            m_sDocFile = args.GetValue(2)                                                       ' file path
            m_sPrinterName = args.GetValue(3)                                                   ' printer name
            m_nCopiesToPrint = Convert.ToInt32(args.GetValue(4))                                ' num copies
            m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(args.GetValue(5)))      ' need collate
            m_bBestFit = Convert.ToBoolean(Convert.ToInt32(args.GetValue(6)))                   ' Need best-fit print
            SetLogFilePath(args.GetValue(7).ToString.ToLower)                                   ' log file path

            ' If got no errors - set result value as true
            bResult = True
        ElseIf m_sHelperAction = m_sCONVERT Then
            ' args recorded for process
            '  args(2)           ' file path
            '  args(3)           ' output format name
            '  args(4)           ' output file path
            '  args(5)           ' needs file overwritting (1 or 0)
            '  args(6)           ' log file path

            'Try parse and store parameter values
            nArgsCount = 7
            If args.Length < nArgsCount Then
                MsgToConsole("CorelHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & args.Length & " of " & nArgsCount & ".")
                Return False
            End If

            m_sDocFile = args.GetValue(2)                                   ' file path
            ' Lowercased so that "PDF" or "Tiff" still matches the cases in ExportCorelFile.
            m_sOutputFMT = args.GetValue(3).ToLower             ' output format name
            m_sOutputFilePath = args.GetValue(4)                ' output file path
            m_bOwervriteExistingFile = Convert.ToBoolean(Convert.ToInt32(args.GetValue(5)))  ' needs file overwritting ?

            SetLogFilePath(args.GetValue(6).ToString.ToLower)                  ' log file path

            ' If got no errors - set result value as true
            bResult = True
        End If

        ' In case of fully succeed process put a message to log file
        SpannedMsgToLog("CorelHelperLoadCMD() succeed.")

        ' An unrecognised action matches neither branch and returns False.
        Return bResult

    End Function


    ''' <summary>
    ''' Given to GetCOMServerObject as its quit callback. It always returns True. An exception from
    ''' Quit propagates to the caller.
    ''' </summary>
    Public Function CorelQuit(ByVal x As Object) As Boolean ' COMServerQuit Delegate procedure

        ' for Corel
        x.Quit()

        SpannedMsgToLog("CorelQuit() function succeed.")
        Return True

    End Function

    ''' <summary>
    ''' Order: get the server, open the document, run the action, close the document, release the
    ''' server. Returns the action's result, or False when the server or the document cannot be
    ''' obtained.
    ''' </summary>
    Public Function ProcessCorelFile() As Boolean

        Dim bResult As Boolean = False
        SpannedMsgToLog("ProcessCorelFile(): Attempt to process document file '" & m_sDocFile & "'.")
        Dim cdrApp, cdrFile As Object
        Dim sOpenFileName As String = GetProcessableDocumentFile(m_sDocFile)

        'Create a Corel instance
        Try

            cdrApp = GetCOMServerObject("CorelDRAW.Application", AddressOf CorelQuit)

        Catch ex As Exception
            SpannedMsgToLog("ProcessCorelFile(): 'CorelDRAW.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        ' May change visibility status of Corel Application by code.
        Try
            ' Visibility and startup mode change only when the status is nCreateObject, so a
            ' server obtained another way keeps its state. A failure here is logged and processing
            ' goes on.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                cdrApp.Visible = False
                cdrApp.StartupMode = cdrStartupDoNothing
            End If
        Catch ex As Exception
            SpannedMsgToLog("ProcessCorelFile(): FAIL in changing application visibility. Exception message: '" & ex.Message & "'.")
        End Try

        Const nOpenMode As Integer = 1            ' Open document in read only mode
        ' Open file
        Try
            SpannedMsgToLog("ProcessCorelFile(): Attempt to open file '" & sOpenFileName & "'.")
            cdrFile = cdrApp.OpenDocument(sOpenFileName, nOpenMode)
        Catch ex As Exception
            SpannedMsgToLog("ProcessCorelFile(): '" & sOpenFileName & "' file loading failed! Exception message: '" & ex.Message & "'.")
            ' The server is released before returning, so a failed open does not leave the
            ' instance held.
            Me.ReleaseCOMServerObject()
            Return False
        End Try


        ' if file was opened succesfully trying to process it
        Try
            ' check is Object created successfully or not
            If IsComObject(cdrFile) Then
                ' The action runs only when OpenDocument returned a COM object. Otherwise bResult
                ' stays False.
                SpannedMsgToLog("ProcessCorelFile(): Document is loaded: '" & sOpenFileName & "'.")

                ' Select helper action
                Select Case m_sHelperAction
                    Case m_sPRINT
                        bResult = PrintCorelFile(cdrFile)
                    Case m_sCONVERT
                        bResult = ConvertCorelFile(cdrFile)
                    Case Else
                        SpannedMsgToLog("ProcessCorelFile() error: Invalid action name: '" & m_sHelperAction & "'!")
                End Select
            End If


        Catch ex As Exception
            ' Exceptions from the action end up here, and the document is still closed below.
            SpannedMsgToLog("ProcessCorelFile(): failed attempt in accessing to Word document! Exception message: '" & ex.Message & "'.")
        End Try

        ' Close Corel document instance
        Try
            SpannedMsgToLog("ProcessCorelFile(): try close Corel document.")
            ' Close runs whatever the action's outcome. FinalReleaseComObject drops every runtime
            ' reference to the document before the server is released.
            cdrFile.Close()
            FinalReleaseComObject(cdrFile)
        Catch ex As Exception
            SpannedMsgToLog("ProcessCorelFile(): Corel document closing failed! Exception message: '" & ex.Message & "'.")
        End Try

        ' Release Corel instance
        Me.ReleaseCOMServerObject()

        Return bResult

    End Function


    ''' <summary>
    ''' Needs at least one copy. Sets the printer, copies and collation, optionally switches to
    ''' fit-to-page, then prints. The counter grows by pages times copies: 3 pages and 2 copies add
    ''' 6.
    ''' </summary>
    Private Function PrintCorelFile(ByRef cdrFile As Object) As Boolean

        Dim objPage As Object
        PrintCorelFile = False

        ' Check is value of copies to print count within acceptable limits ?
        If m_nCopiesToPrint < 1 Then
            SpannedMsgToLog(" PrintCorelFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Return False
        End If

        ' Setup printer, copies and collation
        Try
            ' trying setup print settings
            cdrFile.PrintSettings.SelectPrinter(m_sPrinterName)
            ' Logs the printer name read back after SelectPrinter.
            SpannedMsgToLog(" PrintCorelFile(): New ActivePrinter value is: '" + cdrFile.PrintSettings.Printer.Name + "'.")
            cdrFile.PrintSettings.Copies = m_nCopiesToPrint
            cdrFile.PrintSettings.Collate = m_bCollatePrintedCopies
        Catch ex As Exception
            SpannedMsgToLog(" PrintCorelFile(): PrintSettings changing failed! Exception message = '" & ex.Message & "'.")
            Return False
        End Try

        ' Try correct Corel print layout
        Try
            If m_bBestFit = True Then
                SpannedMsgToLog(" PrintCorelFile(): Try correct document layout")
                ' Place pages as in document by default
                cdrFile.PrintSettings.Layout.Placement = prnPlaceAsInDocument
                ' Detect pages larger than the paper
                For Each objPage In cdrFile.Pages
                    ' Paper sizes are divided by 25.4, so they are treated as millimetres and page
                    ' sizes as inches. A4 paper 210 mm wide gives 8.27, so an 8.5-inch-wide page
                    ' triggers fit-to-page.
                    If (objPage.SizeHeight > (cdrFile.PrintSettings.PaperHeight / 25.4)) Or (objPage.SizeWidth > (cdrFile.PrintSettings.PaperWidth / 25.4)) Then
                        ' A single oversized page switches the whole job, so the search stops at
                        ' the first one.
                        cdrFile.PrintSettings.Layout.Placement = prnPlaceFitToPage ' Fit to page
                        Exit For
                    End If
                Next
            End If

            SpannedMsgToLog(" PrintCorelFile(): try call PrintOut()")

            cdrFile.PrintOut()
            ' count quantity of all printed output pages
            m_ProcessedPagesCounter = m_ProcessedPagesCounter + (cdrFile.Pages.Count * m_nCopiesToPrint)


            PrintCorelFile = True
            SpannedMsgToLog(" PrintCorelFile(): PrintOut succeed")

        Catch ex As Exception
            PrintCorelFile = False
            SpannedMsgToLog(" PrintCorelFile(): Document printing failed! Exception message = '" & ex.Message & "'.")
        End Try

    End Function


    ''' <summary>
    ''' Pages are counted only after ExportCorelFile reports success.
    ''' </summary>
    Private Function ConvertCorelFile(ByRef cdrFile As Object) As Boolean

        ConvertCorelFile = False

        Try
            If ExportCorelFile(cdrFile) Then
                ConvertCorelFile = True

                ' count quantity of all converted pages
                m_ProcessedPagesCounter = m_ProcessedPagesCounter + cdrFile.Pages.Count
                SpannedMsgToLog(" ConvertCorelFile(): ExportCorelFile() succeed")
            Else
                SpannedMsgToLog(" ConvertCorelFile(): ExportCorelFile() failed!")
            End If

        Catch ex As Exception
            ConvertCorelFile = False
            SpannedMsgToLog(" ConvertCorelFile(): Document converting failed! Exception message = '" & ex.Message & "'.")
        End Try

    End Function

    ''' <summary>
    ''' Without overwrite permission the output goes to the name from CreateUnicueFileName, and that
    ''' final path is the one logged. Only "pdf" and "tiff" are handled. Any other format is logged
    ''' and returns False.
    ''' </summary>
    Private Function ExportCorelFile(ByRef cdrFile As Object) As Boolean

        ExportCorelFile = False

        Dim sOutputFilePath As String = m_sOutputFilePath
        ' if overwritting of already existing file is not allowed - create unique file name
        If m_bOwervriteExistingFile = False Then
            sOutputFilePath = CreateUnicueFileName(sOutputFilePath, True)
        End If

        Select Case m_sOutputFMT
            Case "pdf"
                Try
                    SpannedMsgToLog(" ExportCorelFile(): try call PublishToPDF()")
                    cdrFile.PublishToPDF(sOutputFilePath)
                    ExportCorelFile = True
                Catch ex As Exception
                    SpannedMsgToLog("  ExportCorelFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")
                End Try
            Case "tiff"
                Dim exportFilter As Object
                Try
                    SpannedMsgToLog(" ExportCorelFile(): try export to TIFF")
                    exportFilter = cdrFile.Application.CreateStructExportOptions
                    exportFilter.ImageType = 4
                    ' cdrAllPages exports every page of the document into the one output file.
                    cdrFile.Export(sOutputFilePath, cdrTIFF, cdrAllPages, exportFilter, Nothing)
                    ExportCorelFile = True
                Catch ex As Exception
                    SpannedMsgToLog("  ExportCorelFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")
                End Try

            Case Else
                SpannedMsgToLog(" ExportCorelFile(): Wrong output file type = " & Me.m_sOutputFMT)
        End Select

        If ExportCorelFile = True Then
            SpannedMsgToLog("  ExportCorelFile(): Document is exported to '" & sOutputFilePath & "'.")
        Else
            SpannedMsgToLog("  ExportCorelFile(): Document export attempt failed!'")
        End If

    End Function

End Class
