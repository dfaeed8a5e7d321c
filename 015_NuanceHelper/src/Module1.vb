''' <summary>
''' Reads the command-line arguments into a CPDFProcessor, prints the PDF only when they parse, then
''' calls CloseHelperApp.
''' </summary>
Module Module1

    Sub Main()

        Dim objPDFProcessor As New CPDFProcessor
        If (objPDFProcessor.NuanceHelperLoadCMD()) Then
            ' Passes on whether ProcessPDFFile printed the document.
            objPDFProcessor.CloseHelperApp(objPDFProcessor.ProcessPDFFile())
        End If '///' If (NuanceHelperLoadCMD()) Then
        objPDFProcessor.CloseHelperApp(False)

    End Sub '///' Sub Main()

End Module 'Module1
