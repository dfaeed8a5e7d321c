' Parses a command line into print or convert settings, then sends a PostScript file either
' straight to a printer or through Ghostscript routines in a native library. PSHelperLoadCMD must
' run first: it fills the public fields and m_sHelperAction, and ProcessPSFile reads
' m_sHelperAction to pick PrintPSFile or ConvertPSFile. Printing chooses, per page range, between
' raw PostScript and Ghostscript rendering. Conversion writes to a unique file name and then moves
' that file onto the output path. Logging and the action constants come from CCommon.
Option Explicit On
Imports System.IO

Class CPSProcessor
    Inherits CCommon

    Private Const m_sHelperID As String = "PSHelper"
    ''' <summary>
    ''' Selects the print route: auto decides by printer, color and page range, direct always sends
    ''' raw PostScript, and ghost always renders through Ghostscript.
    ''' </summary>
    Public Enum PRNMode
        prn_auto = 0
        prn_direct = 1
        prn_ghost = 2
    End Enum

    Public m_nPrintingMode As PRNMode = PRNMode.prn_auto
    Public m_sPrinterName As String
    Public m_nCopiesToPrint As Integer = 0
    Public m_bColor As Boolean = True
    ''' <summary>
    ''' Filled with one entry from the command line; PrintPSFile and PrintFileGS walk it by index.
    ''' </summary>
    Public m_PagesRange As New CRangesCollection
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String

    Private Const m_bOwervriteExistingFile As Boolean = True

    Public m_sPSFile As String

    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    ''' <summary>
    ''' Reads the arguments after the executable path at index 0. Index 1 is the action. For print:
    ''' 2 mode, 3 file, 4 printer, 5 copies, 6 page range, 7 color flag, 8 log setting. For convert:
    ''' 2 file, 3 format, 4 output path, 6 log setting. Returns False and logs when the action is
    ''' unknown or there are too few arguments.
    ''' </summary>
    Public Function PSHelperLoadCMD() As Boolean
        Dim arrArgs() As String
        Dim bRes As Boolean = False

        arrArgs = Environment.GetCommandLineArgs()

        ' Called with "no" before any parsing; the print and convert branches call it again with
        ' their last argument once the argument count has been checked.
        SetLogFilePath("no")

        If arrArgs.Length < 2 Then
            MsgToConsole("PSHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        m_sHelperAction = arrArgs.GetValue(1).ToString.ToLower

        Select Case m_sHelperAction
            Case m_sPRINT
                ' The minimum counts the executable path, so print needs eight user arguments
                ' (indices 1 to 8) and convert needs six.
                Dim nMinQuantityOfArguments As Integer = 9, sPrintingMode As String

                If arrArgs.Length < nMinQuantityOfArguments Then
                    MsgToConsole("PSHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & arrArgs.Length & " of " & nMinQuantityOfArguments & ".")
                    Return False
                End If
                sPrintingMode = arrArgs.GetValue(2).ToString.ToLower
                ' Any value other than "direct" or "ghost", including a misspelling, falls back to
                ' auto without a message.
                Select Case sPrintingMode
                    Case "direct"
                        m_nPrintingMode = PRNMode.prn_direct
                    Case "ghost"
                        m_nPrintingMode = PRNMode.prn_ghost
                    Case Else
                        m_nPrintingMode = PRNMode.prn_auto
                End Select
                m_sPSFile = CType(arrArgs.GetValue(3), String)
                m_sPrinterName = CType(arrArgs.GetValue(4), String)
                ' Convert.ToInt32 throws on non-numeric text, and nothing here catches it.
                m_nCopiesToPrint = Convert.ToInt32(arrArgs.GetValue(5))
                m_PagesRange.Add(CType(arrArgs.GetValue(6), String))
                ' The flag is read as an integer first, so "0" gives False and any other integer,
                ' for example "2", gives True.
                m_bColor = Convert.ToBoolean(Convert.ToInt32(arrArgs.GetValue(7)))


                SetLogFilePath(arrArgs.GetValue(8).ToString.ToLower)

                bRes = True
            Case m_sCONVERT

                Dim nMinQuantityOfArguments As Integer = 7

                If arrArgs.Length < nMinQuantityOfArguments Then
                    MsgToConsole("PSHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & arrArgs.Length & " of " & nMinQuantityOfArguments & ".")
                    Return False
                End If
                m_sPSFile = CType(arrArgs.GetValue(2), String)
                m_sOutputFMT = CType(arrArgs.GetValue(3).ToLower, String)
                m_sOutputFilePath = CType(arrArgs.GetValue(4), String)
                SetLogFilePath(arrArgs.GetValue(6).ToString.ToLower)
                bRes = True
            Case Else
                MsgToConsole("PSHelperLoadCMD() failed - unsupported helper action.")
        End Select

        If bRes Then
            SpannedMsgToLog("PSHelperLoadCMD() succeed.")
        Else
            ErrorMsgToLog("PSHelperLoadCMD() failed!")
        End If

        Return bRes
    End Function

    ''' <summary>
    ''' Resolves the file to work on through GetProcessableDocumentFile, then dispatches on the
    ''' action set by PSHelperLoadCMD; an action matching neither constant leaves the result False.
    ''' </summary>
    Public Function ProcessPSFile() As Boolean
        Dim bRes As Boolean = False
        Dim sSRCPSFile As String

        SpannedMsgToLog("ProcessPSFile(): Attempt to process document file '" & m_sPSFile & "'.")

        sSRCPSFile = GetProcessableDocumentFile(m_sPSFile)

        Select Case m_sHelperAction
            Case m_sPRINT
                bRes = PrintPSFile(sSRCPSFile)
            Case m_sCONVERT
                bRes = ConvertPSFile(sSRCPSFile)
        End Select

        If bRes Then
            SpannedMsgToLog(" ProcessPSFile() succeed")
        Else
            ErrorMsgToLog(" ProcessPSFile() failed!")
        End If

        Return bRes
    End Function

    ''' <summary>
    ''' In auto mode, a printer for which IsPSPrinter returns 0, or a monochrome job, goes wholly
    ''' through Ghostscript. Otherwise each page range is checked: a range with m_nFirst 0 and
    ''' m_nLast CRange.nLAST is sent raw via PS2Printer, and any other range is rendered by
    ''' PrintFileGS limited to that range's index. For example, a whole-document range plus one with
    ''' m_nFirst 3 and m_nLast 5 gives one raw job and one Ghostscript job for pages 3 to 5.
    ''' </summary>
    Public Function PrintPSFile(ByRef sPSFile As String) As Boolean
        Dim bRes As Boolean = False

        Select Case m_nPrintingMode

            Case PRNMode.prn_auto
                If IsPSPrinter(m_sPrinterName) = 0 Then
                    SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                    bRes = PrintFileGS(sPSFile)
                ElseIf m_bColor = False Then
                    SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                    bRes = PrintFileGS(sPSFile)
                Else
                    Dim nItemsQuantity As Integer = m_PagesRange.GetItemsQuantity
                    If nItemsQuantity > 0 Then
                        For i As Integer = 0 To nItemsQuantity - 1
                            If (m_PagesRange.GeItem(i).m_nFirst = 0 And m_PagesRange.GeItem(i).m_nLast = CRange.nLAST) Then
                                SpannedMsgToLog(" ProcessPSFile(): try call PS2Printer(" & m_sPrinterName & ", " & sPSFile & ", " & m_nCopiesToPrint & ")")
                                ' PS2Printer signals success with a nonzero value, the opposite of
                                ' the Ghostscript calls, which return 0 on success.
                                bRes = PS2Printer(m_sPrinterName, sPSFile, m_nCopiesToPrint) <> 0
                                If bRes Then
                                    SpannedMsgToLog(" PS2Printer() succeed")
                                Else
                                    ErrorMsgToLog(" PS2Printer() failed!")
                                End If
                            Else
                                SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                                bRes = PrintFileGS(sPSFile, i)
                                If bRes Then
                                    SpannedMsgToLog(" PrintGSFile() succeed")
                                Else
                                    ErrorMsgToLog(" PrintGSFile() failed!")
                                End If
                            End If
                        Next
                    Else
                        ErrorMsgToLog(" ProcessPSFile(): failed - no page ranges to print!")
                    End If
                End If

            Case PRNMode.prn_direct
                SpannedMsgToLog(" ProcessPSFile(): try call PS2Printer(" & m_sPrinterName & ", " & sPSFile & ", " & m_nCopiesToPrint & ")")
                bRes = (PS2Printer(m_sPrinterName, sPSFile, m_nCopiesToPrint) <> 0)
            Case PRNMode.prn_ghost
                SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                bRes = PrintFileGS(sPSFile)
        End Select

        Return bRes

    End Function

    ''' <summary>
    ''' Ghostscript writes to a unique name derived from the output path (the output path itself
    ''' when no such file exists), and the file is moved into place only when GSConvertFile returns
    ''' 0. A failed conversion removes that file, so it leaves none at the output path.
    ''' </summary>
    Public Function ConvertPSFile(ByRef sPSFile As String) As Boolean
        Dim bRes As Boolean = False
        Dim strTempFile As String = CreateUnicueFileName(m_sOutputFilePath, True)

        SpannedMsgToLog(" ConvertPSFile(): attempt to call GSConvertFile(" & m_sOutputFMT & ", " & sPSFile & ", " & strTempFile & ", " & True & ")")

        If GSConvertFile(m_sOutputFMT, sPSFile, strTempFile) = 0 Then
            ' The result follows MoveFile, so a conversion that succeeds but cannot be moved into
            ' place still reports failure.
            bRes = CType(MoveFile(strTempFile, m_sOutputFilePath), Boolean)
            SpannedMsgToLog(" ConvertPSFile(): GSConvertFile() succeed")
        Else
            bRes = False
            ErrorMsgToLog(" ConvertPSFile(): GSConvertFile() failed!")
            RemoveFile(strTempFile)
        End If

        Return bRes

    End Function

    ''' <summary>
    ''' An nOnlyItem of -1 prints every range; a value of 0 or above prints only the range at that
    ''' index. Each selected range becomes one GSPrintFile call with the same printer, copies and
    ''' color settings.
    ''' </summary>
    Private Function PrintFileGS(ByRef sPSFile As String, Optional ByVal nOnlyItem As Integer = -1) As Boolean
        Dim nPageTo As Integer, bRes As Boolean = False
        Dim nPageFrom As Integer
        Dim nItemsQuantity As Integer = m_PagesRange.GetItemsQuantity


        If nItemsQuantity > 0 Then
            For i As Integer = 0 To nItemsQuantity - 1
                If nOnlyItem >= 0 And i <> nOnlyItem Then Continue For
                ' The first page is passed through CMath.Maximum with 0 before the call; the last
                ' page, including CRange.nLAST, is passed as stored.
                nPageFrom = CMath.Maximum(0, m_PagesRange.GeItem(i).m_nFirst)
                nPageTo = m_PagesRange.GeItem(i).m_nLast
                SpannedMsgToLog(" PrintGSFile(): attempt to call GSPrintFile(" & m_sPrinterName & ", " & sPSFile & ", " & nPageFrom & ", " & nPageTo & ", " & m_nCopiesToPrint & ", " & m_bColor & ")")
                If GSPrintFile(m_sPrinterName, sPSFile, nPageFrom, nPageTo, m_nCopiesToPrint, m_bColor) = 0 Then
                    bRes = True
                    SpannedMsgToLog(" PrintGSFile(): GSPrintFile() succeed")
                Else
                    bRes = False
                    ErrorMsgToLog(" PrintGSFile(): GSPrintFile() failed!")
                End If
            Next
        Else
            ErrorMsgToLog(" PrintGSFile(): failed - no page ranges to print!")
        End If

        Return bRes
    End Function

End Class
