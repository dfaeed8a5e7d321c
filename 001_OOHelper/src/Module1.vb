''' <summary>
''' Parses arguments, processes the document if valid, then closes the helper.
''' </summary>
Module Module1

    Public Sub Main()
        Dim oSEng As New COOProcessor

        If oSEng.OOHelperLoadCMD = True Then
            oSEng.CloseHelperApp(oSEng.ProcessOOFile)
        End If
        oSEng.CloseHelperApp(False)
    End Sub

End Module
