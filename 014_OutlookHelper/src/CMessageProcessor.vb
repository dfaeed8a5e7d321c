Imports Rebex.Mail
Imports Rebex.Mime.Headers

''' <summary>
''' Drives one helper run: options come from the command line, and every file produced is added to
''' m_saOutFilesList, which OLCloseHelperApp writes to the log.
''' </summary>
Friend Class CMessageProcessor
    Inherits CCommon

    Private Const m_sHelperID As String = "OutlookHelper"
    'work with Outlook module
    Private Const olDoc As Integer = 4
    Private Const olDiscard As Integer = 1
    Private Const olMSG As Integer = 3
    Private Const olFolderInbox As Integer = 6
    Private Const sOutlookServerName As String = "Outlook.Application"

    ''' <summary>
    ''' Set from -getheader: totxt gives SaveToTXTFile, tomsg gives PutToMailMessage, anything else
    ''' gives Skip.
    ''' </summary>
    Public Enum HeaderUsage
        Skip = 0
        SaveToTXTFile = 1
        PutToMailMessage = 2
    End Enum


    'current helper state variables: input
    Public m_sMSGFile As String 'message file to be processed by helper
    Public m_sOutFolder As String 'ouput folder for created files
    Public m_sOutputFMT As String
    Public m_bSplitAttachment As Boolean = False 'if true attachment should be extracted
    Public m_bUnreadOnly As Boolean = False 'if it's true, then only unread inbox messages will be downloaded from Outlook
    Public m_nMSGHeader As HeaderUsage = HeaderUsage.Skip '0-just skip header, 1-put header to output TXT file, 2-insert header to output MSG file
    Public m_bUpdateFields As Boolean = False 'if it's true the Word document fields should be updated

    'current helper state variables: output
    Public m_saOutFilesList As New List(Of String) 'Helper output files list
    Public m_sPrinterName As String 'printer name for printing
    Public m_nCopiesToPrint As Integer = 0 'number of copies to be printed

    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub

    Public Function MSGHelperLoadCMD() As Boolean
        'These parameters will be loaded by helper application:
        'verb - helper required action [download, print, unpack, isrunning]
        'src - source *.MSG file name

        Dim cpCMD As New CCmdLineParser(Environment.GetCommandLineArgs())

        ' The log path is set first so every later message goes to it.
        SetLogFilePath(cpCMD.GetFeatureValue("-log", "no"))
        SpannedMsgToLog("MSGHelperLoadCMD() begins")
        SpannedMsgToLog("MSGHelperLoadCMD() command line:<br>" & vbCrLf & cpCMD.GetCommandLine)
        SpannedMsgToLog("MSGHelperLoadCMD() parsed features list:<br>" & vbCrLf & cpCMD.GetFeaturesList)

        'optional parameters
        m_sHelperAction = cpCMD.GetFeatureValue("-verb", "")
        m_sMSGFile = cpCMD.GetFeatureValue("-src", "")
        m_sOutFolder = cpCMD.GetFeatureValue("-outdir", "")
        m_bSplitAttachment = cpCMD.GetBooleanFeatureValue("-att", False)
        m_bUnreadOnly = cpCMD.GetBooleanFeatureValue("-unread", True)
        m_sPrinterName = cpCMD.GetFeatureValue("-prn", "")
        ' One copy unless -copies is given.
        m_nCopiesToPrint = cpCMD.GetIntegerFeatureValue("-copies", 1)
        ' Matched case-insensitively. Any other value, or no value, means Skip.
        Select Case cpCMD.GetFeatureValue("-getheader", "skip").ToLower
            Case "totxt"
                m_nMSGHeader = HeaderUsage.SaveToTXTFile
            Case "tomsg"
                m_nMSGHeader = HeaderUsage.PutToMailMessage
            Case Else
                m_nMSGHeader = HeaderUsage.Skip
        End Select
        m_sOutputFMT = cpCMD.GetFeatureValue("-outfmt", "doc")
        m_bUpdateFields = cpCMD.GetBooleanFeatureValue("-updatefields", False)

        SpannedMsgToLog("MSGHelperLoadCMD() succeed")
        ' Every option has a default, so loading never fails.
        Return True 'no required parameters
    End Function

    Public Function OutlookQuit(ByVal x As Object) As Boolean
        x.Quit()
        SpannedMsgToLog("OutlookQuit() function succeed.")
        Return True
    End Function

    Public Function ConvertEML2MSG(ByVal sEMLFile As String, ByVal sMSGFile As String) As Boolean
        'this function will convert e-mail messages from *.eml to *.msg format
        SpannedMsgToLog("ConvertEML2MSG(): Attempt to convert file '" & sEMLFile & "' to '" & sMSGFile & "'")
        Try
            Dim oMSG As New MailMessage
            oMSG.Load(sEMLFile)
            ' Attachments are kept in the converted MSG.
            Return Message2MSG(oMSG, sMSGFile, False)
        Catch eX As Exception
            ErrorMsgToLog("ConvertEML2MSG() failed! Exception message: " & eX.Message)
        End Try
        Return False
    End Function

    Public Function Header2File(ByVal sMsgFile As String, ByVal sMailHeader As String) As Boolean
        'this function create TXT file with text of message file sMSGFile header: From, Date, To...
        If sMailHeader.Length <= 0 Or sMsgFile.Length <= 0 Then
            Return False
        End If

        'create output folder
        If CreateFolder(m_sOutFolder) = False Then
            ErrorMsgToLog("Header2File() failed! Unable to create output folder '" & m_sOutFolder & "'!")
            Return False
        End If

        'create output file
        Dim sNewFile As String = CombinePath(m_sOutFolder, GetFileName(sMsgFile) & "-headers.txt")
        sNewFile = CreateUnicueFileName(sNewFile, True)

        Dim sw As New IO.StreamWriter(sNewFile, False, System.Text.Encoding.UTF8)
        sw.Write(sMailHeader)
        sw.Close()
        ' Listed so the header file is reported with the other outputs.
        m_saOutFilesList.Add(sNewFile)

        Return True
    End Function

    Public Function Message2MSG(ByVal mail As MailMessage, ByVal sOutMSG As String, ByVal bRemoveAttachment As Boolean) As Boolean
        'this function will save mail message to *.msg file (with removing or keeping the message attachements)
        If bRemoveAttachment Then
            'remove all attachments
            While mail.Attachments.Count > 0
                mail.Attachments.RemoveAt(0)
            End While
        End If

        'Save processed message to file
        mail.Save(sOutMSG, MailFormat.OutlookMsg)
        Return True
    End Function

    Public Function Message2EML(ByVal mail As MailMessage, ByVal sOutMSG As String, ByVal bRemoveAttachment As Boolean) As Boolean
        'this function will save mail message to *.eml file (with removing or keeping the message attachements)
        If bRemoveAttachment Then
            'remove all attachments
            While mail.Attachments.Count > 0
                mail.Attachments.RemoveAt(0)
            End While
        End If

        'Save processed message to file
        mail.Save(sOutMSG, MailFormat.Mime)
        Return True
    End Function

    Public Function MSG2DOC(ByVal msg As MailMessage, ByVal sOutDOC As String, ByVal sMailHeader As String) As Boolean
        'this function will save mail message to *.doc file using embedded into WordHelper
        'will convert message to *.mht file and than to *.doc file
        Dim sMHTFile As String = CombinePath(GetHelperFolderPath(), GetFileName(sOutDOC) & ".mht")
        Dim bRetVal As Boolean = False
        If MSG2MHT(msg, sMHTFile) Then
            'convert *.mht file to *.doc
            Dim oWDH As New CWordProcessor()
            oWDH.SetLogFilePath(GetLogPath())
            oWDH.m_sHelperAction = m_sCONVERT
            oWDH.m_sDocFile = sMHTFile
            oWDH.m_sPassword = ""
            oWDH.m_PagesRange.Add("all")
            oWDH.m_sMailHeader = sMailHeader
            oWDH.m_sOutputFilePath = sOutDOC
            oWDH.m_bOwervriteExistingFile = True
            oWDH.m_OutputFMT = WordFileFormat.Doc
            oWDH.m_bUpdateFields = m_bUpdateFields
            oWDH.m_bOpenDocWithRepairing = False
            bRetVal = oWDH.ProcessWordFile
            oWDH.Clean()
            'copy ProcessedPagesCounter
            m_ProcessedPagesCounter = oWDH.m_ProcessedPagesCounter
        End If
        Return bRetVal
    End Function

    ''' <summary>
    ''' Nothing in gives Nothing out.
    ''' </summary>
    Public Function HtmlEncode(ByVal s As String) As String
        SpannedMsgToLog("HtmlEncode() begins")
        If IsNothing(s) Then Return Nothing
        ' This is only a starting capacity and the builder still grows. For example, 100
        ' characters reserve 124.
        Dim sb As New System.Text.StringBuilder(Convert.ToInt32(s.Length * 1.2 + 4))

        For Each ch As Char In s
            Select Case ch
                Case "<"c
                    sb.Append("&lt;")
                Case ">"c
                    sb.Append("&gt;")
                Case """"c
                    sb.Append("&quot;")
                Case "'"c
                    sb.Append("&#39;")
                Case "&"c
                    sb.Append("&amp;")
                Case Else
                    ' Only characters 160 to 255 become numeric references. For example, 'é' (233)
                    ' becomes "&#233;". Characters below 160 that are not listed above, and all
                    ' characters above 255, pass through unchanged.
                    If ch >= Convert.ToChar(160) And ch < Convert.ToChar(256) Then
                        sb.Append("&#")
                        sb.Append(Convert.ToInt16(ch).ToString(System.Globalization.CultureInfo.InvariantCulture))
                        sb.Append(";")
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    Public Function MSG2MHT(ByVal mail As MailMessage, ByVal sOutMHT As String) As Boolean
        'this function will save mail message to MHT file
        SpannedMsgToLog("MSG2MHT() begins")

        ' The signature is removed and the message decrypted before anything else is stripped or
        ' saved. A message that cannot be decrypted returns False and no file is written.
        If mail.IsSigned Then
            mail.RemoveSignature()
        End If

        If mail.IsEncrypted Then
            'decrypt mail
            If Not mail.CanDecrypt Then
                ErrorMsgToLog("MSG2MHT - Unable to decrypt e-mail message.")
                Return False
            End If
            mail.Decrypt() 'decrypt
        End If

        'remove all attachments
        While mail.Attachments.Count > 0
            mail.Attachments.RemoveAt(0)
        End While

        ' A plain-text-only message gets its encoded text wrapped in <pre>, which keeps line
        ' breaks and shows '<' and '&' literally. This must run before the non-HTML views are
        ' removed below, while the text body is still readable.
        If Not mail.HasBodyHtml AndAlso mail.HasBodyText Then
            mail.BodyHtml = "<pre>" & HtmlEncode(mail.BodyText) & "</pre>"
        End If

        'remove all non-HTML alternative views
        Dim i As Integer = 0
        ' i advances only when a view is kept. RemoveAt shifts the next view into index i, so
        ' advancing after a removal would skip that view.
        While i <= mail.AlternateViews.Count - 1
            If mail.AlternateViews(i).ContentType.MediaType = "text/html" Then
                i = i + 1
            Else
                'remove alternate view
                mail.AlternateViews.RemoveAt(i)
            End If
        End While

        ' If no HTML view is left, a single space gives the message an HTML body to save.
        If mail.AlternateViews.Count = 0 Then
            mail.BodyHtml = " "
        End If

        'remove headers
        mail.Headers.Clear()

        'Save processed message to file
        mail.Save(sOutMHT)
        Return True
    End Function

    Public Function PrintMessageFile(ByVal sMsgFile As String) As Boolean
        SpannedMsgToLog("PrintMessageFile() begins")
        Dim bRetVal As Boolean = False
        Dim oOLApp As Object
        Dim oDoc As Object = Nothing
        'save default printer name to restore after task execution
        Dim oPrinter As New CPrinterInfo()
        ' The default printer is changed only after the EML conversion. The early return on a
        ' failed conversion therefore needs no restore, but every exit after SetDefaultPrinter
        ' restores it.
        Dim sDefaultPrinter As String = oPrinter.GetDefaultPrinterName
        Select Case m_nMSGHeader
            Case HeaderUsage.SaveToTXTFile
                ' The header file is written from the original file before any EML conversion, so
                ' it is named after the file the caller passed.
                Header2File(sMsgFile, GetMessageFileHeader(sMsgFile))
        End Select

        ' Only .eml files are converted, compared case-insensitively. The converted copy goes to
        ' the helper folder.
        If GetFileExt(sMsgFile).ToLower.CompareTo(".eml") = 0 Then
            'convert *.eml file to *.msg
            Dim sOutMSG As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath, GetFileName(sMsgFile) & ".msg"), False)
            If Not ConvertEML2MSG(sMsgFile, sOutMSG) Then Return False
            'processedMSG message file has been created
            sMsgFile = sOutMSG
        End If
        oPrinter.SetDefaultPrinter(m_sPrinterName)
        'Document download begins
        Try
            'create or get running instance of MS Outlook COM server
            Me.m_bOlwaysCreateNewCOMServerInstance = False
            oOLApp = GetCOMServerObject(sOutlookServerName, AddressOf OutlookQuit)
        Catch ex As Exception
            ErrorMsgToLog("PrintMessageFile(): '" & sOutlookServerName & "' instance creation failed! Exception message: '" & ex.Message & "'.")
            oPrinter.SetDefaultPrinter(sDefaultPrinter) 'restore user default printer
            Return False
        End Try
        'load document into Outlook
        Try
            SpannedMsgToLog("PrintMessageFile(): Attempt to open file '" & sMsgFile & "'.")
            ' The major version is the text before the first '.' or ','. For example, "12.0.6606"
            ' gives 12. A version string with neither character makes Substring throw, and the
            ' catch below reports it as a loading failure.
            If Convert.ToInt32(oOLApp.Version.Substring(0, oOLApp.Version.IndexOfAny(New Char() {"."c, ","c}))) < 12 Then
                'work for MS Outlook versions below 12 (MS Office 2007)
                oDoc = oOLApp.CreateItemFromTemplate(sMsgFile)
            Else
                'work for MS Outlook 12 (MS Office 2007) or higher
                oDoc = oOLApp.Session.OpenSharedItem(sMsgFile)
            End If
        Catch ex As Exception
            ErrorMsgToLog("PrintMessageFile(): '" & sMsgFile & "' file loading failed! Exception message: '" & ex.Message & "'.")
            ReleaseCOMServerObject()
            oPrinter.SetDefaultPrinter(sDefaultPrinter) 'restore user default printer
            Return False 'end of operation
        End Try
        'get document access
        Try
            ' If loading produced no COM object, nothing is printed and the result stays False.
            If IsComObject(oDoc) Then
                'document loaded
                SpannedMsgToLog("PrintMessageFile(): Document is loaded: '" & sMsgFile & "'.")
                'document print
                For i As Integer = 1 To m_nCopiesToPrint
                    SpannedMsgToLog("PrintMessageFile(): Attempt to print MSG file.")
                    oDoc.PrintOut()
                    m_ProcessedPagesCounter = m_ProcessedPagesCounter + 1
                    SpannedMsgToLog("PrintMessageFile(): PrintOut() successd.")
                Next
                bRetVal = True
            End If
        Catch ex As Exception
            'report the error and continue downloading
            ErrorMsgToLog("PrintMessageFile(): failed attempt in accessing to Outlook message file! Exception message: '" & ex.Message & "'.")
        End Try
        'release document access object
        'close document
        Try
            SpannedMsgToLog("PrintMessageFile(): try close Outlook document.")
            ' The close runs even when printing failed. A failure here is only logged, and Outlook
            ' is still released below.
            oDoc.Close(olDiscard)
            FinalReleaseComObject(oDoc)
        Catch ex As Exception
            'report the error and continue downloading
            ErrorMsgToLog("PrintMessageFile(): Outlook message closing failed! Exception message: '" & ex.Message & "'.")
        End Try
        'release application object
        ReleaseCOMServerObject()
        oPrinter.SetDefaultPrinter(sDefaultPrinter) 'restore user default printer
        Return bRetVal
    End Function

    Public Function Message2Folder(ByVal sSrcFile As String, ByVal sOutMsgFmt As String) As Boolean
        'This function will 'unpack' processMessageFile into working folder using attachment filenames [or sOutFileName if set]
        SpannedMsgToLog("Message2Folder() begins")
        Dim bRetVal As Boolean = False

        'Check output folder
        If CreateFolder(m_sOutFolder) = False Then
            SpannedMsgToLog("Message2Folder() failed! Unable to create output folder '" & m_sOutFolder & "'!")
            Return bRetVal 'end of operation
        End If

        Try
            Dim mail As New MailMessage()
            mail.Load(sSrcFile)
            Dim sMailHeader As String = ""
            'Determine output file name
            Dim sNewFileName As String
            Select Case m_nMSGHeader
                Case HeaderUsage.SaveToTXTFile
                    Header2File(sSrcFile, GetMessageFileHeader(mail))
                Case HeaderUsage.PutToMailMessage
                    ' The header text reaches the output only through the doc path.
                    sMailHeader = GetMessageFileHeader(mail) 'must be used for MSG2DOC() function and ignored otherwise
            End Select

            sNewFileName = GetFileName(sSrcFile) & "." & sOutMsgFmt
            Dim sNewFilePath As String = CombinePath(m_sOutFolder, sNewFileName)
            'this is complete path of new unpacked message file
            sNewFileName = CreateUnicueFileName(sNewFilePath, True)
            ' The path is listed before the format save, so it appears in the list whatever the
            ' save returns.
            m_saOutFilesList.Add(sNewFileName)
            'attachment extraction
            If m_bSplitAttachment Then
                'get all attachments and put it to output folder
                For Each objAttachment As Attachment In mail.Attachments
                    'put attachment into output folder
                    sNewFilePath = CombinePath(m_sOutFolder, ClearFileName(objAttachment.DisplayName))
                    Dim sAttachmentFileName As String = CreateUnicueFileName(sNewFilePath, True)
                    'create new attachment file
                    objAttachment.Save(sAttachmentFileName)
                    m_saOutFilesList.Add(sAttachmentFileName)
                Next
            End If

            'save processed message to file
            Select Case sOutMsgFmt.ToLower
                Case "msg"
                    bRetVal = Message2MSG(mail, sNewFileName, False)
                Case "eml"
                    bRetVal = Message2EML(mail, sNewFileName, False)
                Case "mht"
                    bRetVal = MSG2MHT(mail, sNewFileName)
                Case "html"
                    If mail.BodyHtml.Length <= 0 Then Exit Select
                    Dim sw As New IO.StreamWriter(sNewFileName, False, System.Text.Encoding.UTF8)
                    sw.Write(mail.BodyHtml)
                    sw.Close()
                    bRetVal = True
                Case "txt"
                    If mail.BodyText.Length <= 0 Then Exit Select
                    Dim sw As New IO.StreamWriter(sNewFileName, False, System.Text.Encoding.UTF8)
                    sw.Write(mail.BodyText)
                    sw.Close()
                    bRetVal = True
                Case "doc"
                    bRetVal = MSG2DOC(mail, sNewFileName, sMailHeader)
            End Select

        Catch ex As Exception
            SpannedMsgToLog("Error in Message2Folder('" & sSrcFile & "', '" & m_sOutFolder & "'). Exception message: " & ex.Message)
            Return False ' - end of method
        End Try
        Return bRetVal
    End Function

    Public Function ProcessMSGFile() As Boolean
        'This function will print document [or unpack] into working folder
        Dim bRetVal As Boolean = False
        SpannedMsgToLog("ProcessMSGFile(): Attempt to process document file '" & m_sMSGFile & "'.")
        Dim sMsgFile As String = GetProcessableDocumentFile(m_sMSGFile)
        ' Any action other than print or unpack returns False.
        Select Case m_sHelperAction
            Case m_sPRINT
                bRetVal = PrintMessageFile(sMsgFile)
            Case m_sUNPACK
                bRetVal = Message2Folder(sMsgFile, m_sOutputFMT)
        End Select 'm_sHelperAction
        Return bRetVal
    End Function

    Public Function DownloadMSGFiles() As Boolean
        'Download MSG files from MS Outlook
        'returns False if no files downloaded
        'or True if files were downloaded
        'In all cases m_saOutFilesList should contains list of downloaded files.

        Dim bRetVal As Boolean = False
        Dim oOLSession As Object = Nothing
        SpannedMsgToLog("DownloadMSGFiles(): entry point.")
        Try
            'create or get running instance of MS Outlook COM server
            Me.m_bOlwaysCreateNewCOMServerInstance = False
            oOLSession = GetCOMServerObject(sOutlookServerName, AddressOf OutlookQuit)
        Catch ex As Exception
            ErrorMsgToLog("DownloadMSGFiles(): '" & sOutlookServerName & "' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        Dim fldInbox As Object = oOLSession.Session.GetDefaultFolder(olFolderInbox)
        For Each item As Object In fldInbox.Items 'MSG file iterator
            'Document download begins
            Dim sOLDocFile As String = Nothing
            ' -unread defaults to True, so unless it is turned off only unread messages are saved.
            If m_bUnreadOnly Then
                'Download unread messages only
                If item.UnRead Then
                    'Download from Outlook to helper folder: start
                    Dim sNewFile As String = CombinePath(m_sOutFolder, ClearFileName(item.Subject + ".msg"))
                    sOLDocFile = CreateUnicueFileName(sNewFile, True)
                    SpannedMsgToLog("DownloadMSGFiles(): Attempt to create file '" & sOLDocFile & "'")
                    item.SaveAs(sOLDocFile, olMSG) 'saved *.msg file
                    SpannedMsgToLog("DownloadMSGFiles(): File '" & sOLDocFile & "' is created.")
                    m_saOutFilesList.Add(sOLDocFile)
                    bRetVal = True
                End If
            Else
                'Download ALL messages from Outlook Inbox folder
                'Download from Outlook to helper folder: start
                Dim sNewFile As String = CombinePath(m_sOutFolder, ClearFileName(item.Subject + ".msg"))
                sOLDocFile = CreateUnicueFileName(sNewFile, True)
                SpannedMsgToLog("DownloadMSGFiles(): Attempt to create file '" & sOLDocFile & "'")
                item.SaveAs(sOLDocFile, olMSG) 'saved *.msg file
                SpannedMsgToLog("DownloadMSGFiles(): File '" & sOLDocFile & "' is created.")
                m_saOutFilesList.Add(sOLDocFile)
                bRetVal = True
            End If

            ' Every inbox item is closed without saving changes and released, including items
            ' skipped by the unread filter.
            item.Close(olDiscard) '(1) - olDiscard - message document discarded
            FinalReleaseComObject(item)

            ' bRetVal stays True after the first saved item, so sOLDocFile is what shows whether
            ' this item was saved.
            If bRetVal AndAlso sOLDocFile IsNot Nothing Then
                'Unified actions with particular file
                Select Case m_nMSGHeader
                    Case HeaderUsage.SaveToTXTFile
                        Header2File(sOLDocFile, GetMessageFileHeader(sOLDocFile))
                End Select
            End If

        Next
        'release MS Outlook COM server object instance
        ReleaseCOMServerObject()
        ' True when at least one message was saved.
        Return bRetVal
    End Function

    ''' <summary>
    ''' Joins item.Item(0) to item.Item(Count-1) with "; ". For example, two addresses give "a; b".
    ''' Nothing gives "".
    ''' </summary>
    Public Function MsgItem2String(ByRef item As Object) As String
        Dim sResult As String = ""
        If Not IsNothing(item) Then
            Dim jCycle As Object
            Dim nCount As Object = item.Count
            For jCycle = 0 To nCount - 1
                sResult &= item.Item(jCycle).ToString()
                If jCycle < (nCount - 1) Then
                    sResult &= "; "
                End If
            Next jCycle
        End If
        Return sResult
    End Function

    Public Function GetMessageFileHeader(ByVal msg As MailMessage) As String
        SpannedMsgToLog("GetMessageFileHeader() begins")
        Dim sHeader As String = ""
        Try
            'Microsoft Outlook Message (*.msg) format has the following structure:
            '
            'From:
            'Sent:
            'To:
            'Cc:
            'Bcc: (Bcc should not be used for real message sending)
            'Attachments:
            'Subject:
            '
            Dim sFrom, sTo, sCc, sBcc As String
            Dim nAttachmentsNumber As Integer
            With msg
                'generation From:
                sFrom = MsgItem2String(.From)
                If sFrom.Length > 0 Then sHeader &= "From: " & sFrom & vbCrLf
                'generation Sent:
                If Not IsNothing(msg.Date) Then
                    ' The long date and short time in local time, joined by ", ".
                    Dim sSent As String = msg.Date.LocalTime.ToLongDateString & ", " & msg.Date.LocalTime.ToShortTimeString
                    If sSent.Length > 0 Then sHeader &= "Sent: " & sSent & vbCrLf
                End If
                'generation To:
                sTo = MsgItem2String(.To)
                If sTo.Length > 0 Then sHeader &= "To: " & sTo & vbCrLf
                'generation Cc:
                sCc = MsgItem2String(.CC)
                If sCc.Length > 0 Then sHeader &= "Cc: " & sCc & vbCrLf
                'generation Bcc:
                sBcc = MsgItem2String(.Bcc)
                If sBcc.Length > 0 Then sHeader &= "Bcc: " & sBcc & vbCrLf
                'generation Subject:
                If Not IsNothing(msg.Subject) AndAlso msg.Subject.Length > 0 Then sHeader &= "Subject: " & msg.Subject & vbCrLf
                'generation Attachments:
                nAttachmentsNumber = msg.Attachments.Count
                ' For example, two attachments give "Attachments: a.pdf; b.doc". The Subject line
                ' comes before this line in the output.
                If nAttachmentsNumber > 0 Then
                    sHeader &= "Attachments: "
                End If
                For iCounter As Integer = 0 To nAttachmentsNumber - 1
                    Dim att As Attachment = msg.Attachments.Item(iCounter)
                    sHeader &= att.DisplayName
                    If iCounter < (nAttachmentsNumber - 1) Then sHeader &= "; "
                Next iCounter
                ' This closes the Attachments line. With no attachments, it adds an empty line
                ' after the last header instead.
                If sHeader.Length > 0 Then sHeader &= vbCrLf
            End With
        Catch ex As Exception
            ' On failure, the lines built so far are still returned.
            ErrorMsgToLog("GetMessageFileHeader() failed in reading headers!")
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' Returns "" when the file cannot be loaded, which makes Header2File return False.
    ''' </summary>
    Public Function GetMessageFileHeader(ByVal sFile As String) As String
        'load sFile to mail
        Dim mlMail As New MailMessage
        Try
            mlMail.Load(sFile)
        Catch ex As Exception
            ErrorMsgToLog("GetMessageFileHeader() failed in loading message file '" & sFile & "'!")
            Return ""
        End Try
        Return GetMessageFileHeader(mlMail)
    End Function

    ''' <summary>
    ''' For download and unpack, this writes the data block and ends the process with exit code 0 or
    ''' 1. Every other action is handed to CloseHelperApp.
    ''' </summary>
    Public Sub OLCloseHelperApp(Optional ByVal rc As Boolean = False)
        SpannedMsgToLog("OLCloseHelperApp() begins")
        'terminate execution of this process with release of all allocated resources
        'Output OLCloseHelperApp() result
        'relese allocated resources
        Clean()
        Select Case m_sHelperAction
            Case m_sDOWNLOAD, m_sUNPACK
                Dim nTimeSpent As Integer = -1
                If Not IsNothing(m_HelperStartTime) Then
                    ' Whole seconds since start, rounded by CInt. It stays -1 when no start time
                    ' is set.
                    nTimeSpent = CInt((Now.ToLocalTime - m_HelperStartTime).TotalSeconds)
                End If
                SpannedMsgToLog("TimeSpent= " & nTimeSpent.ToString & " sec")
                If rc Then
                    'output meta-information
                    TextMsgToLog("<!--data-->")
                    'output files count
                    TextMsgToLog("FilesCount=" & m_saOutFilesList.Count)
                    'output file list
                    Dim i As Integer = 1
                    For Each sFile As String In m_saOutFilesList
                        ' Entries are numbered from 1. For example, FilesCount=2 is followed by
                        ' f1="…" and f2="…".
                        TextMsgToLog("f" & i & "=""" & sFile & """")
                        i = i + 1
                    Next
                    TextMsgToLog("<!--/data-->")
                    SpannedMsgToLog("OLCloseHelperApp( 'success' )")
                    SpannedMsgToLog("------------------------------")
                    ExitProcess(0)
                Else
                    'output general error information
                    SpannedMsgToLog("OLCloseHelperApp( 'FAIL!' )")
                    SpannedMsgToLog("------------------------------")
                    ExitProcess(1)
                End If
            Case Else
                CloseHelperApp(rc)
        End Select
    End Sub

End Class
