' Stand-in for the mail client's automation server (Outlook.Application), not its code: only the
' members OutlookHelper calls. The inbox is the folder named by HELPER_OUTLOOK_INBOX: its message files
' (.msg, .eml) are unread, those in its subfolder "read" are read. Messages are read and .msg files
' written through the Rebex.Mail replacement (stubs/Rebex). Calls are recorded in the stub journal.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Rebex.Mail
Imports Stubs

<Assembly: ImportedFromTypeLib("Outlook")>

<ProgId("Outlook.Application")>
Public Class Application
    ''' <summary>
    ''' "16.0.0.0", or the value of HELPER_OUTLOOK_VERSION.
    ''' </summary>
    Public ReadOnly Property Version As String
        Get
            Return If(Environment.GetEnvironmentVariable("HELPER_OUTLOOK_VERSION"), "16.0.0.0")
        End Get
    End Property

    Public ReadOnly Property Session As New [NameSpace]()

    Public Function CreateItemFromTemplate(ByVal sFile As String) As MailItem
        Journal.Record("CreateItemFromTemplate", "File=" & sFile)
        Return New MailItem(sFile, False)
    End Function

    Public Sub Quit()
        Journal.Record("Quit")
    End Sub
End Class

Public Class [NameSpace]
    Private Const olFolderInbox As Integer = 6

    Public Function OpenSharedItem(ByVal sFile As String) As MailItem
        Journal.Record("OpenSharedItem", "File=" & sFile)
        Return New MailItem(sFile, False)
    End Function

    Public Function GetDefaultFolder(ByVal nFolder As Integer) As MAPIFolder
        If nFolder <> olFolderInbox Then Throw New COMException("Folder " & nFolder & " is not available.")
        Dim sInbox As String = Environment.GetEnvironmentVariable("HELPER_OUTLOOK_INBOX")
        If String.IsNullOrEmpty(sInbox) Then sInbox = Path.Combine(Path.GetTempPath(), "helper-outlook-inbox")
        Return New MAPIFolder(sInbox)
    End Function
End Class

Public Class MAPIFolder
    Public ReadOnly Items As New List(Of MailItem)

    Friend Sub New(ByVal sFolder As String)
        AddMessages(sFolder, True)
        AddMessages(Path.Combine(sFolder, "read"), False)
    End Sub

    Private Sub AddMessages(ByVal sFolder As String, ByVal bUnRead As Boolean)
        If Not Directory.Exists(sFolder) Then Exit Sub
        For Each sFile As String In Directory.GetFiles(sFolder).OrderBy(Function(s) s, StringComparer.Ordinal)
            Select Case Path.GetExtension(sFile).ToLowerInvariant()
                Case ".msg", ".eml"
                    Items.Add(New MailItem(sFile, bUnRead))
            End Select
        Next
    End Sub
End Class

Public Class MailItem
    Private Const olMSG As Integer = 3
    Private m_sFile As String
    Private m_Mail As New MailMessage()
    Public ReadOnly UnRead As Boolean

    Friend Sub New(ByVal sFile As String, ByVal bUnRead As Boolean)
        If Not File.Exists(sFile) Then Throw New COMException("Cannot open file '" & sFile & "'.")
        m_sFile = sFile
        m_Mail.Load(sFile)
        UnRead = bUnRead
    End Sub

    Public ReadOnly Property Subject As String
        Get
            Return m_Mail.Subject
        End Get
    End Property

    Public Sub SaveAs(ByVal sPath As String, ByVal nType As Integer)
        If nType <> olMSG Then Throw New COMException("Save type " & nType & " is not available.")
        m_Mail.Save(sPath, MailFormat.OutlookMsg)
        Journal.Record("SaveAs", "File=" & m_sFile, "Path=" & sPath, "Type=" & nType)
    End Sub

    ''' <summary>
    ''' Prints on the default printer, as the mail client does.
    ''' </summary>
    Public Sub PrintOut()
        Journal.Record("PrintOut", "File=" & m_sFile, "Subject=" & Subject, "Printer=" & Journal.DefaultPrinterName())
    End Sub

    Public Sub Close(ByVal nSaveMode As Integer)
        Journal.Record("Close", "File=" & m_sFile, "SaveMode=" & nSaveMode)
    End Sub
End Class
