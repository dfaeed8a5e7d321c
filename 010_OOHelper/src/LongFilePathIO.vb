Imports System.IO

''' <summary>
''' The file calls CFileTools makes, in managed code (no Windows DLL is to be had).
''' </summary>
Public Class LongFilePathIO
    Public Shared Function Exists(ByVal sPath As String) As Boolean
        Return File.Exists(sPath)
    End Function

    ''' <summary>
    ''' Throws what opening throws; CanReadTheFile logs it.
    ''' </summary>
    Public Shared Function CanOpenReadWrite(ByVal sPath As String) As Boolean
        Using oStream As New FileStream(sPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Overwrites: CreateUnicueFileName has already created the destination.
    ''' </summary>
    Public Shared Function CopyFile(ByVal sSrcPath As String, ByVal sDstPath As String) As Boolean
        Try
            File.Copy(sSrcPath, sDstPath, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function GetFileSizeEx(ByVal sPath As String) As Long
        Return New FileInfo(sPath).Length
    End Function
End Class

Public Class Win32Interop
    Public Shared Function DeleteFileW(ByVal sPath As String) As Boolean
        Try
            File.Delete(sPath)
            Return Not File.Exists(sPath)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
