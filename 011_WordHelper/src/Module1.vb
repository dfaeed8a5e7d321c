''' <summary>
''' Reads the command line, processes the Word file, and passes the result to CloseHelperApp.
''' </summary>
Module Module1

    Sub Main()
        Dim Word As New CWordProcessor

        If Word.WordHelperLoadCMD = True Then
            Word.CloseHelperApp(Word.ProcessWordFile())
        End If

        Word.CloseHelperApp(False)

    End Sub

End Module
