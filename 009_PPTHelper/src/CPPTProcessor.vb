' Drives PowerPoint through late-bound COM to print, convert or count the slides of one
' presentation, based on command-line options. PPTHelperLoadCMD must run first: it fills the
' public fields and checks the verb. ProcessPPTFile then gets the PowerPoint server, hides it if
' it was newly created, and opens the file. It dispatches on the verb to one worker method, then
' closes the presentation and releases the server. ConvertPPTFile turns each stored slide range
' into a PrintOptions range and accumulates the number of slides it exported.
Option Explicit On
Imports System.Runtime.InteropServices


''' <summary>
''' Mirrors PowerPoint's print-output values; -potype supplies the integer, and CType does not check
''' that it is one of these members.
''' </summary>
Public Enum PpPrintOutputType
    ppPrintOutputFourSlideHandouts = 8
    ppPrintOutputNineSlideHandouts = 9
    ppPrintOutputNotesPages = 5
    ppPrintOutputOneSlideHandouts = 10
    ppPrintOutputOutline = 6
    ppPrintOutputSixSlideHandouts = 4
    ppPrintOutputSlides = 1
    ppPrintOutputThreeSlideHandouts = 3
    ppPrintOutputTwoSlideHandouts = 2
End Enum

Partial Class CPPTProcessor : Inherits CCommon

    Const m_sHelperID As String = "PPTHelper"
    ''' <summary>
    ''' Numeric values of PowerPoint enumerations, declared here because the application is reached
    ''' only as Object through late binding.
    ''' </summary>
    Const ppFixedFormatTypePDF As Integer = 2
    Const ppFixedFormatTypeXPS As Integer = 1
    Const ppFixedFormatIntentPrint As Integer = 2
    Const ppPrintSlideRange As Integer = 4
    Const ppPrintAll As Integer = 1
    Const ppAlertsNone As Integer = 1
    Const ppWindowMinimized As Integer = 2
    '----------------------------------------------------
    Public m_sPrinterName As String
    ''' <summary>
    ''' The 0 here is replaced by PPTHelperLoadCMD, whose default for -copies is 1.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Boolean
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String
    Public m_bOwervriteExistingFile As Boolean
    Public m_nPrintOutType As PpPrintOutputType = PpPrintOutputType.ppPrintOutputSlides
    Public m_sDocumentFile As String

    ''' <summary>
    ''' Filled from -prange (default "all"); ConvertPPTFile reads each item's m_nFirst and m_nLast,
    ''' where a negative m_nLast means up to the last slide.
    ''' </summary>
    Public m_SlidesRange As New CRangesCollection
    '-------------------------------------------------------
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function ShowWindow(ByVal handle As IntPtr, ByVal nCmdShow As Integer) As Integer
    End Function
    Public Const SW_HIDE As Integer = 0
    Public Const SW_MINIMIZE As Integer = 6

    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    ''' <summary>
    ''' Sets the log path before anything else so the following messages reach it, then copies every
    ''' option into the fields; returns True only when -verb names one of the three known actions.
    ''' </summary>
    Public Function PPTHelperLoadCMD() As Boolean
        PPTHelperLoadCMD = False
        Dim CMD As New CCmdLineParser(System.Environment.GetCommandLineArgs())
        SetLogFilePath(CMD.GetFeatureValue("-log", "no"))
        SpannedMsgToLog("PPTHelperLoadCMD() begins")
        SpannedMsgToLog("PPTHelperLoadCMD() command line: " & CMD.GetCommandLine())
        SpannedMsgToLog("PPTHelperLoadCMD() parsed features list: " & CMD.GetFeaturesList())

        m_sHelperAction = CMD.GetFeatureValue("-verb", "")
        m_sDocumentFile = CMD.GetFeatureValue("-src", "")
        m_sPrinterName = CMD.GetFeatureValue("-prn", "")
        m_nCopiesToPrint = CMD.GetIntegerFeatureValue("-copies", 1)
        m_bCollatePrintedCopies = CMD.GetBooleanFeatureValue("-collate", True)
        m_SlidesRange.Add(CMD.GetFeatureValue("-prange", "all"))
        ' Stored lower-case, so "PDF" and "pdf" give the same value.
        m_sOutputFMT = CMD.GetFeatureValue("-outfmt", "pdf").ToLower
        m_sOutputFilePath = CMD.GetFeatureValue("-outfile", "")
        m_bOwervriteExistingFile = CMD.GetBooleanFeatureValue("-overwrite", False)
        m_nPrintOutType = CType(CMD.GetIntegerFeatureValue("-potype", CInt(PpPrintOutputType.ppPrintOutputSlides)), PpPrintOutputType)

        ' Any other verb, including the empty default, leaves the result False and makes Main skip
        ' processing.
        Select Case m_sHelperAction
            Case m_sPRINT, m_sGETINFO, m_sCONVERT
                PPTHelperLoadCMD = True
        End Select

        If PPTHelperLoadCMD Then
            SpannedMsgToLog("PPTHelperLoadCMD() succeed.")
        Else
            ErrorMsgToLog("PPTHelperLoadCMD() failed.")
        End If
    End Function

    ''' <summary>
    ''' Callback handed to GetCOMServerObject; it calls Quit late-bound on whatever object it
    ''' receives.
    ''' </summary>
    Public Function PPTQuit(ByVal x As Object) As Boolean
        x.Quit()
        SpannedMsgToLog("PPTQuit() function succeed.")
        Return True
    End Function

    ''' <summary>
    ''' Gives the window a fresh GUID title so FindWindow matches this instance's window and no
    ''' other. The 300 ms pause gives PowerPoint time to apply the new caption.
    ''' </summary>
    Public Sub HideMainWindow(ByVal objPPTApp As Object)
        Try
            objPPTApp.Caption = Guid.NewGuid.ToString()
            Threading.Thread.Sleep(300)
            Dim h As System.IntPtr = CPPTProcessor.FindWindow(Nothing, CStr(objPPTApp.Caption))
            Try
                ' Kept in its own Try so that a failure to set Visible does not stop the
                ' ShowWindow call below.
                objPPTApp.Visible = -1
            Catch ex As Exception

            End Try
            ' Every error in this method is swallowed, so the caller continues with the window
            ' left as it was.
            ShowWindow(h, SW_HIDE)
        Catch ex As Exception

        End Try

    End Sub

    Public Function ProcessPPTFile() As Boolean
        Dim bOperationStatus As Boolean = False

        SpannedMsgToLog("ProcessPPTFile(): Attempt to process document file '" & m_sDocumentFile & "'.")

        ' The path returned here, not m_sDocumentFile itself, is the one opened and logged.
        Dim sOpenningFilePath As String = GetProcessableDocumentFile(m_sDocumentFile)
        Dim objApplication As Object
        Try
            objApplication = GetCOMServerObject("PowerPoint.Application", AddressOf PPTQuit)
        Catch e As Exception

            SpannedMsgToLog("ProcessPPTFile(): 'PowerPoint.Application' instance creation failed! Exception message: '" & e.Message & "'.")
            Return False
        End Try


        '----------------------------------------------
        Try
            ' Alerts, feature install, automation security and hiding are applied only when the
            ' creation status is nCreateObject.
            If (GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject) Then
                objApplication.DisplayAlerts = ppAlertsNone
                objApplication.FeatureInstall = 0
                objApplication.AutomationSecurity = 3
                objApplication.DisplayDocumentInformationPanel = False
                ' The value left in effect for the open is 3, so no macro of the file runs.
                objApplication.AutomationSecurity = 3
                HideMainWindow(objApplication)
            End If
        Catch e As Exception
            SpannedMsgToLog("ProcessPPTFile() failed in changing application visibility. Exception message: '" & e.Message & "'.")
        End Try
        '-----------------------------------------------
        Dim objPresentation As Object
        Try
            SpannedMsgToLog("ProcessPPTFile(): attempt to open file '" & sOpenningFilePath & "'.")

            ' The positional arguments after the file name are ReadOnly, Untitled and WithWindow;
            ' WithWindow 0 opens it without a document window.
            objPresentation = objApplication.Presentations.Open(sOpenningFilePath, 1, 0, 0)
        Catch e As Exception
            SpannedMsgToLog("ProcessPPTFile(): '" & sOpenningFilePath & "' file loading failed! Exception message: '" & e.Message & "'.")
            ' The server is released before the early return, because the shared release at the
            ' end is not reached on this path.
            ReleaseCOMServerObject()
            Return False
        End Try


        Try
            If IsComObject(objPresentation) Then

                SpannedMsgToLog("ProcessPPTFile(): Document is loaded: '" & sOpenningFilePath & "'.")

                Try
                    ' Val reads the leading number of the version string: "12.0" gives 12, which
                    ' passes, while "11.0" skips the Final check.
                    If Val(objApplication.Version) > 11 Then
                        If objPresentation.Final Then
                            objPresentation.Final = False
                            SpannedMsgToLog(" ProcessPPTFile(): 'Mark as final' feature is unchecked.")
                        End If
                    End If
                Catch e As Exception

                    SpannedMsgToLog(" ProcessPPTFile(): Failed in unchecking 'Mark as final' feature! Exception message = '" & e.Message & "'.")
                End Try


                Select Case m_sHelperAction
                    Case m_sPRINT
                        bOperationStatus = PrintPPTFile(objPresentation)
                    Case m_sCONVERT
                        bOperationStatus = ConvertPPTFile(objPresentation)
                    Case m_sGETINFO
                        bOperationStatus = GetPPTFileInfo(objPresentation)
                    Case Else
                        SpannedMsgToLog("ProcessPPTFile() error: Invalid action name: '" & m_sHelperAction & "'!")
                End Select

                ' Marking the presentation as saved lets Close proceed without asking to save
                ' changes.
                objPresentation.Saved = -1 '<--- protection against save document request upon the
                '------------------------------------------------------
                objPresentation.Close()
                ' Releasing the wrapper and forcing collection drops .NET's references to the
                ' presentation before the application is released below.
                FinalReleaseComObject(objPresentation)
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End If
        Catch e As Exception
            SpannedMsgToLog("ProcessPPTFile(): failed attempt in accessing to PPT document! Exception message: '" & e.Message & "'.")
        End Try
        '--------------------------------------
        ReleaseCOMServerObject()
        ' Reached whether or not the action succeeded, so the server is released on both outcomes;
        ' the result is only the action's status.
        Return bOperationStatus
    End Function

    ''' <summary>
    ''' Stores the slide count in m_ProcessedPagesCounter and returns True; any exception is logged
    ''' and gives False.
    ''' </summary>
    Private Function GetPPTFileInfo(ByRef itfPresentation As Object) As Boolean
        GetPPTFileInfo = False

        Try
            SpannedMsgToLog("GetPPTFileInfo(): Attempt to call itfPresentation.Slides.Count()")
            m_ProcessedPagesCounter = CInt(itfPresentation.Slides.Count())
            Return True
        Catch e As Exception
            ErrorMsgToLog("GetPPTFileInfo(): failed attempt in getting to PowerPoint document info! Exception message: '" & e.Message & "'.")
        End Try
    End Function

    ''' <summary>
    ''' Returns True if at least one range exported. An exception sets it back to False even when
    ''' earlier ranges already succeeded.
    ''' </summary>
    Private Function ConvertPPTFile(ByRef itfPresentation As Object) As Boolean
        ConvertPPTFile = False
        Try
            Dim nFirst As Integer
            Dim nLast As Integer

            Dim nRangesQuantity As Integer = m_SlidesRange.GetItemsQuantity()
            ' With zero slides or no stored ranges nothing is exported, and the method returns
            ' False.
            Dim nPresentationSlidesQuantity As Integer = CInt(itfPresentation.Slides.Count)
            '---------------------------------------------
            If nRangesQuantity > 0 And nPresentationSlidesQuantity > 0 Then
                Dim ppPageNumFirst As Object = itfPresentation.Slides.Item(1).SlideNumber
                Dim ppPageNumLast As Object = itfPresentation.Slides.Item(nPresentationSlidesQuantity).SlideNumber

                For n As Integer = 0 To nRangesQuantity - 1
                    '-------------------------------------------
                    nFirst = CInt(CMath.Maximum(ppPageNumFirst, m_SlidesRange.GeItem((n)).m_nFirst))
                    nLast = m_SlidesRange.GeItem((n)).m_nLast
                    '-------------------------------------------
                    If nFirst > nPresentationSlidesQuantity Then
                        SpannedMsgToLog(" ConvertPPTFile(): Slides range '" & CStr(nFirst) & "-" & CStr(nLast) & "' is out of the document!")
                        Continue For
                    End If
                    '-------------------------------------------
                    If (nLast < 0) Or (nLast > ppPageNumLast) Then
                        nLast = CInt(ppPageNumLast)
                    End If
                    '-----------------------------------------------
                    SpannedMsgToLog(" ConvertPPTFile(): try call ExportPPTFile() for slides range: '" & CStr(nFirst) & "-" & CStr(nLast) & "' )")
                    ' The range object added to PrintOptions.Ranges is what ExportPPTFile
                    ' receives.
                    Dim ppPageRanges As Object = itfPresentation.PrintOptions.Ranges.Add(nFirst, nLast)

                    Dim bExportStatus As Boolean = ExportPPTFile(itfPresentation, ppPageRanges)

                    If bExportStatus Then
                        ConvertPPTFile = True
                        ' Adds to whatever the field already holds rather than resetting it for
                        ' each call.
                        m_ProcessedPagesCounter += (nLast - nFirst + 1)
                        SpannedMsgToLog(" ConvertPPTFile(): ExportPPTFile() succeed")
                    Else
                        SpannedMsgToLog(" ConvertPPTFile(): ExportPPTFile() failed")
                    End If
                Next n
            Else
                SpannedMsgToLog(" ConvertPPTFile(): Document converting failed! No page ranges to convert!")
            End If
        Catch e As Exception
            ConvertPPTFile = False
            SpannedMsgToLog(" ConvertPPTFile(): Document converting failed! Exception message = '" & e.Message & "'.")
        End Try
    End Function

End Class
