''' <summary>
''' Printing and the export of one slide range, for ProcessPPTFile and ConvertPPTFile.
''' </summary>
Partial Class CPPTProcessor

    ''' <summary>
    ''' Prints each requested range on m_sPrinterName with the chosen copies, collate flag and
    ''' output type. A range starting past the last slide ends the loop, so later ranges are
    ''' skipped too. The result is False if any PrintOut failed.
    ''' </summary>
    Private Function PrintPPTFile(ByRef itfPresentation As Object) As Boolean
        PrintPPTFile = False

        ' A copy count below 1 is rejected before any print option is changed.
        If m_nCopiesToPrint < 1 Then
            SpannedMsgToLog(" PrintPPTFile() failed: m_nCopiesToPrint = " & CStr(m_nCopiesToPrint))
            Exit Function
        End If

        Try
            Dim ppPrintOptions As Object = itfPresentation.PrintOptions
            ' Background printing is off, so PrintOut is not left running while the presentation
            ' is closed and released.
            ppPrintOptions.PrintInBackground = False
            ppPrintOptions.NumberOfCopies = m_nCopiesToPrint
            ppPrintOptions.Collate = m_bCollatePrintedCopies
            ppPrintOptions.OutputType = m_nPrintOutType
            ppPrintOptions.RangeType = ppPrintAll
            SpannedMsgToLog(" PrintPPTFile(): Document settings are changed, output type " & CStr(CInt(m_nPrintOutType)) & ".")
        Catch e As Exception
            SpannedMsgToLog(" PrintPPTFile(): Document settings changing failed! Exception message = '" & e.Message & "'.")
            Exit Function
        End Try

        Try
            itfPresentation.PrintOptions.ActivePrinter = m_sPrinterName
            SpannedMsgToLog(" PrintPPTFile(): ActivePrinter value is changed to '" & m_sPrinterName & "'.")
        Catch e As Exception
            SpannedMsgToLog(" PrintPPTFile(): ActivePrinter value changing failed! Exception message = '" & e.Message & "'.")
            Exit Function
        End Try

        Try
            Dim nFirst As Integer
            Dim nLast As Integer

            Dim nRangesQuantity As Integer = m_SlidesRange.GetItemsQuantity()
            '---------------------------------------------
            If nRangesQuantity > 0 Then
                Dim nPresentationSlidesQuantity As Integer = CInt(itfPresentation.Slides.Count)
                For n As Integer = 0 To nRangesQuantity - 1
                    '-------------------------------------------
                    nFirst = CInt(CMath.Maximum(1, m_SlidesRange.GeItem((n)).m_nFirst))
                    nLast = m_SlidesRange.GeItem((n)).m_nLast
                    '-------------------------------------------
                    If nFirst > nPresentationSlidesQuantity Then
                        SpannedMsgToLog(" PrintPPTFile(): Slides range '" & CStr(nFirst) & "-" & CStr(nLast) & "' is out of the document!")
                        Exit For
                    End If
                    '-------------------------------------------
                    If (nLast < 0) Or (nLast > nPresentationSlidesQuantity) Then
                        nLast = nPresentationSlidesQuantity
                    End If
                    '-----------------------------------------------
                    SpannedMsgToLog(" PrintPPTFile(): try call PrintOut( " & CStr(nFirst) & ", " & CStr(nLast) & ", , " & CStr(m_nCopiesToPrint) & ", " & CStr(m_bCollatePrintedCopies) & " )")
                    ' The third argument, PrintToFile, is omitted.
                    itfPresentation.PrintOut(nFirst, nLast, , m_nCopiesToPrint, m_bCollatePrintedCopies)
                    ' Every copy of every printed slide is counted.
                    m_ProcessedPagesCounter += ((nLast - nFirst + 1) * m_nCopiesToPrint)
                    PrintPPTFile = True
                    SpannedMsgToLog(" PrintPPTFile(): PrintOut succeed")
                Next n
            Else
                SpannedMsgToLog(" PrintPPTFile(): Document printing failed! No page ranges to print!")
            End If
        Catch e As Exception
            ' A failed range fails the print, even if earlier ranges printed.
            PrintPPTFile = False
            SpannedMsgToLog(" PrintPPTFile(): Document printing failed! Exception message = '" & e.Message & "'.")
        End Try
    End Function

    ''' <summary>
    ''' Exports the slides of ppPageRanges to m_sOutputFilePath in m_sOutputFMT (pdf, pdf/a or
    ''' xps), under a unique name unless overwriting is on and no earlier range was exported.
    ''' </summary>
    Private Function ExportPPTFile(ByRef itfPresentation As Object, ByRef ppPageRanges As Object) As Boolean
        ExportPPTFile = False
        Dim nOutputFileType As Integer
        Dim bPDFa As Boolean = False
        Dim sOutputFilePath As String = m_sOutputFilePath

        ' m_sOutputFMT was lowered when parsed. Any other value leaves nOutputFileType at 0.
        Select Case m_sOutputFMT
            Case "pdf"
                nOutputFileType = ppFixedFormatTypePDF
            Case "pdf/a"
                nOutputFileType = ppFixedFormatTypePDF
                bPDFa = True
            Case "xps"
                nOutputFileType = ppFixedFormatTypeXPS
        End Select

        ' Every range targets the same m_sOutputFilePath; only the first range exported may
        ' overwrite it, later ranges and all with overwriting off go through CreateUnicueFileName.
        If Not m_bOwervriteExistingFile Or m_ProcessedPagesCounter > 0 Then
            sOutputFilePath = CreateUnicueFileName(sOutputFilePath)
        End If

        Try
            ' Arguments are positional: ppPageRanges fills PrintRange and ppPrintSlideRange fills
            ' RangeType, so only that range is exported; the fifteenth, UseISO19005_1, gives PDF/A.
            itfPresentation.ExportAsFixedFormat(sOutputFilePath, nOutputFileType, ppFixedFormatIntentPrint, 0, , , -1, ppPageRanges, ppPrintSlideRange, , , , , , bPDFa, )
            ExportPPTFile = True
            SpannedMsgToLog("  ExportPPTFile(): Document is exported to '" & sOutputFilePath & "'.")
        Catch e As Exception
            SpannedMsgToLog("  ExportPPTFile(): Document export attempt failed! Exception message = '" & e.Message & "'.")
        End Try
    End Function

End Class
