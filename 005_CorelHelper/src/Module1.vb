Imports System.IO
Imports System.Runtime.InteropServices.ComTypes

Module Module1

    Sub Main()
        Dim Processor As CCorelProcessor = New CCorelProcessor     ' Create main helper instance
        ' Processing runs only after the command line loads; otherwise the helper closes with a
        ' False result.
        If Processor.CorelHelperLoadCMD() Then                     ' Load command-line parameters and action name
            Processor.CloseHelperApp(Processor.ProcessCorelFile()) ' Process input file by code and close the application.
        End If

        Processor.CloseHelperApp(False)                            ' No action, close all and exit.
    End Sub

End Module
