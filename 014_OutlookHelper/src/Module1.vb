Module Module1

    Sub Main()

        Dim objMSGProcessor As New CMessageProcessor
        If objMSGProcessor.MSGHelperLoadCMD() Then
            If objMSGProcessor.m_sHelperAction = CCommon.m_sDOWNLOAD Then
                objMSGProcessor.OLCloseHelperApp(objMSGProcessor.DownloadMSGFiles())
            Else
                objMSGProcessor.OLCloseHelperApp(objMSGProcessor.ProcessMSGFile())
            End If
        End If
        ' OLCloseHelperApp never returns, so this is reached only when loading fails.
        objMSGProcessor.OLCloseHelperApp(False)

    End Sub

End Module
