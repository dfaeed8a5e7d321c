''' <summary>
''' Parses arguments and, on success, processes the presentation and reports the result through
''' CloseHelperApp.
''' </summary>
Module Module1

    Sub Main()
        Dim PPT As New PPTHelper.CPPTProcessor

        If PPT.PPTHelperLoadCMD = True Then
            PPT.CloseHelperApp(PPT.ProcessPPTFile())
        End If

        PPT.CloseHelperApp(False)

    End Sub

End Module
