''' <summary>
''' Parses the command line and processes the file only for a known verb, passing the result to
''' CloseHelperApp; CloseHelperApp(False) is then called on every path.
''' </summary>
Module Module1

    Sub Main()

        Dim objPPTProcessor As New CPPTProcessor
        If objPPTProcessor.PPTHelperLoadCMD() Then
            '-------------------------------------------------------
            objPPTProcessor.CloseHelperApp(objPPTProcessor.ProcessPPTFile())
        End If
        objPPTProcessor.CloseHelperApp(False)

    End Sub

End Module
