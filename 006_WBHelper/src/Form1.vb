' Prints a web document to a chosen printer from the command line. On load, the form has
' CWebPageProcessor parse the arguments, then navigates its WebBrowser to the document. When the
' page finishes loading, the requested printer becomes the Windows default and the first copy
' prints. Each print-template teardown prints again until the copy count is reached. The original
' default printer is then restored and the helper closes. The copy counters and the saved printer
' name are shared across these asynchronous handlers.
Imports System.Net.Sockets
Imports System.Threading.Timer
Imports System.Security.Permissions
Imports SHDocVw

Public Class Form1
    ''' <summary>
    ''' Loads the document and prints it; its ActiveX instance also supplies the teardown event that
    ''' drives the copy loop.
    ''' </summary>
    Private m_WebBrowserForPrinting As New WebBrowser
    Private m_Helper As New CWebPageProcessor
    Private m_pi As New CPrinterInfo
    ''' <summary>
    ''' Captured just before the default printer is switched, and put back after the last copy or on
    ''' failure.
    ''' </summary>
    Private m_sOldDefaultPrinterName As String = ""
    Private m_sDoc2Proc As String = Nothing


    Public Function OpenWebFile() As Boolean
        Try
            m_Helper.SpannedMsgToLog(" OpenWebFile(): attempt to open '" & m_Helper.m_sDocumentFile & "'")
            Dim myUri = New Uri(m_Helper.m_sDocumentFile)
            ' Attached before either Navigate call so that the completion of the load cannot be
            ' missed.
            AddHandler m_WebBrowserForPrinting.DocumentCompleted, AddressOf OnURLIsLoaded

            If myUri.IsFile Then
                ' Local files are passed through the processor first; a Nothing result means the
                ' file cannot be printed and the method fails without navigating.
                m_sDoc2Proc = m_Helper.GetProcessableDocumentFile(myUri.LocalPath)
                If IsNothing(m_sDoc2Proc) Then
                    m_Helper.SpannedMsgToLog(" OpenWebFile(): failed")
                    Return False
                End If

                ' The returned path is wrapped in a Uri, so it must be absolute; a relative path
                ' throws and lands in the Catch.
                m_WebBrowserForPrinting.Navigate(New Uri(m_sDoc2Proc))
            Else
                m_WebBrowserForPrinting.Navigate(myUri)
            End If

            ' True only means navigation started; printing continues later in OnURLIsLoaded.
            m_Helper.SpannedMsgToLog(" OpenWebFile(): succeed")
            Return True
        Catch ex As Exception
            m_Helper.ErrorMsgToLog(" OpenWebFile() failed. Exception message: '" & ex.Message & "'")
        End Try
        Return False
    End Function 'OpenWebFile


    Public Function ProcessWebFile() As Boolean
        Dim bResult As Boolean = False
        ' Only the "print" action does anything; any other value leaves bResult False, so the form
        ' closes.
        Select Case m_Helper.m_sHelperAction
            Case "print"
                bResult = OpenWebFile()

        End Select

        If bResult Then
            m_Helper.SpannedMsgToLog(" ProcessWebFile() succeed")
        Else
            m_Helper.ErrorMsgToLog(" ProcessWebFile() failed!")
        End If
        Return bResult
    End Function 'ProcessWebFile


    '##########################
    '##        HANDLERS      ##
    '##########################


    Private Sub OnPrintingDone(ByVal obj As Object)
        m_Helper.SpannedMsgToLog(" OnPrintingDone() entry point.")

        ' For example, with 3 copies: the print in OnURLIsLoaded ends with count 1, then 1<3
        ' prints again, 2<3 prints again, and 3 is not below 3, so three printouts are made in
        ' total.
        m_Helper.m_nPrintedCopies += 1
        m_Helper.m_ProcessedPagesCounter += 1
        If (m_Helper.m_nPrintedCopies < m_Helper.m_nCopiesToPrint) Then
            m_WebBrowserForPrinting.Print()
        Else
            m_pi.SetDefaultPrinter(m_sOldDefaultPrinterName)
            m_Helper.CloseHelperApp(True)
        End If
    End Sub

