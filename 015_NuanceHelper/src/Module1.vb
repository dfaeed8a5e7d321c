Module Module1

    Sub Main()

        Dim currDoc As New CPDFProcessor
        ' A failed argument parse skips printing and reaches the False call.
        If (currDoc.NuanceHelperLoadCMD()) Then
            currDoc.CloseHelperApp(currDoc.ProcessPDFFile())
        End If '///' If (NuanceHelperLoadCMD()) Then
        currDoc.CloseHelperApp(False)

    End Sub '///' Sub Main()

End Module 'Module1
