''' <summary>
''' Loads command-line settings; if that works, processes the file and closes with its result.
''' </summary>
Module Module1
    Sub Main()
        Dim mApp As New CAcrobatProcessor
        If mApp.AcrobatHelperLoadCMD() Then
            mApp.CloseHelperApp(mApp.ProcessAcrobatFile())
        End If
        mApp.CloseHelperApp(False)
    End Sub
End Module
