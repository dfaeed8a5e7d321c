''' <summary>
''' Prints one PDF through PDFPlus COM automation by making the target printer the Windows default
''' for the duration of the print.
''' </summary>
Class CPDFProcessor : Inherits CCommon

#Region "Private Data Members Section"

    ''' <summary>
    ''' Passed to every PrintPagesSilent call together with the PostScript level below.
    ''' </summary>
    Private Const m_nBinaryOK As Integer = 1 'See AdobePDFGuide.pdf' page 41 i.g.
    Private Const m_nPSLevel As Integer = 2  '2 = PS level-2
    ''' <summary>
    ''' In seconds; multiplied by 1000 for Thread.Sleep, so each release blocks for 10 s.
    ''' </summary>
    Private Const m_nTimeForAppCloseWaiting As Integer = 10

#End Region

#Region "Public Data Members Section"


	Public m_sPrinterName As String ' comes as Printer Name
	Public m_nCopiesToPrint As Integer = 0  ' comes as printing quantity
    Public m_bCollatePrintedCopies As Boolean = True ' comes as boolean value
    ''' <summary>
    ''' Passed unchanged to PrintPagesSilent as its last argument.
    ''' </summary>
    Public m_nShrinkToFit As Integer = 1 ' comes as -1 or 0 or 1 value
    Public m_sDocFile As String 'comes as pure path to file
    Public m_PagesRange As CRangesCollection = New CRangesCollection

#End Region

#Region "Constructing|Destructing Section"


#End Region

#Region "Public Methods Section"

    ''' <summary>
    ''' Print expects 9 arguments: exe, action, file, printer, copies, collate, range, shrink, log
    ''' path. A non-numeric copies, collate or shrink value throws out of this function, since
    ''' nothing here catches it.
    ''' </summary>
    Public Function NuanceHelperLoadCMD() As Boolean
        Dim bRetValue As Boolean = False
        Dim sArgs() As String = System.Environment.GetCommandLineArgs()
        'To avoid a problem witch switched APP window:
        SetLogFilePath("no")

        If (sArgs.Length < 2) Then _
            MsgToConsole("NuanceHelperLoadCMD(): Not enough quantity of arguments error!") : Return False

        ' Lowercased, so the action is matched regardless of the case typed.
        m_sHelperAction = (sArgs.GetValue(1).ToString).ToLower()

        If (m_sHelperAction = m_sPRINT) Then

            Dim nMaxArgumentsQuantity As Integer = 9
            If (sArgs.Length < nMaxArgumentsQuantity) Then _
            MsgToConsole("NuanceHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & sArgs.Length & " of " & nMaxArgumentsQuantity & ".") : Return False

            m_sDocFile = sArgs.GetValue(2)
            m_sPrinterName = sArgs.GetValue(3)
            m_nCopiesToPrint = Convert.ToInt32(sArgs.GetValue(4))
            ' Parsed as an integer first, so "0" is False, any other number is True, and "true"
            ' throws.
            m_bCollatePrintedCopies = System.Convert.ToBoolean(Convert.ToInt32(sArgs.GetValue(5)))
            m_PagesRange.Add(sArgs.GetValue(6))
            m_nShrinkToFit = Convert.ToInt32(sArgs.GetValue(7))
            SetLogFilePath((sArgs.GetValue(8).ToString).ToLower())

            bRetValue = True

        End If '///' If (sArgs.GetValue(1) = m_sPRINT) Then

        SpannedMsgToLog("NuanceHelperLoadCMD() succeed.")
        Return bRetValue

    End Function 'NuanceHelperLoadCMD

    ''' <summary>
    ''' Late-bound call, so an object without Exit throws; ReleaseNuanceCOMServerObject catches it.
    ''' </summary>
    Public Function NuanceQuit(ByVal x As Object) As Boolean

        x.Exit()
        SpannedMsgToLog("NuanceQuit() function succeed.")

        Return True

    End Function 'NuanceQuit

    ''' <summary>
    ''' Order matters: quit the app, drop every RCW reference, collect, then wait for the process to
    ''' close. Any exception is only logged, never rethrown.
    ''' </summary>
    Public Sub ReleaseNuanceCOMServerObject(ByVal m_SrvObject As Object)
        Try
            'A COM object is a reference counted object, 
            'Every time another program connects to the COM object the internal reference count is incremented, 
            'It can be reduced in two ways:
            '-by calling FreeMyObject
            '-when the program that connected to the object closes.
            'When the reference count drops to 0 the COM object is released by its controlling system.

            'To determine if your m_Object reference is one of these objects, call IsComObject.
            If (Not IsComObject(m_SrvObject)) Then
                ' Only logged; the non-COM object still goes on to FinalReleaseComObject, which
                ' throws into the Catch below.
                SpannedMsgToLog("ReleaseNuanceCOMServerObject() failed: IsComObject(m_SrvObject) = False")
            End If

            NuanceQuit(m_SrvObject)
            FinalReleaseComObject(m_SrvObject)

            ' Collecting and waiting for finalizers releases RCWs left unreachable, such as the
            ' GetDDDoc result, so the app can really exit.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            'A feature of Windows and COM makes tracking down bugs even more difficult when working with Automation objects. 
            'When a client releases an object, it appears to have been released, but when the object's Quit method is called, it hangs. 
            'This could mean that COM connects the object across a thread boundary, which it does only if the object has been buffered subjectswitch 
            'because its instance data was left in an inconsistent state. Thus, when the client releases an object, it thinks it is released, but
            'the object is still unstable internally. 
            'Because COM waits for the thread to complete, releasing the object appears to hang.
            'There is no easy fix to this problem, except to remember to always test for stability in the client as well as the object.
            System.Threading.Thread.Sleep(m_nTimeForAppCloseWaiting * 1000)

        Catch currErr As Exception
            SpannedMsgToLog("ReleaseNuanceCOMServerObject(): failed! Exception message: '" & currErr.Message & "'.")
        End Try

    End Sub 'ReleaseNuanceCOMServerObject


    ''' <summary>
    ''' Works on a copy from GetProcessableDocumentFile; every exit after it is made removes that
    ''' copy.
    ''' </summary>
    Public Function ProcessPDFFile() As Boolean

        Dim bRetValue As Boolean = False
        Dim sProcessableFile As String
        SpannedMsgToLog("ProcessPDFFile(): Attempt to process document file '" & m_sDocFile & "'.")

        If (Not IsFileExists(m_sDocFile)) Then _
        SpannedMsgToLog("ProcessPDFFile(): Unable to find file '" & m_sDocFile & "'.") : Return False

        sProcessableFile = GetProcessableDocumentFile(m_sDocFile, "NuanceHelper")

        If (Not CanReadTheFile(sProcessableFile)) Then _
        SpannedMsgToLog("ProcessPDFFile(): Unable to read from file '" & sProcessableFile & "'.") : RemoveFile(sProcessableFile) : Return False

        Dim NuanceApp As PDFPlus.App
        Try
            NuanceApp = New PDFPlus.AppClass
        Catch currErr As Exception
            SpannedMsgToLog("ProcessPDFFile(): 'PDFPlus.App' instance creation failed! Exception message: '" & currErr.Message & "'.")
            RemoveFile(sProcessableFile)
            Return False
        End Try '///' Try 'PDFPlus.App' instance creation 

        Dim PDFDoc As PDFPlus.DVDoc
        Try
            SpannedMsgToLog("ProcessPDFFile(): Attempt to open file '" & sProcessableFile & "'.")
            PDFDoc = New PDFPlus.DVDoc
            PDFDoc.Open(sProcessableFile)
            NuanceApp.Hide()
        Catch currErr As Exception
            SpannedMsgToLog("ProcessPDFFile(): '" & sProcessableFile & "' file loading failed! Exception message: '" & currErr.Message & "'.")
            If Not IsNothing(PDFDoc) Then FinalReleaseComObject(PDFDoc)
            ReleaseNuanceCOMServerObject(NuanceApp)
            RemoveFile(sProcessableFile)
            Return False
        End Try '///' Try to open file

        Try
            ' PrintPDFFile runs only when the document is a live COM object; otherwise the result
            ' stays False.
            If (IsComObject(PDFDoc)) Then
                SpannedMsgToLog("ProcessPDFFile(): Document is loaded: '" & sProcessableFile & "'.")

                'make the PDF write:
                bRetValue = PrintPDFFile(PDFDoc)
            End If '///' If (Runtime.InteropServices.Marshal.IsComObject(PDFDoc)) Then
        Catch currErr As Exception
            SpannedMsgToLog("ProcessPDFFile(): failed attempt in accessing to Word document! Exception message: '" & currErr.Message & "'.")
        End Try

        'Close document:
        Try
            SpannedMsgToLog("ProcessPDFFile(): try close PDF document.")
            PDFDoc.Close(-1)
            ' The document is released before the app, so the app is not left holding an open
            ' document while it quits.
            FinalReleaseComObject(PDFDoc)
        Catch currErr As Exception
            SpannedMsgToLog("ProcessPDFFile(): Word document closing failed! Exception message: '" & currErr.Message & "'.")
        End Try

        ReleaseNuanceCOMServerObject(NuanceApp)
        ' Removed only after the app has quit and the wait has passed, when it should no longer
        ' hold the file open.
        RemoveFile(sProcessableFile)
        Return bRetValue

    End Function 'ProcessPDFFile()

#End Region

#Region "Private Methods Section"

    ''' <summary>
    ''' PrintPagesSilent takes no printer name, so the target is chosen by switching the Windows
    ''' default and restoring it afterwards. Fewer than one copy returns before the default is
    ''' touched.
    ''' </summary>
    Private Function PrintPDFFile(ByRef NuanceDoc As Object) As Boolean

        Dim bRetValue As Boolean = False
        If (m_nCopiesToPrint < 1) Then _
        SpannedMsgToLog(" PrintPDFFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint) : Return bRetValue

        Dim sDefaultPrinterBackup As String = ""
        Dim nFromPage As Integer
        Dim nToPage As Integer
        Dim nRangesQuantity As Integer
        Dim nRangeIndex As Integer
        Dim nCopyNumber As Integer
        Dim nPageNoCounter As Integer
        Dim DefaultPrinter As CPrinterInfo

        Try

            'Get default printer name:
            DefaultPrinter = New CPrinterInfo
            sDefaultPrinterBackup = DefaultPrinter.GetDefaultPrinterName()

            'Set required printer as default one:
            If (Not DefaultPrinter.SetDefaultPrinter(m_sPrinterName)) Then 'u can try also changing the printer during action PS() on end to spec param
                SpannedMsgToLog(" PrintPDFFile(): unable to change default printer to '" & m_sPrinterName & "'")
                Return False
            End If '///' If (Not QuickSetDefaultPrinter(m_sPrinterName)) Then

            'Process all the ranges declared in collection:
            nRangesQuantity = m_PagesRange.GetItemsQuantity()

            ' With no ranges nothing prints, yet the default is restored and True returned.
            If (nRangesQuantity > 0) Then

                Dim nPageCount As Object
                nPageCount = NuanceDoc.GetDDDoc.GetNumPages()
                ' Collated: each copy sends every range as one job. With ranges 1-2 and 5 and 2
                ' copies, the jobs are 1-2, 5, 1-2, 5.
                If (m_bCollatePrintedCopies) Then

                    'print from ranges first, and for required time:
                    For nCopyNumber = 1 To m_nCopiesToPrint
                        'process only for one copy  for each range:
                        For nRangeIndex = 0 To nRangesQuantity - 1 Step 1
                            ' Ranges are 1-based; range 3-5 becomes pages 2..4, and a first page
                            ' below 1 is clamped to page 1.
                            nFromPage = CMath.Maximum(1, m_PagesRange.GeItem(nRangeIndex).m_nFirst) - 1 '0-based page numbers
                            nToPage = m_PagesRange.GeItem(nRangeIndex).m_nLast - 1

                            ' Exit For leaves the whole range loop, so later ranges in this copy
                            ' are skipped too.
                            If (nFromPage >= nPageCount) Then
                                SpannedMsgToLog(" PrintPDFFile(): Pages range '" & nFromPage & "-" & nToPage & "' is out of the document!")
                                Exit For '/leave the loop for particular range
                            End If '///' If (nFromPage >= nPageCount) Then

                            ' A last page of 0 or less, or past the end, means print through the
                            ' last page.
                            If (nToPage < 0 Or nToPage > nPageCount - 1) Then _
                               nToPage = (nPageCount - 1) '/all document

                            SpannedMsgToLog(" PrintPDFFile(): attempt to call PrintPagesSilent(" & nFromPage & ", " & nToPage & ", " & m_nPSLevel & ", " & m_nBinaryOK & ", " & m_nShrinkToFit & " )")
                            NuanceDoc.PrintPagesSilent(nFromPage, nToPage, m_nPSLevel, m_nBinaryOK, m_nShrinkToFit)
                            ' Counts pages sent, not copies; pages 2..4 add 3.
                            m_ProcessedPagesCounter = m_ProcessedPagesCounter + (nToPage - nFromPage + 1)
                        Next nRangeIndex '/from range to the next one

                    Next nCopyNumber '/for each copy to be printed
                Else

                    ' Uncollated: one single-page job per page, each page repeated per copy
                    ' before the next page. Range 1-2 with 2 copies gives pages 1, 1, 2, 2 as
                    ' four jobs.
                    For nRangeIndex = 0 To nRangesQuantity - 1 Step 1
                        nFromPage = CMath.Maximum(1, m_PagesRange.GeItem(nRangeIndex).m_nFirst) - 1 '0-based page numbers
                        nToPage = m_PagesRange.GeItem(nRangeIndex).m_nLast - 1

                        If (nFromPage >= nPageCount) Then
                            SpannedMsgToLog(" PrintPDFFile(): Pages range '" & nFromPage & "-" & nToPage & "' is out of the document!")
                            Exit For '/leave the loop for particular range
                        End If '///' If (nFromPage >= nPageCount) Then

                        If (nToPage < 0 Or nToPage > nPageCount - 1) Then _
                            nToPage = (nPageCount - 1) '/all document

                        'Just process all pages only once, no copies enbled by app here:
                        For nPageNoCounter = nFromPage To nToPage Step 1
                            For nCopyNumber = 1 To m_nCopiesToPrint
                                SpannedMsgToLog(" PrintPDFFile(): attempt to call PrintPagesSilent(" & nPageNoCounter & ", " & nPageNoCounter & ", " & m_nPSLevel & ", " & m_nBinaryOK & ", " & m_nShrinkToFit & " )")
                                NuanceDoc.PrintPagesSilent(nPageNoCounter, nPageNoCounter, m_nPSLevel, m_nBinaryOK, m_nShrinkToFit)
                                m_ProcessedPagesCounter = m_ProcessedPagesCounter + 1
                            Next nCopyNumber
                        Next nPageNoCounter
                    Next nRangeIndex

                End If '///' If (m_bCollatePrintedCopies) Then

            End If '///' Process all the ranges

            'Return the default printer:
            DefaultPrinter.SetDefaultPrinter(sDefaultPrinterBackup)

            bRetValue = True

        Catch currErr As Exception
            SpannedMsgToLog(" PrintPDFFile() failed. Exception message: '" & currErr.Message & "'")
            'Return the default printer:
            If Not IsNothing(DefaultPrinter) Then DefaultPrinter.SetDefaultPrinter(sDefaultPrinterBackup)
            Return False
        End Try '///' to operate process with Word doc

        Return bRetValue

    End Function 'PrintPDFFile


#End Region

#Region "Operators Methods Section"


#End Region

End Class 'CPDFProcessor
