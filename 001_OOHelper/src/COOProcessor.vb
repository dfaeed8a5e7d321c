''' <summary>
''' Prints a document or exports it to PDF by driving an office suite over COM, using positional
''' command-line arguments. OOHelperLoadCMD must run first. It fills the public fields and the
''' inherited action name that ProcessOOFile reads. ProcessOOFile gets a working path from
''' GetProcessableDocumentFile and starts the service manager and desktop. It loads that file hidden
''' and read-only, then hands the document to PrintOOFile or SaveAsPDF. Both build their UNO option
''' arrays with MakePropertyValue, and ReleaseCOMServer closes and releases the COM objects before
''' the working file is removed.
''' </summary>
Class COOProcessor
    Inherits CCommon

    Public m_sPrinterName As String ', -N m_sPrinterName
    Public m_nCopiesToPrint As Integer = 0 ', -C m_nCopiesToPrint
    Public m_bCollatePrintedCopies As Boolean ', -c (true | false)
    ''' <summary>
    ''' Filled from a single argument string; PrintOOFile reads each item's m_nFirst and m_nLast to
    ''' build the page list.
    ''' </summary>
    Public m_PagesRange As New CRangesCollection '-r "pageset filter"
    Public m_sOutputFMT As String ', -f "output format"
    Public m_sOutputFilePath As String ', -o "output file path"
    ''' <summary>
    ''' Parsed from an integer argument: "0" gives False and any other number gives True. It is sent
    ''' as the Overwrite store property.
    ''' </summary>
    Public m_bOwervriteExistingFile As Boolean = False ', -w int bool8 | 0(False)
    Public m_sOOFile As String

    'OOHlper -print -N m_sPrinterName  -c (true | false) -C m_nCopiesToPrint -r filter m_sFilename -l (true | false) -L m_sLogFilePath
    'OOHlper -convert -f m_sOutputFMT -o fm_sOutputFilePath -m sFileName -l (true | false) -L m_sLogFilePath

    Public Function OOHelperLoadCMD() As Boolean
        Dim bResult As Boolean = False

        ' Element 0 is the program path, so the action sits at index 1. The action's values start
        ' at index 2 and are read by position, not by flag.
        Dim sArg() As String = Environment.GetCommandLineArgs
        SetLogFilePath("no")

        If sArg.Length < 2 Then
            MsgToConsole("OOHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False ' Not enough quantity of arguments
        End If


        ' Lowercased before it is compared with the action constants.
        m_sHelperAction = sArg.GetValue(1).ToString.ToLower
        If m_sHelperAction = m_sPRINT Then

            ' Print needs eight elements: program path, action, file, printer, copies, collate,
            ' page range and log flag.
            Dim nMinArgumentsCount As Integer = 8
            If sArg.Length < nMinArgumentsCount Then
                MsgToConsole("OOHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & sArg.Length & " of " & nMinArgumentsCount & ".")
                Return False ' Not enough quantity of arguments
            End If

            m_sOOFile = CType(sArg.GetValue(2), String)
            m_sPrinterName = CType(sArg.GetValue(3), String)
            m_nCopiesToPrint = Convert.ToInt32(sArg.GetValue(4))
            ' Collate goes through an integer, so "1" becomes True and "0" becomes False. A
            ' non-numeric value throws here.
            m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(sArg.GetValue(5)))
            m_PagesRange.Add(CType(sArg.GetValue(6), String))
            SetLogFilePath(sArg.GetValue(7).ToString.ToLower)
            bResult = True
        ElseIf m_sHelperAction = m_sCONVERT Then
            ' Convert needs seven elements: program path, action, file, output format, output
            ' path, overwrite flag and log flag.
            Dim nMinArgumentsCount As Integer = 7
            If sArg.Length < nMinArgumentsCount Then
                MsgToConsole("OOHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & sArg.Length & " of " & nMinArgumentsCount & ".")
                Return False ' Not enough quantity of arguments
            End If
            m_sOOFile = CType(sArg.GetValue(2), String)
            ' Lowercased so that the "pdf" case in ProcessOOFile matches any casing.
            m_sOutputFMT = CType(sArg.GetValue(3).ToLower, String)
            m_sOutputFilePath = CType(sArg.GetValue(4), String)
            m_bOwervriteExistingFile = Convert.ToBoolean(Convert.ToInt32(sArg.GetValue(5)))
            SetLogFilePath(sArg.GetValue(6).ToString.ToLower)
            bResult = True
        End If

        SpannedMsgToLog("OOHelperLoadCMD() succeed.")
        Return bResult
    End Function

    'Create a com.sun.star.beans.PropertyValue struct and
    'fill it with the given data
    Public Function MakePropertyValue(ByVal cName As Object, ByVal uValue As Object, ByRef oSM As Object) As Object
        ' The struct comes from the COM bridge of the service manager passed in, which is the one
        ' ProcessOOFile created.
        Dim oPropertyValue As Object = oSM.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        oPropertyValue.Name = cName
        oPropertyValue.Value = uValue
        Return oPropertyValue
    End Function

    Private Function GetExporterName(ByRef sDocumentFile As String) As String
        ' Writer's filter is the default, so any extension not listed below, such as ".docx", is
        ' exported as a text document.
        Dim sExporter As String = "writer_pdf_Export"

        ' Example: "report.XLSX" gives ".xlsx", which selects calc_pdf_Export.
        Dim sExt As String = GetFileExt(sDocumentFile).ToLower 'DO IT CASE INSENSITIVE
        Select Case sExt
            Case ".ods", ".ots", ".xls", ".xlsx"
                sExporter = "calc_pdf_Export"
            Case ".odg", ".png", ".tif", ".tiff", ".jpg", ".wmf", ".emf", ".pcx", ".tga", ".bmp", ".gif", ".svg"
                sExporter = "draw_pdf_Export"
            Case ".odp", ".ppt", ".pptx", ".pps"
                sExporter = "impress_pdf_Export"
            Case ".odf"
                sExporter = "math_pdf_Export"
        End Select

        Return sExporter
    End Function


    Public Function SaveAsPDF(ByRef oSM As Object, ByRef oDoc As Object, ByRef sExporter As String) As Boolean
        Dim bResult As Boolean = False

        Dim oUri As Uri
        Dim aValue(0 To 1) As Object

        Try
            ' storeToURL needs a URL, so the absolute output path becomes a file URI. A relative
            ' path throws here, is caught, and the method returns False.
            oUri = New Uri(m_sOutputFilePath)
            aValue(0) = MakePropertyValue("FilterName", sExporter, oSM)
            aValue(1) = MakePropertyValue("Overwrite", m_bOwervriteExistingFile, oSM)

            SpannedMsgToLog("SaveAsPDF(): attempt to save file as '" & oUri.AbsoluteUri & "'")
            ' storeToURL writes an export with the chosen filter and does not rebind the loaded
            ' document to the new location.
            oDoc.storeToURL(oUri.AbsoluteUri, aValue)
            SpannedMsgToLog("SaveAsPDF(): storeToURL(...) succeed")
            bResult = True
        Catch ex As Exception
            SpannedMsgToLog("SaveAsPDF() failed! Exception message: '" & ex.Message & "'")
        End Try

        Return bResult
    End Function


    Public Function PrintOOFile(ByRef oSM As Object, ByRef oDoc As Object) As Boolean
        Dim bResult As Boolean = False

        'Preparing document to be printed
        Dim i As Integer
        Dim nPageRangesInCollection As Integer = m_PagesRange.GetItemsQuantity

        ' A count of zero passes this check; the loop then adds nothing and the page list stays
        ' empty.
        If nPageRangesInCollection < 0 Then
            SpannedMsgToLog(" PrintOOFile(): Document printing failed! No page ranges to print!")
            Return False
        End If


        ' Fixed upper bound used instead of the real page count. Open or oversized ends are
        ' clamped to it, and a range starting above it stops the loop.
        Dim nDocLastPageIndex As Integer = 99999
        Dim nLastPageIndex As Integer
        Dim nFirstPageIndex As Integer
        Dim sPageList As String = "" 'These pages should be kept in mind as document pages "counted from 0" ! ! !

        For i = 0 To nPageRangesInCollection - 1
            nFirstPageIndex = CMath.Maximum(0, m_PagesRange.GeItem(i).m_nFirst)
            nLastPageIndex = m_PagesRange.GeItem(i).m_nLast

            If nFirstPageIndex > nDocLastPageIndex Then
                SpannedMsgToLog(" PrintOOFile(): Pages range '" & nFirstPageIndex & "-" & nLastPageIndex & "' is out of the document!")
                ' Ranges already appended stay in the list, and later ranges are dropped.
                Exit For
            End If

            ' Example: first -3 and last -1 become "0-99999", while first 4 and last 4 become just
            ' "4".
            If (nLastPageIndex < 0) Or (nLastPageIndex > nDocLastPageIndex) Then
                nLastPageIndex = nDocLastPageIndex
            End If

            ' Parts are joined with commas, so ranges 0-0 and 3-5 give "0,3-5".
            If sPageList.Length <> 0 Then sPageList += ","
            If nFirstPageIndex = nLastPageIndex Then
                ' First page == Last page in current range
                sPageList &= nFirstPageIndex
            Else
                sPageList += nFirstPageIndex & "-" & nLastPageIndex
            End If
        Next i

        'Preparing printer
        Try
            Dim aPrinterName(0 To 0) As Object
            aPrinterName(0) = MakePropertyValue("Name", m_sPrinterName, oSM)
            ' The printer is chosen by name on the document before Print, so the options below go
            ' to that printer.
            oDoc.setPrinter(aPrinterName)

            'Printing file
            Dim aPrintOptions(0 To 3) As Object
            ' Wait makes Print synchronous, so ReleaseCOMServer does not close the document while
            ' the job is still being produced.
            aPrintOptions(0) = MakePropertyValue("Wait", True, oSM)
            aPrintOptions(1) = MakePropertyValue("CopyCount", m_nCopiesToPrint, oSM)
            aPrintOptions(2) = MakePropertyValue("Collate", m_bCollatePrintedCopies, oSM)
            aPrintOptions(3) = MakePropertyValue("Pages", sPageList, oSM)
            SpannedMsgToLog("PrintOOFile(): attempt to print document on '" & m_sPrinterName & "'")
            oDoc.Print(aPrintOptions)

            bResult = True

            SpannedMsgToLog("PrintOOFile(): Print(...) method succeed.")
        Catch ex As Exception
            SpannedMsgToLog("PrintOOFile() failed! Exception message: '" & ex.Message & "'")
        End Try

        Return bResult
    End Function

    Public Sub ReleaseCOMServer(ByRef oDoc As Object, ByRef oDesk As Object, ByRef oSM As Object)
        ' Each object is released in its own Try, so a failure on the document still lets the
        ' desktop and manager go. IsComObject is False for Nothing, so half-built connections from
        ' ProcessOOFile's Catch pass through.
        Try
            If IsComObject(oDoc) Then
                oDoc.Close(False)
                'There are two types of documents in UNO: The real document you work with and a UI representation
                'of the document, which contains its current view.
                FinalReleaseComObject(oDoc)
            End If
        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServer() is unable to close oDoc. Exception message: '" & ex.Message & "'")
        End Try

        Try
            If IsComObject(oDesk) Then
                oDesk.terminate ' Not sure this really requires, shutdown completes after closing each components
                FinalReleaseComObject(oDesk)
            End If
        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServer() is unable to close oDesk. Exception message: '" & ex.Message & "'")
        End Try

        Try
            If IsComObject(oSM) Then FinalReleaseComObject(oSM)
            ' Forcing a collection and waiting for finalizers lets any remaining COM wrappers be
            ' cleaned up before the helper exits.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServer() is unable to close oSM. Exception message: '" & ex.Message & "'")
        End Try
    End Sub

    Public Function ProcessOOFile() As Boolean
        Dim bResult As Boolean = False

        SpannedMsgToLog("ProcessOOFile(): Attempt to process document file '" & m_sOOFile & "'.")
        ' Once the original exists, the working path from GetProcessableDocumentFile is the one
        ' loaded, and it is passed to RemoveFile on every return that follows.
        If Not IsFileExists(m_sOOFile) Then
            SpannedMsgToLog("ProcessOOFile(): Unable to find file '" & m_sOOFile & "'.")
            Return False
        End If

        Dim sOOFile As String = GetProcessableDocumentFile(m_sOOFile, "OOHelper")
        If Not CanReadTheFile(sOOFile) Then
            SpannedMsgToLog("ProcessOOFile(): Unable to read from file '" & sOOFile & "'.")
            RemoveFile(sOOFile)
            Return False
        End If
        Dim oUri As New Uri(sOOFile)

        'Init office com server access
        Dim oSM, oDesk, oDoc As Object
        oSM = Nothing : oDesk = Nothing : oDoc = Nothing

        Try
            ' The service manager is the COM entry point, and the desktop created from it is what
            ' loads documents.
            oSM = CreateObject("com.sun.star.ServiceManager")
            oDesk = oSM.createInstance("com.sun.star.frame.Desktop")

            Dim aDocProperty(0 To 1) As Object
            ' ReadOnly and Hidden load the file without edit rights and without a visible window.
            ' "_blank" below asks for a new frame.
            aDocProperty(0) = MakePropertyValue("ReadOnly", True, oSM)
            aDocProperty(1) = MakePropertyValue("Hidden", True, oSM) 'Maybe yep AKA "Background attribute for the document". See documentation.

            SpannedMsgToLog("ProcessOOFile(): attempt to load file '" & sOOFile & "'")
            oDoc = oDesk.loadComponentFromURL(oUri.AbsoluteUri, "_blank", 0, aDocProperty)
            SpannedMsgToLog("ProcessOOFile(): loadComponentFromURL(...) succeed.")
        Catch ex As Exception
            SpannedMsgToLog("ProcessOOFile() is unable to create COM server connection. Exception message: '" & ex.Message & "'")
            'In already begun server connection
            ReleaseCOMServer(oDoc, oDesk, oSM)
            RemoveFile(sOOFile)
            Return False
        End Try

        ' An unknown action or output format leaves the result False, but the server is still
        ' released and the working file removed.
        If m_sHelperAction = m_sPRINT Then
            bResult = PrintOOFile(oSM, oDoc)
        ElseIf m_sHelperAction = m_sCONVERT Then
            Select Case m_sOutputFMT.ToLower
                Case "pdf"
                    ' The exporter is chosen by the extension of the file actually loaded.
                    bResult = SaveAsPDF(oSM, oDoc, GetExporterName(sOOFile))
                Case Else
                    SpannedMsgToLog("SaveAsPDF() failed! Unknow output file format: '" & m_sOutputFMT & "'")
            End Select
        Else
            SpannedMsgToLog("ProcessOOFile() error: Invalid action name: '" & m_sHelperAction & "'!")
        End If

        ReleaseCOMServer(oDoc, oDesk, oSM)
        RemoveFile(sOOFile)
        Return bResult
    End Function

End Class
