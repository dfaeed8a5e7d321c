Partial Class CXLSProcessor
    ''' <summary>
    ''' Output formats of the convert action (-outfmt).
    ''' </summary>
    Public Enum ExcelFileFormat
        Pdf
        XPS
        XLS
        XLSX
    End Enum

    ''' <summary>
    ''' print one worksheet on m_sPrinterName with the zoom or fit mode and the page orientation of
    ''' the command line, and count its pages
    ''' </summary>
    Private Function PrintWorksheet(ByRef objXLSWS As Object) As Boolean
        Try
            Dim objPageSetup As Object = objXLSWS.PageSetup
            Select Case m_nWSZoom
                Case EFit.fitWidth
                    ' Zoom must be False for the FitToPages settings to apply; False on the other
                    ' axis leaves that direction unbounded, so a wide sheet fits one page across
                    ' but may run many pages down.
                    objPageSetup.Zoom = False
                    objPageSetup.FitToPagesWide = 1
                    objPageSetup.FitToPagesTall = False
                Case EFit.fitHeight
                    objPageSetup.Zoom = False
                    objPageSetup.FitToPagesWide = False
                    objPageSetup.FitToPagesTall = 1
                Case EFit.fitToPage
                    objPageSetup.Zoom = False
                    objPageSetup.FitToPagesWide = 1
                    objPageSetup.FitToPagesTall = 1
                Case Else
                    ' Any other value is taken as a zoom percentage.
                    objPageSetup.Zoom = m_nWSZoom
            End Select
            ' Only portrait or landscape is applied; any other value keeps the sheet's own
            ' orientation.
            Select Case CInt(m_nPageOrientation)
                Case xlPortrait, xlLandscape
                    objPageSetup.Orientation = CInt(m_nPageOrientation)
            End Select
            SpannedMsgToLog(" PrintWorksheet(): try call PrintOut( , , " & m_nCopiesToPrint & ", False, '" & m_sPrinterName & "', False, " & m_bCollatePrintedCopies & " )")
            ' Positional arguments: From and To are omitted, so every page prints, then copies, no
            ' preview, the printer, no print to file, and collate.
            objXLSWS.PrintOut(, , m_nCopiesToPrint, False, m_sPrinterName, False, m_bCollatePrintedCopies)
            ' Pages are counted once per sheet, not multiplied by the copies.
            m_ProcessedPagesCounter += objPageSetup.Pages.Count()
            Return True
        Catch ex As Exception
            ErrorMsgToLog(" PrintWorksheet() failed! Exception message = '" & ex.Message & "'.")
        End Try
        Return False
    End Function
End Class
