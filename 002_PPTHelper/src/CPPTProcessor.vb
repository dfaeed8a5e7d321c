' Drives PowerPoint through late-bound COM to either print a presentation or export slide ranges
' of it to PDF, PDF/A or XPS, as chosen on the command line. PPTHelperLoadCMD must run first: it
' fills the public fields and m_sHelperAction that ProcessPPTFile reads. ProcessPPTFile opens the
' document, dispatches to PrintPPTFile or ConvertPPTFile, then closes the presentation and
' releases the server. Both workers walk m_SlidesRange the same way and add to
' m_ProcessedPagesCounter, which ExportPPTFile also reads to decide whether the first output file
' may be overwritten.
Imports System.Runtime.InteropServices

Class CPPTProcessor
    Inherits CCommon

    ''' <summary>
    ''' PowerPoint enumeration values written out as integers, because every call goes through
    ''' Object and no type library constants are available.
    ''' </summary>
    Const ppFixedFormatTypePDF As Integer = 2
    Const ppFixedFormatTypeXPS As Integer = 1
    Const ppFixedFormatIntentPrint As Integer = 2
    Const ppPrintSlideRange As Integer = 4
    Const ppAlertsNone As Integer = 1
    Const ppWindowMinimized As Integer = 2

    Public m_sPrinterName As String
    ''' <summary>
    ''' Stays 0 unless the print arguments set it, and PrintPPTFile refuses any value below 1.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Boolean
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String
    Public m_bOwervriteExistingFile As Boolean = False
    Public m_sDocumentFile As String
    ''' <summary>
    ''' Receives exactly one range string per run, from args(6) when printing or args(4) when
    ''' converting.
    ''' </summary>
    Public m_SlidesRange As New CRangesCollection

    ''' <summary>
    ''' Argument positions count from the executable path at index 0 and the action at index 1. Both
    ''' actions need 8 entries; an unrecognized action returns False. A non-numeric copies or flag
    ''' value makes Convert.ToInt32 throw out of this method.
    ''' </summary>
    Public Function PPTHelperLoadCMD() As Boolean
        Dim bRezult As Boolean = False
        Dim ArgsArray As String() = Environment.GetCommandLineArgs()

        ' The log path is "no" until the argument count is checked, then replaced by args(7) in
        ' either branch.
        Me.SetLogFilePath("no")
        If ArgsArray.Length < 2 Then
            Me.MsgToConsole("PPTHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        m_sHelperAction = ArgsArray.GetValue(1).ToString.ToLower

        If m_sHelperAction = m_sPRINT Then
            Const nMinArgumentsCount As Integer = 8

            If ArgsArray.Length < nMinArgumentsCount Then
                Me.MsgToConsole("PPTHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & ArgsArray.Length & " of " & nMinArgumentsCount & ".")
                Return False
            End If

            m_sDocumentFile = CType(ArgsArray.GetValue(2), String)
            m_sPrinterName = CType(ArgsArray.GetValue(3), String)
            m_nCopiesToPrint = Convert.ToInt32(ArgsArray.GetValue(4))
            ' The collate flag arrives as an integer, so "0" gives False and any other number
            ' gives True.
            m_bCollatePrintedCopies = Convert.ToBoolean(System.Convert.ToInt32(ArgsArray.GetValue(5)))
            m_SlidesRange.Add(CType(ArgsArray.GetValue(6), String))
            Me.SetLogFilePath(ArgsArray.GetValue(7).ToString.ToLower)

            bRezult = True

        ElseIf m_sHelperAction = m_sCONVERT Then
            Const nMinArgumentsCount As Integer = 8

            If ArgsArray.Length < nMinArgumentsCount Then
                Me.MsgToConsole("PPTHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & ArgsArray.Length & " of " & nMinArgumentsCount & ".")
                Return False
            End If


            m_sDocumentFile = CType(ArgsArray.GetValue(2), String)
            ' Lowercased so ExportPPTFile can compare it with "pdf", "pdf/a" and "xps" exactly.
            m_sOutputFMT = CType(ArgsArray.GetValue(3), String).ToLower()
            m_SlidesRange.Add(CType(ArgsArray.GetValue(4), String))
            m_sOutputFilePath = CType(ArgsArray.GetValue(5), String)
            m_bOwervriteExistingFile = Convert.ToBoolean(System.Convert.ToInt32(ArgsArray.GetValue(6)))
            Me.SetLogFilePath(ArgsArray.GetValue(7).ToString.ToLower)

            bRezult = True

        End If

        Me.SpannedMsgToLog("PPTHelperLoadCMD() succeed.")

        Return bRezult

    End Function

    ''' <summary>
    ''' Handed to GetCOMServerObject as a delegate; it calls Quit late-bound on whatever object it
    ''' receives.
    ''' </summary>
    Public Function PPTQuit(ByVal x As Object) As Boolean

        x.Quit()
        Me.SpannedMsgToLog("PPTQuit() function succeed.")
        Return True

    End Function

    ''' <summary>
    ''' Returns the result of the chosen worker, or False if the file cannot be read, PowerPoint
    ''' cannot be obtained or the document fails to open.
    ''' </summary>
    Public Function ProcessPPTFile() As Boolean
        Dim bResult As Boolean = False

        If Me.CanReadTheFile(m_sDocumentFile) = False Then
            Me.SpannedMsgToLog("ProcessPPTFile(): Unable to read from file '" & m_sDocumentFile & "'.")
            Return False
        End If

        Dim ItfPresentation As Object
        Dim PPT As Object

        Try
            PPT = Me.GetCOMServerObject("PowerPoint.Application", AddressOf Me.PPTQuit)
        Catch ex As Exception
            Me.SpannedMsgToLog("ProcessPPTFile(): 'PowerPoint.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        Try
            ' Application-wide settings are changed only when the server reports nCreateObject; a
            ' failure here is logged but processing continues.
            If Me.GetCOMServerCreationStatus() = CCommon.iCOMServerCreationStatus.nCreateObject Then
                PPT.DisplayAlerts = ppAlertsNone
                PPT.FeatureInstall = 0
                PPT.AutomationSecurity = 3
                PPT.WindowState = ppWindowMinimized
            End If
        Catch ex As Exception
            Me.SpannedMsgToLog("ProcessPPTFile() failed in changing application visibility. Exception message: '" & ex.Message & "'.")
        End Try

        Try
            Me.SpannedMsgToLog("ProcessPPTFile(): attempt to open file '" & m_sDocumentFile & "'.")
            ItfPresentation = PPT.Presentations.Open(m_sDocumentFile, 1, 0, 0)
        Catch ex As Exception
            Me.SpannedMsgToLog("ProcessPPTFile(): '" & m_sDocumentFile & "' file loading failed! Exception message: '" & ex.Message & "'.")
            ' The server is released here because this path returns before the shared release at
            ' the end of the method.
            Me.ReleaseCOMServerObject()
            Return False
        End Try

        Try
            If Me.IsComObject(ItfPresentation) = True Then
                Me.SpannedMsgToLog("ProcessPPTFile(): Document is loaded: '" & m_sDocumentFile & "'.")
                Try
                    ' Val reads the leading number of the version string, so "16.0" gives 16 and
                    ' passes the check.
                    If Val(PPT.Version) > 11 Then
                        If ItfPresentation.Final Then
                            ItfPresentation.Final = False
                            Me.SpannedMsgToLog(" ProcessPPTFile(): 'Mark as final' feature is unchecked.")
                        End If
                    End If
                Catch ex As Exception
                    Me.SpannedMsgToLog(" ProcessPPTFile(): Failed in unchecking 'Mark as final' feature! Exception message = '" & ex.Message & "'.")
                End Try

                If m_sHelperAction = m_sPRINT Then
                    bResult = Me.PrintPPTFile(ItfPresentation)
                ElseIf m_sHelperAction = m_sCONVERT Then
                    bResult = Me.ConvertPPTFile(ItfPresentation)
                Else
                    Me.SpannedMsgToLog("ProcessPPTFile() error: Invalid action name: '" & m_sHelperAction & "'!")
                End If

                ' Setting Saved to -1 lets Close proceed without a save prompt, so edits such as
                ' clearing Final or added print ranges are discarded.
                ItfPresentation.Saved = -1
                ItfPresentation.Close()
                Me.FinalReleaseComObject(ItfPresentation)
            End If

        Catch ex As Exception
            Me.SpannedMsgToLog("ProcessPPTFile(): failed attempt in accessing to PPT document! Exception message: '" & ex.Message & "'.")
        End Try

        ' Reached on every path after a successful open, including when access to the document
        ' throws.
        Me.ReleaseCOMServerObject()
        Return bResult

    End Function

    Private Function PrintPPTFile(ByRef itfPresentation As Object) As Boolean
        Const ppPrinterOff As Boolean = False
        Dim PrintOptions As Object
        Dim bResult As Boolean = False

        ' A count of 0 (the field default) or a negative count fails before any printer setting is
        ' touched.
        If m_nCopiesToPrint < 1 Then
            Me.SpannedMsgToLog(" PrintPPTFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Return False
        End If

        Try
            PrintOptions = itfPresentation.PrintOptions
            ' Background printing is turned off so each PrintOut call finishes before the
            ' presentation is closed.
            PrintOptions.PrintInBackground = ppPrinterOff
            PrintOptions.NumberOfCopies = m_nCopiesToPrint
            PrintOptions.Collate = m_bCollatePrintedCopies

            PrintOptions = Nothing
            Me.SpannedMsgToLog(" PrintPPTFile(): Document settings are changed.")
        Catch ex As Exception
            Me.SpannedMsgToLog(" PrintPPTFile(): Document settings changing failed! Exception message = '" & ex.Message & "'.")
            bResult = False
            Return False
        End Try

        Try
            itfPresentation.PrintOptions.ActivePrinter = m_sPrinterName
            Me.SpannedMsgToLog(" PrintPPTFile(): ActivePrinter value is changed to '" & m_sPrinterName & "'.")
        Catch ex As Exception
            Me.SpannedMsgToLog(" PrintPPTFile(): ActivePrinter value changing failed! Exception message = '" & ex.Message & "'.")
            bResult = False
            Return False
        End Try

        Try

            Dim nRangesQuantity As Integer = m_SlidesRange.GetItemsQuantity
            Dim nSlidesQuantity As Integer
            Dim nRangeFirst As Integer
            Dim nRangeLast As Integer

            ' Slide count is read once and bounds every range; bResult becomes True as soon as one
            ' range prints and stays True if a later range stops the loop.
            If nRangesQuantity > 0 Then
                nSlidesQuantity = itfPresentation.Slides.Count
                For i As Integer = 0 To nRangesQuantity - 1
                    nRangeFirst = CMath.Maximum(1, m_SlidesRange.GeItem(i).m_nFirst)
                    nRangeLast = m_SlidesRange.GeItem(i).m_nLast
                    ' A range starting past the last slide ends the loop, so it and any later
                    ' ranges are not printed.
                    If nRangeFirst > nSlidesQuantity Then
                        Me.SpannedMsgToLog(" PrintPPTFile(): Slides range '" & nRangeFirst & "-" & nRangeLast & "' is out of the document!")
                        Exit For
                    End If
                    ' A negative or oversized last index means "to the end": with 10 slides, range
                    ' 3 to -1 becomes 3 to 10.
                    If nRangeLast < 0 Or nRangeLast > nSlidesQuantity Then
                        nRangeLast = nSlidesQuantity
                    End If
                    Me.SpannedMsgToLog(" PrintPPTFile(): try call PrintOut( " & nRangeFirst & ", " & nRangeLast & ", , " & m_nCopiesToPrint & ", " & m_bCollatePrintedCopies & " )")

                    itfPresentation.PrintOut(nRangeFirst, nRangeLast, , m_nCopiesToPrint, m_bCollatePrintedCopies)

                    ' Counts printed pages including copies: range 3 to 10 with 2 copies adds (10
                    ' - 3 + 1) * 2 = 16.
                    m_ProcessedPagesCounter += (((nRangeLast - nRangeFirst) + 1) * m_nCopiesToPrint)
                    bResult = True
                    Me.SpannedMsgToLog(" PrintPPTFile(): PrintOut succeed")
                Next
            Else
                Me.SpannedMsgToLog(" PrintPPTFile(): Document printing failed! No page ranges to print!")
            End If

        Catch ex As Exception
            bResult = False
            Me.SpannedMsgToLog(" PrintPPTFile(): Document printing failed! Exception message = '" & ex.Message & "'.")
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same range walk as PrintPPTFile, but each range becomes a PrintRange passed to
    ''' ExportPPTFile, and the counter grows by slides only, without copies.
    ''' </summary>
    Private Function ConvertPPTFile(ByRef itfPresentation As Object) As Boolean
        Dim bResult As Boolean = False

        Try

            Dim nRangesQuantity As Integer = m_SlidesRange.GetItemsQuantity
            Dim nSlidesQuantity As Integer
            Dim nRangeFirst As Integer
            Dim nRangeLast As Integer
            Dim itfSRange As Object

            If nRangesQuantity > 0 Then
                nSlidesQuantity = itfPresentation.Slides.Count
                For i As Integer = 0 To nRangesQuantity - 1
                    nRangeFirst = CMath.Maximum(1, m_SlidesRange.GeItem(i).m_nFirst)
                    nRangeLast = m_SlidesRange.GeItem(i).m_nLast
                    If nRangeFirst > nSlidesQuantity Then
                        Me.SpannedMsgToLog(" ConvertPPTFile(): Slides range '" & nRangeFirst & "-" & nRangeLast & "' is out of the document!")
                        Exit For
                    End If
                    If nRangeLast < 0 Or nRangeLast > nSlidesQuantity Then
                        nRangeLast = nSlidesQuantity
                    End If
                    Me.SpannedMsgToLog(" ConvertPPTFile(): try call ExportPPTFile() for slides range: '" & nRangeFirst & "-" & nRangeLast & "' )")
                    ' The range object is added to the presentation's PrintOptions.Ranges;
                    ' ExportAsFixedFormat needs such an object when the range type is
                    ' ppPrintSlideRange.
                    itfSRange = itfPresentation.PrintOptions.Ranges.Add(nRangeFirst, nRangeLast)
                    If Me.ExportPPTFile(itfPresentation, itfSRange) = True Then
                        bResult = True
                        ' Raising the counter here makes any later range's ExportPPTFile take a
                        ' unique name instead of overwriting.
                        m_ProcessedPagesCounter += (nRangeLast - nRangeFirst) + 1
                        Me.SpannedMsgToLog(" ConvertPPTFile(): ExportPPTFile() succeed")
                    Else
                        Me.SpannedMsgToLog(" ConvertPPTFile(): ExportPPTFile() failed")
                    End If
                Next
            Else
                Me.SpannedMsgToLog(" ConvertPPTFile(): Document converting failed! No page ranges to convert!")
            End If

        Catch ex As Exception
            bResult = False
            Me.SpannedMsgToLog(" ConvertPPTFile(): Document converting failed! Exception message = '" & ex.Message & "'.")
        End Try

        Return bResult
    End Function

    Private Function ExportPPTFile(ByRef itfPresentation As Object, ByRef slRrange As Object) As Boolean
        Const nDefPDFType As Integer = ppFixedFormatTypePDF
        Const nDefXPSType As Integer = ppFixedFormatTypeXPS
        Dim nOutputFileType As Integer
        Dim bPDFa As Boolean = False
        Dim bResult As Boolean = False
        Dim sOutputFilePath As String = m_sOutputFilePath


        ' "pdf/a" uses the PDF type plus bPDFa; a format matching none of these leaves
        ' nOutputFileType at 0.
        If m_sOutputFMT = "pdf" Then
            nOutputFileType = nDefPDFType

        ElseIf m_sOutputFMT = "pdf/a" Then
            nOutputFileType = nDefPDFType
            bPDFa = True

        ElseIf m_sOutputFMT = "xps" Then
            nOutputFileType = nDefXPSType
        End If

        ' Every range targets the same m_sOutputFilePath. Only the first range exported may
        ' overwrite it: later ranges, and all with overwriting off, go through CreateUnicueFileName.
        If m_bOwervriteExistingFile = False Or m_ProcessedPagesCounter > 0 Then
            sOutputFilePath = Me.CreateUnicueFileName(sOutputFilePath)
        End If

        Try
            ' Arguments are positional: frame slides 0, hidden slides included (-1), the slide
            ' range with ppPrintSlideRange, and bPDFa in the ISO 19005-1 slot.
            itfPresentation.ExportAsFixedFormat(sOutputFilePath, nOutputFileType, ppFixedFormatIntentPrint, 0, , , -1, slRrange, ppPrintSlideRange, , , , , , bPDFa, )
            bResult = True
        Catch ex As Exception
            Me.SpannedMsgToLog("  ExportPPTFile(): Document export attempt failed!' Exception message = '" & ex.Message & "'.")
            Return False
        End Try

        If bResult = True Then
            Me.SpannedMsgToLog("  ExportPPTFile(): Document is exported to '" & sOutputFilePath & "'.")
        Else
            Me.SpannedMsgToLog("  ExportPPTFile(): Document export attempt failed!'")
        End If

        Return bResult

    End Function

End Class
