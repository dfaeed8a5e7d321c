Partial Friend Class CWordProcessor

    ''' <summary>
    ''' With bOpenWithRepairing True, OpenNoRepairDialog with OpenAndRepair is tried first and Open()
    ''' is the fallback. On return the flag is True only if the repairing open succeeded. A False
    ''' return means no usable document. Fields are updated (-updatefields) and comments hidden
    ''' (-skipcomments) on the opened document.
    ''' </summary>
    Public Function OpenWordFile(ByRef WordApp As Object, ByVal sProcessableDocument As String, ByVal sPassword As String, ByRef WordDoc As Object, ByRef bOpenWithRepairing As Boolean) As Boolean
        Try
            If Not bOpenWithRepairing Then
                Throw New System.Exception("OpenWordFile(): Go use Open() instead of OpenNoRepairDialog()!")
            End If
            Call SpannedMsgToLog("OpenWordFile(): Attempt to open file '" & sProcessableDocument & "'.")

            ' Read-only, hidden, not added to recent files, with OpenAndRepair on and no encoding
            ' dialog to block an unattended run.
            WordDoc = WordApp.Documents.OpenNoRepairDialog(sProcessableDocument, False, True, False, sPassword, , , , , , , False, True, , True, )

            Call SpannedMsgToLog("OpenWordFile(): OpenNoRepairDialog() succeed!")
        Catch ex As Exception
            bOpenWithRepairing = False
            Try
                Call SpannedMsgToLog("OpenWordFile(): OpenNoRepairDialog() is not used: '" & ex.Message & "'. Try use Open() method.")
                WordDoc = WordApp.Documents.Open(sProcessableDocument, , 1, , sPassword)

                Call SpannedMsgToLog("OpenWordFile(): Open() succeed!")
            Catch ex2 As Exception
                Call ErrorMsgToLog("OpenWordFile(): '" & sProcessableDocument & "' file loading failed! Exception message: '" & ex2.Message & "'.")
                Return False
            End Try
        End Try

        Try
            If Not IsComObject(WordDoc) Then
                Throw New System.Exception("WordDoc is not a COM object!")
            End If
            Call SpannedMsgToLog("OpenWordFile(): Document is loaded: '" & sProcessableDocument & "'.")

            Dim Version As Object
            Dim nTryCount As Integer = 1
            ' Activation is retried with a 2000 ms pause after each failure; the 65th failure
            ' closes the document and gives up.
            Do Until ActivateDOC(WordDoc)

                If nTryCount > 64 Then
                    Try
                        WordDoc.Saved = True
                        WordDoc.Close(wdDoNotSaveChanges)
                        FinalReleaseComObject(WordDoc)
                    Catch ex As Exception
                        Call ErrorMsgToLog("OpenWordFile(): failed attempt in skiping Word document activation! Exception message: '" & ex.Message & "'.")
                    End Try

                    Throw New System.Exception("Quantity of failed attemts of the document activations is " & nTryCount)
                End If

                ' Touches the application between the attempts.
                Version = WordApp.Version

                System.Threading.Thread.Sleep(2000)
                nTryCount += 1
            Loop

        Catch ex As Exception
            Call ErrorMsgToLog("OpenWordFile(): failed attempt in accessing to Word document! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        Try
            ' Failures here are only logged, and the open still counts as successful.
            WordApp.ActiveWindow.Visible = False
            WordDoc.ShowGrammaticalErrors = False
            WordDoc.ShowSpellingErrors = False
            If Me.m_bUpdateFields Then
                Call SpannedMsgToLog("OpenWordFile(): Attempt to update the document fields.")
                WordDoc.Fields.Update()
            End If
            If Me.m_bSkipComments Then
                WordDoc.ActiveWindow.View.ShowComments = False
            End If
            ' Marked as saved, so Word closes it without asking.
            WordDoc.Saved = True
        Catch ex1 As Exception
            Call ErrorMsgToLog("OpenWordFile(): failed attempt in changing Word document features! Exception message: '" & ex1.Message & "'.")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Prints the page ranges on m_sPrinterName in one PrintOut call, in m_nPageOrientation unless
    ''' that is PrinterDefault, zoomed to the printer's paper when m_bFitPagesToPrinterPageSize. Adds
    ''' the pages printed times the copies to m_ProcessedPagesCounter.
    ''' </summary>
    Private Function PrintWordFile(ByRef WordDoc As Object) As Boolean

        ' Copies below 1 are rejected before the printer is touched.
        If Me.m_nCopiesToPrint < 1 Then
            Call ErrorMsgToLog(" PrintWordFile() failed: m_nCopiesToPrint = " & Me.m_nCopiesToPrint)
            Return False
        End If

        Dim twipsPaperWidth As Integer = 0
        Dim twipsPaperHeight As Integer = 0

        Try
            ' ActivePrinter is set on the Word application, so it applies to the whole instance.
            WordDoc.Application.ActivePrinter = Me.m_sPrinterName
            Call SpannedMsgToLog(" PrintWordFile(): New ActivePrinter value is: '" & WordDoc.Application.ActivePrinter & "'.")
        Catch pEx1 As Exception
            Call ErrorMsgToLog(" PrintWordFile(): ActivePrinter value changing failed! Exception message = '" & pEx1.Message & "'.")
            Return False
        End Try

        Try
            If Me.m_bFitPagesToPrinterPageSize Then
                Dim printInfo As New CPrinterInfo
                ' The printer's paper size in twips, for the PrintOut zoom arguments.
                twipsPaperWidth = printInfo.InchesToTwips(printInfo.GetSelectedPaperWidth(Me.m_sPrinterName))
                twipsPaperHeight = printInfo.InchesToTwips(printInfo.GetSelectedPaperHeight(Me.m_sPrinterName))
                Call SpannedMsgToLog(" PrintWordFile(): twipsPaperWidth = " & twipsPaperWidth & ", twipsPaperHeight = " & twipsPaperHeight)
            End If
        Catch pEx2 As Exception
            Call ErrorMsgToLog(" PrintWordFile(): Twips page size request failed! Exception message = '" & pEx2.Message & "'.")
            Return False
        End Try

        Try
            Dim iItemsQ As Integer = m_PagesRange.GetItemsQuantity
            If iItemsQ <= 0 Then
                Call ErrorMsgToLog(" PrintWordFile(): Document printing failed! No page ranges to print!")
                Return False
            End If

            Select Case Me.m_nPageOrientation
                Case EPageOrientation.Portright
                    WordDoc.PageSetup.Orientation = wdOrientPortrait
                Case EPageOrientation.Landscape
                    WordDoc.PageSetup.Orientation = wdOrientLandscape
            End Select

            Dim nWDPrint As Integer = wdPrintRangeOfPages
            Dim sPages As String = ""
            Dim objPages As Object = WordDoc.ComputeStatistics(wdStatisticPages)
            Dim iI As Integer
            For iI = 0 To iItemsQ - 1
                Dim objRange As CWordRange = m_PagesRange.GeItem(iI)
                Dim sPrintEnd As String = objRange.m_sLast
                ' An open end ("-1") runs to the last page.
                If CInt(sPrintEnd) < 0 Then sPrintEnd = CWordRange.MAXVALUE.ToString

                ' Ranges are joined as Word page text, for example "1-3,5,7-999999".
                If sPages.Length <> 0 Then sPages &= ","
                If objRange.m_sFirst = sPrintEnd Then
                    sPages &= objRange.m_sFirst
                Else
                    sPages &= objRange.m_sFirst & "-" & sPrintEnd
                End If

                ' "all" (0 to the open end) prints the whole document.
                If CInt(objRange.m_sFirst) = 0 And CInt(objRange.m_sLast) < 0 Then
                    nWDPrint = wdPrintAllDocument
                End If

                ' The document's pages in the range, times the copies.
                Dim objDocRange As CWordRange = objRange.IntersectionWith(New CWordRange("1", objPages))
                If Not IsNothing(objDocRange) Then
                    m_ProcessedPagesCounter += objDocRange.Length() * Me.m_nCopiesToPrint
                End If
            Next

            Call SpannedMsgToLog(" PrintWordFile(): try call PrintOut( False, , " & nWDPrint & ", , , , , " & Me.m_nCopiesToPrint & ", '" & sPages & "', , , " & Me.m_bCollatePrintedCopies & ", , , , 1, 1, " & twipsPaperWidth & ", " & twipsPaperHeight & " )")

            ' Background False: the call returns only after printing is handed off. The paper width
            ' and height (zoom 1 by 1) are given only to fit the pages to the printer's paper.
            If Me.m_bFitPagesToPrinterPageSize Then
                WordDoc.PrintOut(False, , nWDPrint, , , , , Me.m_nCopiesToPrint, sPages, , , Me.m_bCollatePrintedCopies, , , , 1, 1, twipsPaperWidth, twipsPaperHeight)
            Else
                WordDoc.PrintOut(False, , nWDPrint, , , , , Me.m_nCopiesToPrint, sPages, , , Me.m_bCollatePrintedCopies)
            End If
            Call SpannedMsgToLog(" PrintWordFile(): PrintOut succeed")
            Return True

        Catch ex As Exception
            Call ErrorMsgToLog(" PrintWordFile(): Document printing failed! Exception message = '" & ex.Message & "'.")
        End Try

        Return False
    End Function

End Class