#Region "Web Browser Events"

    ''' <summary>
    ''' The page is loaded: the printer becomes the default (the old one is restored by
    ''' OnPrintingDone), and the first copy is printed. The browser's print-template teardown
    ''' event calls OnPrintingDone when each printout is done.
    ''' </summary>
    Private Sub OnURLIsLoaded(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs)
        m_Helper.SpannedMsgToLog(" OnURLIsLoaded() entry point.")
        Try
            m_sOldDefaultPrinterName = m_pi.GetDefaultPrinterName()
            If Not m_pi.SetDefaultPrinter(m_Helper.m_sPrinterName) Then
                m_Helper.ErrorMsgToLog(" OnURLIsLoaded(): unable to make '" & m_Helper.m_sPrinterName & "' the default printer!")
                m_Helper.CloseHelperApp(False)
            End If
            ' The WinForms WebBrowser does not expose PrintTemplateTeardown, so the underlying
            ' SHDocVw event interface is used to learn when a printout has finished.
            Dim oEvents As DWebBrowserEvents2_Event = CType(m_WebBrowserForPrinting.ActiveXInstance, DWebBrowserEvents2_Event)
            AddHandler oEvents.PrintTemplateTeardown, AddressOf OnPrintingDone
            m_WebBrowserForPrinting.Print()
        Catch ex As Exception
            m_Helper.ErrorMsgToLog(" OnURLIsLoaded() failed. Exception message: '" & ex.Message & "'")
            ' Restores whatever default was captured before the failure.
            m_pi.SetDefaultPrinter(m_sOldDefaultPrinterName)
            m_Helper.CloseHelperApp(False)
        End Try
    End Sub

    ''' <summary>
    ''' Argument parsing must succeed before ProcessWebFile reads the action, file, printer and copy
    ''' count it fills in.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If (Not m_Helper.WBHelperLoadCMD()) Then
            m_Helper.CloseHelperApp(False)
        End If

        If Not ProcessWebFile() Then
            m_Helper.CloseHelperApp(False)
        End If

    End Sub

#End Region 'Web Browser Events

End Class

#Region "CWebPageProcessor"

''' <summary>
''' Holds the parsed command-line values and the copy counters that Form1's handlers update; logging
''' and closing come from CCommon.
''' </summary>
Class CWebPageProcessor
    Inherits CCommon

    ''' <summary>
    ''' Passed to the CCommon constructor as this helper's identifier.
    ''' </summary>
    Private Const m_sHelperID As String = "WBHelper"

    Public m_sPrinterName As String
    Public m_nCopiesToPrint As Integer = 0
    Public m_nPrintedCopies As Integer = 0
    Public m_sDocumentFile As String

    '-------------------- Constructor
    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub 'New

    '-----------------------------------------------------------
    ' Function: WBHelperLoadCMD
    ' Purpose :  Loads application arguments from command line
    '-----------------------------------------------------------
    Public Function WBHelperLoadCMD() As Boolean
        Dim bResult As Boolean = False
        Dim nMinimumQuantOfParams As Integer
        ' Element 0 is the executable path, so the action is at index 1.
        Dim sCMD() As String = System.Environment.GetCommandLineArgs

        ' Init default values
        SetLogFilePath("no")

        'Load Main App action
        If sCMD.Length < 2 Then
            MsgToConsole("WBHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If
        ' Lowercased so that the action matches regardless of case.
        m_sHelperAction = sCMD.GetValue(1).ToString.ToLower

        'Load other parameters
        Select Case m_sHelperAction
            Case m_sPRINT
                'The following parameters should be stored in command line
                nMinimumQuantOfParams = 6   ' Action.exe  print file_name printer_name copies Logging_True/False
                If sCMD.Length < nMinimumQuantOfParams Then
                    MsgToConsole("WBHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & sCMD.Length & " of " & nMinimumQuantOfParams & ".")
                    Return False
                End If
                m_sDocumentFile = CStr(sCMD.GetValue(2))
                m_sPrinterName = CStr(sCMD.GetValue(3))
                m_nCopiesToPrint = Convert.ToInt32(sCMD.GetValue(4))
                SetLogFilePath(sCMD.GetValue(5).ToString.ToLower)

                ' Zero or negative copies fail the load; for example, "2" passes and "0" fails.
                bResult = m_nCopiesToPrint > 0
            Case Else
                MsgToConsole("WBHelperLoadCMD() failed - unsupported helper action.")
        End Select
        If bResult Then
            SpannedMsgToLog("WBHelperLoadCMD() succeed.")
        Else
            ErrorMsgToLog("WBHelperLoadCMD() failed!")
        End If
        Return bResult
    End Function    'WBHelperLoadCMD

End Class   ' CWebPageProcessor
#End Region     'CWebPageProcessor
