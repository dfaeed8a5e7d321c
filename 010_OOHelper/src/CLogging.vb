Imports System.IO

Public Class CLogging
    ''' <summary>
    ''' Nothing, "no" or "*" turns logging off; see TextMsgToLog.
    ''' </summary>
    Private m_sLogFilePath As String

    Sub New()
    End Sub
#Region "Logging"
    Sub _Log(ByVal logMessage As String, ByVal w As TextWriter)
        w.WriteLine("  {0}", logMessage)
    End Sub 'Log

    ''' <summary>
    ''' Surrounding spaces and line breaks are stripped so they do not end up in the file name. A
    ''' Nothing argument throws.
    ''' </summary>
    Public Sub SetLogFilePath(ByVal str As String)
        Me.m_sLogFilePath = str.Trim(New Char() {" "c, ControlChars.Cr, ControlChars.Lf})
    End Sub

    Public Sub MsgToConsole(ByVal msg As String)
        System.Console.WriteLine(msg)
    End Sub

    ''' <summary>
    ''' A backslash or a slash separates; returns "" when there is none. sSrcPath must not be Nothing.
    ''' </summary>
    Public Function GetFileDirectory(ByRef sSrcPath As String) As String
        Dim nDirPos As Integer = sSrcPath.LastIndexOfAny({"\"c, "/"c})
        If nDirPos < 0 Then Return ""
        Return sSrcPath.Substring(0, nDirPos)

    End Function
    ''' <summary>
    ''' True if the folder exists, already or after creating it; exceptions are logged and give
    ''' False.
    ''' </summary>
    Public Function CreateFolder(ByRef sFolderPath As String) As Boolean
        If Directory.Exists(sFolderPath) Then Return True
        Try
            Directory.CreateDirectory(sFolderPath)
            If Directory.Exists(sFolderPath) Then Return True
        Catch ex As Exception
            Me.ErrorMsgToLog("CreateFolder('" & sFolderPath & "') FAILED! Exception message: '" & ex.Message & "'")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens, appends and closes per message, so the file is not held between calls; write errors
    ''' are swallowed so logging never fails the caller.
    ''' </summary>
    Public Sub TextMsgToLog(ByVal msg As String)
        If IsNothing(Me.m_sLogFilePath) Then Exit Sub
        If (Me.m_sLogFilePath = "no") Or (Me.m_sLogFilePath = "*") Then Exit Sub

        Dim sLogFolder As String = Me.GetFileDirectory(Me.m_sLogFilePath)
        Try
            ' The folder is made here, not by CreateFolder, whose error would be logged back into
            ' this method; "" is the current folder.
            If sLogFolder.Length <> 0 Then Directory.CreateDirectory(sLogFolder)
            ' Open the file to which you want to append the values. If the file
            ' does not exist, then log sub will create it.
            Using w As StreamWriter = New StreamWriter(Me.m_sLogFilePath, True, System.Text.Encoding.UTF8)
                ' Write a line of text to the file
                Me._Log(msg, w)
            End Using
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SpannedMsgToLog(ByVal msg As String)
        ' Appends a local timestamp; error lines carry none.
        Me.TextMsgToLog("<span>" & msg & " (" & Now.ToLocalTime.ToString & ")</span>")
    End Sub
    Public Sub ErrorMsgToLog(ByVal msg As String)
        Me.TextMsgToLog("<span style=""background-color:#ff0000;color:#FFFFFF;"">" & msg & "</span>")
    End Sub
    Public Function GetLogPath() As String
        Return Me.m_sLogFilePath
    End Function

#End Region
End Class
