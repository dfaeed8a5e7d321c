''' <summary>
''' Processes the Excel file only after the command line loads, handing the result to
''' CloseHelperApp.
''' </summary>
Module Module1

    Sub Main()
        Dim objXLSProcessor As New CXLSProcessor
        If objXLSProcessor.XLSHelperLoadCMD() Then
            objXLSProcessor.CloseHelperApp(objXLSProcessor.ProcessExcelFile())
        End If
        objXLSProcessor.CloseHelperApp(False)
    End Sub

End Module
