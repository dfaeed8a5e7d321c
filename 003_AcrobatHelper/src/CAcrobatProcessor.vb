' Reads print settings from the command line, opens the named PDF through Acrobat's COM automation
' and prints it with the document's JavaScript print parameters. AcrobatHelperLoadCMD must run
' first: it fills the public fields that ProcessAcrobatFile, PrintAcrobatFile and PrintTheDocument
' read. ProcessAcrobatFile creates the application and AVDoc objects, opens the path returned by
' GetProcessableDocumentFile and hands the document to PrintAcrobatFile. PrintAcrobatFile sets
' printer, layout and flag options, then PrintTheDocument prints each page range. On every exit
' after opening, the document is released before the server object, and the processed file is
' removed last.
Imports Microsoft.VisualBasic.FileIO.FileSystem

Class CAcrobatProcessor
    Inherits CCommon
    ''' <summary>
    ''' These numbers are assigned straight to pageHandling, so tileAll is 3 and tileLarge is 4, not
    ''' in declaration order.
    ''' </summary>
    Public Enum PagesHandling 'Unattended Printing
        none = 0
        fit = 1
        shrink = 2
        tileLarge = 4
        tileAll = 3
        nUp = 5
        booklet = 6
    End Enum
    Public m_sPrinterName As String
    ''' <summary>
    ''' A value below 1 makes PrintAcrobatFile return False without printing, so the command-line
    ''' value must be at least 1.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Boolean
    Public m_bPrintAsImage As Boolean
    Public m_nBitmapDPI As Integer = 300
    Public m_nPagesHandling As PagesHandling = PagesHandling.shrink
    Public m_bCenterPages As Boolean = True
    Public m_bAutorotatePages As Boolean = True
    Public m_bChooseTrayBySize As Boolean = True
    Public m_sPDFFile As String
    ''' <summary>
    ''' Each item has m_nFirst and m_nLast page numbers, which PrintTheDocument clamps to the
    ''' document's page count.
    ''' </summary>
    Public m_PagesRange As New CRangesCollection
    '---------------------------------------------------------------------------------------------------
    Public Function AcrobatHelperLoadCMD() As Boolean
        AcrobatHelperLoadCMD = False
        Dim sArguments() As String = Environment.GetCommandLineArgs()
        ' Sets logging to "no" before any argument is read; the last print argument replaces it.
        SetLogFilePath("no")
        If sArguments.Length < 2 Then
            MsgToConsole("AcrobatHelperLoadCMD(): Not enough quantity of arguments error!")
            Exit Function
        End If
        m_sHelperAction = sArguments.GetValue(1).ToString.ToLower
        If m_sHelperAction = m_sPRINT Then
            ' Index 0 is the executable path and index 1 the action, so print parameters occupy
            ' indices 2 through 13.
            Dim nMinArgumentsCounter As Integer = 14 ' default qty is 14 arguments
            If sArguments.Length < nMinArgumentsCounter Then
                MsgToConsole("AcrobatHelperLoadCMD(): Not enough quantity of arguments error! " &
                                     "Recieved only " & sArguments.Length & " of " & nMinArgumentsCounter & ".")
                Exit Function
            End If
            m_sPDFFile = sArguments.GetValue(2) ' File path
            m_sPrinterName = sArguments.GetValue(3) ' Printer name
            m_nCopiesToPrint = Convert.ToInt32(sArguments.GetValue(4)) ' Copies to print
            ' Flags arrive as integers, and any nonzero value becomes True.
            m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(sArguments.GetValue(5))) ' Collate
            m_bPrintAsImage = Convert.ToBoolean(Convert.ToInt32(sArguments.GetValue(6))) ' Print as image
            m_nBitmapDPI = Convert.ToInt32(sArguments.GetValue(7)) ' DPI
            ' The argument is a 1-based position in the Choose list, not an enum value; for
            ' example "5" selects tileAll, whose value is 3.
            m_nPagesHandling = Choose(Convert.ToInt32(sArguments.GetValue(8)), PagesHandling.none, PagesHandling.fit, PagesHandling.shrink, PagesHandling.tileLarge, PagesHandling.tileAll, PagesHandling.nUp, PagesHandling.booklet) ' Pages handling ( 1 - none,  2 - fit,  3 - shrink,   4 - tileLarge,  5 - tileAll,  6 - nUp,  7 - booklet )
            m_bCenterPages = Convert.ToBoolean(Convert.ToInt32(sArguments.GetValue(9))) ' Center pages
            m_bAutorotatePages = Convert.ToBoolean(Convert.ToInt32(sArguments.GetValue(10))) ' Autorotate pages
            m_bChooseTrayBySize = Convert.ToBoolean(Convert.ToInt32(sArguments.GetValue(11))) ' Choose tray by PDF pages size
            ' The whole range argument goes to the collection as a single string.
            m_PagesRange.Add(sArguments.GetValue(12)) ' range
            SetLogFilePath(sArguments.GetValue(13).ToString.ToLower)
            AcrobatHelperLoadCMD = True
        End If
        ' Reached for every action, but the return stays False unless the print branch completed.
        SpannedMsgToLog("AcrobatHelperLoadCMD() succeed.")
    End Function
    '---------------------------------------------------------------------------------------------------
    Public Function AcrobatQuit(ByVal x As Object) As Boolean
        ' Late-bound Exit call on whatever object it is given; it is registered as the quit
        ' callback at the GetCOMServerObject call.
        x.Exit()
        SpannedMsgToLog("AcrobatQuit() function succeed.")
        AcrobatQuit = True
    End Function
    '---------------------------------------------------------------------------------------------------
    Public Function ProcessAcrobatFile() As Boolean
        Dim Acrobat As Object = Nothing
        Dim AVDocument As Object = Nothing
        ProcessAcrobatFile = False
        SpannedMsgToLog("ProcessAcrobatFile(): Attempt to process document file '" & m_sPDFFile & "'.")
        If Not IsFileExists(m_sPDFFile) Then
            ErrorMsgToLog("ProcessAcrobatFile(): Unable to find file '" & m_sPDFFile & "'.")
            Exit Function
        End If
        ' The returned path is passed to RemoveFile on every exit below, so processing works only
        ' on it and never removes m_sPDFFile.
        Dim sPDFFile = GetProcessableDocumentFile(m_sPDFFile, "AcrobatHelper")
        If Not CanReadTheFile(sPDFFile) Then
            ErrorMsgToLog("ProcessAcrobatFile(): Unable to read from file '" & sPDFFile & "'.")
            RemoveFile(sPDFFile)
            Exit Function
        End If
        Try
            Acrobat = GetCOMServerObject("AcroExch.App", AddressOf AcrobatQuit) '1. Create App Object
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): 'AcroExch.App' instance creation failed! Exception message: '" & ex.Message & "'.")
            RemoveFile(sPDFFile)
            Exit Function
        End Try
        Try
            ' The window is hidden only when a new server instance was created, so an already
            ' running Acrobat stays visible.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                Acrobat.Hide() 'hide second instance window
            End If
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): fail in changing application visibility. Exception message: '" & ex.Message & "'.")
        End Try
        Try
            SpannedMsgToLog("ProcessAcrobatFile(): Attempt to CreateObject('AcroExch.AVDoc')")
            AVDocument = CreateObject("AcroExch.AVDoc") '2. Create AVDoc Object
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): fail in CreateObject('AcroExch.AVDoc'). Exception message: '" & ex.Message & "'.")
            ' Release order matches the later exits: documents first, then the server object, then
            ' the file.
            ReleaseCOMServerObject()
            RemoveFile(sPDFFile)
            Exit Function
        End Try
        Try               '3. Load up the current file
            SpannedMsgToLog("ProcessAcrobatFile(): Attempt to open file '" & sPDFFile & "'.")
            ' A False result is turned into an exception so it gets the same cleanup as a thrown
            ' error.
            If AVDocument.Open(sPDFFile, "") = False Then
                Throw New Exception("AVDocument.Open('" & sPDFFile & "') failed!")
            End If
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): '" & sPDFFile & "' file loading failed! Exception message: '" & ex.Message & "'.")
            FinalReleaseComObject(AVDocument)
            ReleaseCOMServerObject()
            RemoveFile(sPDFFile)
            Exit Function
        End Try
        Try
            If IsComObject(AVDocument) Then
                SpannedMsgToLog("ProcessAcrobatFile(): Document is loaded: '" & sPDFFile & "'.")
                If m_sHelperAction = m_sPRINT Then
                    ' The function's result comes only from printing; closing and releasing below
                    ' do not change it.
                    ProcessAcrobatFile = PrintAcrobatFile(AVDocument)
                Else
                    ErrorMsgToLog("ProcessAcrobatFile() error: Invalid action name: '" & m_sHelperAction & "'!")
                End If
                AVDocument.Close(True) 'AVDocument.Close( no_prompt == true )
                FinalReleaseComObject(AVDocument)
            End If
        Catch ex As Exception
            ErrorMsgToLog("ProcessAcrobatFile(): failed attempt in accessing to Acrobat document! Exception message: '" & ex.Message & "'.")
        End Try
        ReleaseCOMServerObject()
        RemoveFile(sPDFFile)
    End Function
    '---------------------------------------------------------------------------------------------------
    Private Function PrintAcrobatFile(ByRef AVDocument As Object) As Boolean ' ref AVDoc
        'GetPDDoc -> PdDoc.GetNumPages -> GetJSObject -> JSObject.getPrintParams -> PrintParams
        Dim PDDoc As Object = Nothing
        Dim JSObject As Object = Nothing
        Dim PrintParams As Object = Nothing
        Dim nPagesQty As Integer = 0
        PrintAcrobatFile = False
        ' Checked before any COM call so an invalid copy count leaves the document untouched.
        If m_nCopiesToPrint < 1 Then
            ErrorMsgToLog(" PrintAcrobatFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Exit Function
        End If
        Try
            SpannedMsgToLog(" PrintAcrobatFile(): Attempt to call 'AVDocument.GetPDDoc()'")
            PDDoc = AVDocument.GetPDDoc() 'Retrieves an AcroPDDoc for the document in this Acrobat application viewing window.
        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): 'AVDocument.GetPDDoc()' call failed! Exception message: '" & ex.Message & "'.")
            Exit Function
        End Try
        Try
            nPagesQty = PDDoc.GetNumPages() 'Retrieves the number of pages in the document.
        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): 'PDDocument.GetNumPages()' call failed! Exception message: '" & ex.Message & "'.")
            Exit Function
        End Try
        Try
            SpannedMsgToLog(" PrintAcrobatFile(): Attempt to get access to JavaScript automation.")
            JSObject = PDDoc.GetJSObject() 'Retrieves an object that lets you access all of the JavaScript API methods available in Acrobat.
            PrintParams = JSObject.getPrintParams()
        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): Attempt to get access to JavaScript automation failed! Exception message: '" & ex.Message & "'.")
            Exit Function
        End Try
        Try
            SpannedMsgToLog(" PrintAcrobatFile(): Attempt to change printing preferences.")
            PrintParams.printerName = m_sPrinterName
            ' Silent interaction makes print() run without dialogs, as an unattended process
            ' requires.
            PrintParams.interactive = PrintParams.constants.interactionLevel.silent
            PrintParams.pageHandling = m_nPagesHandling
            If m_bPrintAsImage Then
                PrintParams.printAsImage = True
                PrintParams.bitmapDPI = m_nBitmapDPI
            Else
                PrintParams.printAsImage = False
            End If
            Dim flagValues = PrintParams.constants.flagValues
            ' flags is a bit mask, so each option sets or clears only its own bit and keeps the
            ' other bits from getPrintParams.
            If m_bCenterPages Then
                PrintParams.flags = PrintParams.flags And (Not flagValues.suppressCenter)
            Else
                PrintParams.flags = PrintParams.flags Or flagValues.suppressCenter
            End If
            If m_bAutorotatePages Then
                PrintParams.flags = PrintParams.flags And (Not flagValues.suppressRotate)
                PrintParams.nUpAutoRotate = True
            Else
                PrintParams.flags = PrintParams.flags Or flagValues.suppressRotate
                PrintParams.nUpAutoRotate = False
            End If
            ' With setPageSize set, the tray is chosen by page size; without it, that bit is
            ' cleared.
            If m_bChooseTrayBySize Then
                PrintParams.flags = PrintParams.flags Or flagValues.setPageSize
            Else
                PrintParams.flags = PrintParams.flags And (Not flagValues.setPageSize)
            End If
        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): Attempt to change printing preferences! Exception message: '" & ex.Message & "'.")
            Exit Function
        End Try
        ' Collated printing prints one copy of all ranges per pass, repeated m_nCopiesToPrint
        ' times; the result reflects the last pass only. Otherwise one pass asks for all copies
        ' through NumCopies.
        If m_bCollatePrintedCopies Then
            PrintParams.NumCopies = 1
            For i = 1 To m_nCopiesToPrint
                PrintAcrobatFile = PrintTheDocument(PrintParams, JSObject, nPagesQty)
            Next
        Else
            PrintParams.NumCopies = m_nCopiesToPrint
            PrintAcrobatFile = PrintTheDocument(PrintParams, JSObject, nPagesQty)
        End If
    End Function
    '---------------------------------------------------------------------------------------------------
    Public Function PrintTheDocument(ByRef pp As Object, ByRef jsObj As Object, ByVal nMaxPages As Integer) As Boolean
        PrintTheDocument = False
        Try
            ' With no ranges the loop never runs and the result stays False, so nothing prints.
            Dim nCount As Integer = m_PagesRange.GetItemsQuantity()
            If nCount > 0 Then
                Dim nMax As Integer = nMaxPages
                For i = 0 To nCount - 1
                    ' Start pages below 1 are raised to 1, and the end page is checked against the
                    ' document's page count.
                    Dim nFirstPage As Integer = CInt(CMath.Maximum(1, m_PagesRange.GeItem(i).m_nFirst))
                    Dim nLastPage As Integer = m_PagesRange.GeItem(i).m_nLast
                    ' A range starting past the last page ends the loop, so any later ranges are
                    ' skipped too.
                    If nFirstPage > nMax Then
                        SpannedMsgToLog(" PrintAcrobatFile(): Pages range '" & nFirstPage & "-" & nLastPage & "' is out of the document!")
                        Exit For
                    Else
                        ' A negative or too-large end means "to the last page"; for a 10-page
                        ' document, range 3 to -1 becomes pages 3-10.
                        If nLastPage < 0 Or nLastPage > nMax Then
                            nLastPage = nMax
                        End If
                        ' Print parameters use 0-based page indices, so pages 3-10 are sent as
                        ' 2-9.
                        pp.firstPage = nFirstPage - 1
                        pp.lastPage = nLastPage - 1
                        SpannedMsgToLog(" PrintAcrobatFile(): try call print()")
                        jsObj.print(pp)
                        SpannedMsgToLog(" PrintAcrobatFile(): print() succeed")
                        ' Adds pages times the copies this call prints, so range 3-5 with 2
                        ' copies adds 6.
                        m_ProcessedPagesCounter += (nLastPage - nFirstPage + 1) * pp.NumCopies
                        ' True once any range prints; an exception on a later range still returns
                        ' False.
                        PrintTheDocument = True
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorMsgToLog(" PrintAcrobatFile(): Attempt to call 'print()' failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try
    End Function
End Class
