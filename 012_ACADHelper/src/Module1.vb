Module Module1
    Public Sub Main()
        ' Создание собственного экземпляра класса процессора...
        Dim objACADProcessor As New CACADProcessor

        ' use words...
        With objACADProcessor
            If .ACADHelperLoadCMD() Then
                If .ProcessACADFile() Then
                    ' this is not a real ACAD Process exiting...
                    .CloseHelperApp(True)
                Else
                    ' WHAT's HAPPENED HERE???
                    .CloseHelperApp(False)
                End If
            End If
        End With

        ' Runs on every path, both after ACADHelperLoadCMD fails and after the CloseHelperApp call
        ' above.
        objACADProcessor.CloseHelperApp(False)
    End Sub

End Module
