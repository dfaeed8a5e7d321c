Imports System.IO
Imports System.Text

Public Class CLogging
    Private m_sLogFilePath As String

    ''' <summary>
    ''' Each entry is indented by two spaces.
    ''' </summary>
    Public Sub _Log(ByVal logMessage As String, ByVal w As TextWriter)
        ' Write a message to the text writer.
        w.WriteLine("  {0}", logMessage)
    End Sub '_Log

    Public Sub SetLogFilePath(str As String)
        ' Strips spaces and CR/LF, which often trail a path read from input.
        m_sLogFilePath = str.Trim(" "c, ChrW(13), ChrW(10))
    End Sub

    Public Sub MsgToConsole(msg As String)
        Console.WriteLine(msg)
    End Sub

    Public Function GetFileDirectory(ByRef sSrcPath As String) As String
        'Получаем имя каталога пути
        Dim nPos As Integer = sSrcPath.LastIndexOf("\")
        If nPos < 0 Then
            Return ""
        End If
        ' "C:\a\b.txt" gives "C:\a". A path with no backslash gives "".
        GetFileDirectory = sSrcPath.Substring(0, nPos)
    End Function    'GetFileDirectory

    ''' <summary>
    ''' True if the folder already exists. CreateDirectory also makes any missing parent folders.
    ''' </summary>
    Public Function CreateFolder(ByRef sFolderPath As String) As Boolean
        'Создаем путь к файлу
        If System.IO.Directory.Exists(sFolderPath) Then
            Return True
        End If
        Try
            System.IO.Directory.CreateDirectory(sFolderPath)
            If System.IO.Directory.Exists(sFolderPath) Then
                Return True
            End If
        Catch ex As Exception
            ErrorMsgToLog("CreateFolder('" & sFolderPath & "') FAILED! Exception message: '" & ex.Message & "'")
        End Try
        Return False
    End Function    'CreateFolder

    Public Sub TextMsgToLog(msg As String)
        ' Write a message to the log file
        If IsNothing(m_sLogFilePath) Then
            Return
        End If
        ' "no" or "*" switches logging off, as does a path that was never set.
        If m_sLogFilePath = "no" Or m_sLogFilePath = "*" Then
            Return
        End If
        Dim sDir As String = GetFileDirectory(m_sLogFilePath)
        Try
            ' The folder is made here, not by CreateFolder, whose error would be logged back into
            ' this method; "" is the current folder.
            If sDir.Length <> 0 Then Directory.CreateDirectory(sDir)
            ' The file is opened in append mode and closed for each message. Write errors are
            ' swallowed so logging never stops the caller.
            Using w As StreamWriter = New StreamWriter(m_sLogFilePath, True, Encoding.UTF8)
                _Log(msg, w)
            End Using
        Catch ex As Exception
        End Try
    End Sub 'TextMsgToLog

    Public Sub SpannedMsgToLog(msg As String)
        ' Write a message to the Spaned log file
        TextMsgToLog("<span>" & msg & " (" & Now().ToLocalTime().ToString() & ")</span>")
    End Sub

    Public Sub ErrorMsgToLog(msg As String)
        ' Write an error message to the Spaned log file
        TextMsgToLog("<span style=""background-color:#ff0000;color:#FFFFFF;"">" & msg & "</span>")
    End Sub

    Public Function GetLogPath() As String
        Return m_sLogFilePath
    End Function

End Class
