' Provides file helpers: splitting paths into folder, name and extension, making unique file
' names, copying, moving and deleting files, detecting a text file's encoding, and editing
' attributes and access rules. Its central path is GetProcessableDocumentFile, which either
' returns the given file or copies it into a helper folder under a name from CreateUnicueFileName
' and then clears Hidden and ReadOnly on the copy. The helper folder is shared state: it is made
' lazily under the temp folder or set from outside, and m_bHelperFolderOwner records whether Clean
' may delete it. Outcomes and failures go to the log inherited from CLogging.
Option Strict On
Imports System.IO
Imports System.Security.AccessControl
Imports System.IO.File
Imports System.Security.Permissions
Imports System.Text

Public Class CFileTools
    Inherits CLogging
    ''' <summary>
    ''' Folder that receives processable copies; it stays Nothing until GetHelperFolderPath,
    ''' GetProcessableDocumentFile or SetHelperFolderPath sets it.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Prefix for the random temp folder names made by GetProcessableFolder.
    ''' </summary>
    Private m_sHelperID As String = Nothing
    ''' <summary>
    ''' True only when this instance made m_sHelperFolder itself, which is what lets Clean delete
    ''' it.
    ''' </summary>
    Private m_bHelperFolderOwner As Boolean = False
    ''' <summary>
    ''' Length limit shared by CreateUnicueFileName, which trims names to fit it, and
    ''' ValidatePathLength, which decides whether a document must be copied.
    ''' </summary>
    Private Const m_nMaxPathLen As Integer = 218
    Public Sub New(sHelperID As String)
        m_sHelperID = sHelperID
    End Sub
    ''' <summary>
    ''' Returns the text from the last dot onward, dot included. Returns "" when the file name has
    ''' no dot (a dot in a folder name does not count) and Nothing for Nothing.
    ''' </summary>
    Public Function GetFileExt(ByRef sSrcPath As String) As String
        If IsNothing(sSrcPath) Then
            Return Nothing
        End If
        Dim nPos As Integer = sSrcPath.LastIndexOf(".")
        ' For 'C:\a.b\file' the last dot is at 4 and the last backslash at 6, so the dot belongs
        ' to a folder and '' is returned; with no dot, -1 can never exceed the backslash index.
        If nPos <= sSrcPath.LastIndexOf("\") Then
            Return ""
        End If
        GetFileExt = sSrcPath.Substring(nPos)
    End Function
    Public Function GetFileNameExt(ByRef sSrcPath As String) As String
        'Получаем имя файла с расширением
        If IsNothing(sSrcPath) Then
            Return Nothing
        End If
        ' With no backslash, LastIndexOf gives -1 and the whole string is returned; a path ending
        ' in a backslash gives ''.
        GetFileNameExt = sSrcPath.Substring(sSrcPath.LastIndexOf("\") + 1)
    End Function    'GetFileNameExt
    Public Function GetFileName(ByRef sSrcPath As String) As String
        'Получаем имя файла без расширения
        Dim nPos As Integer
        Dim s As String = GetFileNameExt(sSrcPath)
        If IsNothing(s) Then
            Return Nothing
        End If
        ' Only the last dot splits, so 'a.tar.gz' gives 'a.tar' and '.cfg' gives ''.
        nPos = s.LastIndexOf(".")
        If 0 > nPos Then
            Return s
        End If
        Return s.Substring(0, nPos)
    End Function
    ''' <summary>
    ''' Builds a path in the source's folder that does not yet exist, trimming the name so the full
    ''' path fits m_nMaxPathLen and appending ' (1)', ' (2)' and so on until the name is free; by
    ''' default an empty file is created at once to claim the name.
    ''' </summary>
    Public Function CreateUnicueFileName(ByRef sSrcPath As String, Optional ByVal bCreateFile As Boolean = True) As String
        Dim sFolder As String = GetFileDirectory(sSrcPath)
        Dim sFileExt As String = GetFileExt(sSrcPath)
        Dim sFileName As String = GetFileName(sSrcPath)
        ' A path without a backslash yields an empty folder here, which CreateFolder does not
        ' accept, so such input throws.
        If Not CreateFolder(sFolder) Then
            Throw New Exception("CreateUnicueFileName() is unable to create folder '" & sFolder & "'!")
        End If
        ' For folder 'C:\t' (4 characters) and '.cdr' (4 characters) the name may keep 218 - (4 +
        ' 1 + 4) = 209 characters; the 1 is the separator Path.Combine adds.
        Dim nMaxNameLen As Integer = m_nMaxPathLen - (sFolder.Length + 1 + sFileExt.Length)
        If 1 > nMaxNameLen Then
            Throw New Exception("CreateUnicueFileName() is unable to create file in folder '" & sFolder & "'. Full path length is more than 259 characters!")
        End If
        ' CMath.Minimum is late-bound and returns Object, hence the CInt.
        CreateUnicueFileName = CombinePath(sFolder, sFileName.Substring(0, CInt(CMath.Minimum(sFileName.Length, nMaxNameLen))) & sFileExt)
        Dim nCount As Integer = 1
        Do While IsFileExists(CreateUnicueFileName)
            Dim sToAdd As String = " (" & nCount & ")"
            ' The limit is recomputed each round because the suffix can grow, for example from '
            ' (9)' to ' (10)', taking one more character from the name.
            nMaxNameLen = m_nMaxPathLen - (sFolder.Length + 1 + sToAdd.Length + sFileExt.Length)
            CreateUnicueFileName = CombinePath(sFolder, sFileName.Substring(0, CInt(CMath.Minimum(sFileName.Length, nMaxNameLen))) & sToAdd & sFileExt)
            nCount += 1
        Loop
        If bCreateFile Then
            ' Close releases the handle at once so the caller can open or overwrite the empty
            ' placeholder.
            File.Create(CreateUnicueFileName).Close()
        End If
    End Function
    Public Function IsFileExists(ByRef sSrcPath As String) As Boolean
        Return LongFilePathIO.Exists(sSrcPath)
    End Function
    Public Function CanReadTheFile(ByRef sSrcPath As String) As Boolean
        'Проверка наличия файла на диске
        If Not IsFileExists(sSrcPath) Then
            ErrorMsgToLog("CanReadTheFile() failed! '" & sSrcPath & "' not exist.")
            Return False
        End If
        Try
            ' Success requires opening for both reading and writing; an exception counts as
            ' failure and is logged.
            If LongFilePathIO.CanOpenReadWrite(sSrcPath) Then
                SpannedMsgToLog("CanOpenReadWrite() succeed.")
                Return True
            End If
        Catch ex As Exception
            ErrorMsgToLog("CanReadTheFile() failed! Exception message: '" & ex.Message & "'.")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Compares the leading bytes with each encoding's byte order mark and falls back to
    ''' Encoding.Default. The array needs at least four elements, since VB And does not
    ''' short-circuit and later tests read index 3. The four-byte UTF32 test must stay ahead of the
    ''' two-byte Unicode test, which shares its first two bytes and would otherwise claim UTF32
    ''' files.
    ''' </summary>
    Public Function DetectEncodingFromBom(BOMBytes As Byte()) As Encoding
        If BOMBytes(0) = &H2B And BOMBytes(1) = &H2F And BOMBytes(2) = &H76 Then
            Return Encoding.UTF7
        ElseIf BOMBytes(0) = &HEF And BOMBytes(1) = &HBB And BOMBytes(2) = &HBF Then
            Return Encoding.UTF8
        ElseIf BOMBytes(0) = &HFE And BOMBytes(1) = &HFF Then
            Return Encoding.BigEndianUnicode
        ElseIf BOMBytes(0) = &HFF And BOMBytes(1) = &HFE And BOMBytes(2) = 0 And BOMBytes(3) = 0 Then
            Return Encoding.UTF32
        ElseIf BOMBytes(0) = &HFF And BOMBytes(1) = &HFE Then
            Return Encoding.Unicode
        ElseIf BOMBytes(0) = 0 And BOMBytes(1) = 0 And BOMBytes(2) = &HFE And BOMBytes(3) = &HFF Then
            Return Encoding.GetEncoding(12001)
        Else
            Return Encoding.Default
        End If
    End Function ' DetectEncodingFromBom

    Public Function GetTXTFileEncoding(ByRef sPath As String) As Encoding
        ' New Byte(4) has five elements; only the first four are filled.
        Dim testBytes As Byte() = New Byte(4) {}
        Dim FoundEncoding As Encoding = Encoding.ASCII
        Try
            Using oInputStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
                ' Files shorter than four bytes, short reads and open errors all fall back to
                ' ASCII; open errors are only logged.
                If oInputStream.Length < 4 Then
                    Return FoundEncoding
                End If
                'Read the start of the file to test to see if it has a BOM
                If oInputStream.Read(testBytes, 0, 4) <> 4 Then
                    Return FoundEncoding
                End If
                FoundEncoding = DetectEncodingFromBom(testBytes)
                SpannedMsgToLog("GetTXTFileEncoding(): '" & FoundEncoding.ToString & "' encoding detected.")
            End Using
        Catch ex As Exception
            ErrorMsgToLog("GetTXTFileEncoding(): failed! Exception text: '" & ex.Message & "'")
        End Try
        Return FoundEncoding
    End Function ' GetTXTFileEncoding

    Public Function CopyFile(ByRef sSrcPath As String, ByRef sDstPath As String) As Boolean
        If Not IsFileExists(sSrcPath) Then
            ErrorMsgToLog("CopyFile() FAILED: File '" & sSrcPath & "' is not found!")
        End If
        ' The destination folder is created first so the copy cannot fail for want of it.
        If CreateFolder(GetFileDirectory(sDstPath)) Then
            If LongFilePathIO.CopyFile(sSrcPath, sDstPath) Then
                SpannedMsgToLog("CopyFile('" & sSrcPath & "', '" & sDstPath & "') succeed.")
                Return True
            End If
        End If
        ErrorMsgToLog("CopyFile('" & sSrcPath & "', '" & sDstPath & "') FAILED!")
        Return False
    End Function 'CopyFile
    Public Function RemoveFile(ByRef sFile As String) As Boolean
        ' A missing file counts as removed, which lets MoveFile clear a destination that may not
        ' exist.
        If Not IsFileExists(sFile) Then
            SpannedMsgToLog("RemoveFile(): File '" & sFile & "' is not found. OK, there is noting to remove!")
            Return True
        End If
        If Win32Interop.DeleteFileW(sFile) Then
            SpannedMsgToLog("RemoveFile() successd. File '" & sFile & "' is removed.")
            Return True
        End If
        ErrorMsgToLog("RemoveFile('" & sFile & "') FAILED!")
        Return False
    End Function

    Public Shared Function RemoveAttribute(attributes As FileAttributes, attributesToRemove As FileAttributes) As FileAttributes
        ' Clears only the given bits: ReadOnly|Hidden (3) without Hidden (2) is 3 And Not 2 = 1,
        ' which is ReadOnly.
        Return CType((CInt(attributes) And (Not CInt(attributesToRemove))), FileAttributes)
    End Function  ' RemoveAttribute

    Public Shared Function AddAttribute(attributes As FileAttributes, attributesToAdd As FileAttributes) As FileAttributes
        Return attributes Or attributesToAdd
    End Function ' AddAttribute

    Public Function GetFileLength(ByRef sFilePath As String) As Long
        Return LongFilePathIO.GetFileSizeEx(sFilePath)
    End Function

    Public Sub Clean()
        ' Only a folder this instance created sets the owner flag. A path given to
        ' SetHelperFolderPath is left on disk.
        If m_bHelperFolderOwner Then
            Try
                If Directory.Exists(m_sHelperFolder) Then
                    System.IO.Directory.Delete(m_sHelperFolder, True)
                    SpannedMsgToLog("Folder '" & m_sHelperFolder & "' is removed.")
                End If
            Catch ex As Exception
                ErrorMsgToLog("Unable to remove folder '" & m_sHelperFolder & "'. Exception message: " & ex.Message)
            End Try
        End If
    End Sub 'Clean
    ''' <summary>
    ''' Picks a random, not yet existing name under the temp folder, prefixed with m_sHelperID, and
    ''' creates it, throwing if creation fails. Ownership is left to the caller; callers that store
    ''' the result in m_sHelperFolder also set m_bHelperFolderOwner.
    ''' </summary>
    Public Function GetProcessableFolder() As String
        Dim sPath As String = Nothing
        Do
            sPath = CombinePath(Path.GetTempPath(), m_sHelperID & "-" & Path.GetRandomFileName())
            If Not System.IO.Directory.Exists(sPath) Then
                Exit Do
            End If
        Loop
        If Not CreateFolder(sPath) Then
            Throw New Exception("Unable to create folder '" & sPath & "'.")
        End If
        GetProcessableFolder = sPath
    End Function
    Public Function GetHelperFolderPath() As String
        If IsNothing(m_sHelperFolder) Then
            ' Created lazily on first request and reused afterwards; this instance owns it, so
            ' Clean may delete it.
            m_sHelperFolder = GetProcessableFolder()
            m_bHelperFolderOwner = True
        End If
        Return m_sHelperFolder
    End Function
    Public Sub SetHelperFolderPath(sPath As String)
        ' Nothing or an empty string is ignored, and the earlier folder is kept. A folder this
        ' instance created is removed first; the given one is not this instance's to remove.
        If IsNothing(sPath) Then
            Return
        End If
        If 0 = sPath.Length Then
            Return
        End If
        Clean()
        m_sHelperFolder = sPath
        m_bHelperFolderOwner = False
    End Sub
    ''' <summary>
    ''' Moves by removing the destination, copying, then removing the source, and returns a boxed
    ''' Boolean. The same-path check compares the path text case-insensitively.
    ''' </summary>
    Public Function MoveFile(ByRef sSrc As String, ByRef sDst As String) As Object
        If Not IsFileExists(sSrc) Then
            ErrorMsgToLog("MoveFile() failed! File '" & sSrc & "' is not found.")
            Return False
        End If
        If String.Compare(sSrc, sDst, True) = 0 Then
            SpannedMsgToLog("MoveFile(): the source and destination files are the same. OK, there is noting to move!")
            Return True
        End If
        ' The destination is removed before copying, so if the copy then fails the old destination
        ' is already gone.
        If Not RemoveFile(sDst) Then
            ErrorMsgToLog("MoveFile() failed! Unable to remove file '" & sDst & "'.")
            Return False
        End If
        If Not CopyFile(sSrc, sDst) Then
            ErrorMsgToLog("MoveFile() failed! Unable to copy file '" & sSrc & "' to '" & sDst & "'.")
            Return False
        End If
        ' A failed source removal is logged but still returns True, since the destination already
        ' holds the copy.
        If Not RemoveFile(sSrc) Then
            ErrorMsgToLog("MoveFile() failed! Unable to remove source file '" & sSrc & "' after copying!")
        End If
        SpannedMsgToLog("MoveFile('" & sSrc & "', '" & sDst & "'): succeed.")
        Return True
    End Function    'MoveFile
    Public Function ClearFileName(sSrcPath As String) As String
        Dim sDstPath As String = sSrcPath
        ' Each listed character becomes '_', so 'a:b?.cdr' becomes 'a_b_.cdr'; backslashes are
        ' replaced too, so pass a bare file name, not a full path.
        Dim arrInvalid As Char() = {"\"c, "/"c, ":"c, "*"c, "?"c, "<"c, ">"c, "|"c, """"c}
        For Each item In arrInvalid
            sDstPath = sDstPath.Replace(CStr(item), "_")
        Next
        Return sDstPath
    End Function    ' ClearFileName
    Public Function CombinePath(sPath1 As String, sPath2 As String) As String
        Return System.IO.Path.Combine(sPath1, sPath2)
    End Function   'CombinePath   
    Public Function ValidatePathLength(sFile As String) As Boolean
        ' Measures the whole string against the same limit CreateUnicueFileName trims to.
        Return (sFile.Length <= m_nMaxPathLen)
    End Function    ' ValidatePathLength

    ''' <summary>
    ''' Read-modify-write of the file's access control list through File.GetAccessControl and
    ''' File.SetAccessControl, imported from System.IO.File; the new rule takes effect only at
    ''' SetAccessControl, and exceptions are not caught here.
    ''' </summary>
    Public Sub AddFileSecurity(fileName As String, account As [String], rights As FileSystemRights, controlType As AccessControlType)
        ' Get a FileSecurity object that represents the 
        ' current security settings.
        Dim fSecurity As FileSecurity = GetAccessControl(fileName)

        ' Add the FileSystemAccessRule to the security settings.
        fSecurity.AddAccessRule(New FileSystemAccessRule(account, rights, controlType))

        ' Set the new access settings.
        SetAccessControl(fileName, fSecurity)
    End Sub   'AddFileSecurity

    ''' <summary>
    ''' Mirrors AddFileSecurity with RemoveAccessRule; exceptions from reading or writing the list
    ''' reach the caller.
    ''' </summary>
    Public Sub RemoveFileSecurity(fileName As String, account As [String], rights As FileSystemRights, controlType As AccessControlType)
        ' Get a FileSecurity object that represents the 
        ' current security settings.
        Dim fSecurity As FileSecurity = GetAccessControl(fileName)

        ' Remove the FileSystemAccessRule from the security settings.
        fSecurity.RemoveAccessRule(New FileSystemAccessRule(account, rights, controlType))

        ' Set the new access settings.
        SetAccessControl(fileName, fSecurity)
    End Sub  'RemoveFileSecurity

    ''' <summary>
    ''' Returns sFile itself when it opens for read-write and its path fits m_nMaxPathLen, otherwise
    ''' a copy in the helper folder; any exception is logged and turns into ''.
    ''' </summary>
    Public Function GetProcessableDocumentFile(ByRef sFile As String) As String 'Возвращает имя файла, полученное путем копирования с приведением пути к правильной длине и имени и снятием атрибута Hidden, если оный имеется
        SpannedMsgToLog("GetProcessableDocumentFile() begins")
        Try
            Dim fa As FileAttributes
            If Not IsFileExists(sFile) Then
                Throw New Exception("'" & sFile & "' not found.")
            End If
            ' VB And evaluates both sides, so CanReadTheFile runs and logs even when the path is
            ' too long.
            If CanReadTheFile(sFile) And ValidatePathLength(sFile) Then
                SpannedMsgToLog("GetProcessableDocumentFile() successfuly returned: '" & sFile & "'")
                Return sFile
            End If
            If IsNothing(m_sHelperFolder) Then
                ' A folder created here is this instance's, so Clean removes it.
                m_sHelperFolder = GetProcessableFolder()
                m_bHelperFolderOwner = True
            End If
            Dim destFileName As String = GetFileNameExt(sFile)
            ' CreateUnicueFileName leaves an empty file at the chosen name, so a later call in the
            ' same folder picks another name; the copy then writes to that path.
            Dim sDst As String = CreateUnicueFileName(CombinePath(m_sHelperFolder, destFileName))

            If Not LongFilePathIO.CopyFile(sFile, sDst) Then
                Throw New Exception("Unable to copy file '" & sFile & "' to '" & sDst & "'.")
            End If

            ' fa is updated after each removal, so clearing ReadOnly writes back a value that
            ' keeps Hidden cleared.
            fa = GetAttributes(sDst)
            If (fa And FileAttributes.Hidden) = FileAttributes.Hidden Then
                ' Removing the Attribute property using bitwise arithmetic.
                fa = RemoveAttribute(fa, FileAttributes.Hidden)
                SetAttributes(sDst, fa)
                SpannedMsgToLog("GetProcessableDocumentFile() : The '" & sDst & "' file is no longer hidden.")
            End If

            If (fa And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                ' Removing the Attribute property using bitwise arithmetic.
                fa = RemoveAttribute(fa, FileAttributes.ReadOnly)
                SetAttributes(sDst, fa)
                SpannedMsgToLog("GetProcessableDocumentFile() : The '" & sDst & "' file is no longer ReadOnly.")
            End If

            ' A failed Demand is only logged; the copy is returned anyway.
            Dim FileIOPerm As New FileIOPermission(FileIOPermissionAccess.Read Or FileIOPermissionAccess.Write, sDst)
            Try
                FileIOPerm.Demand()
            Catch ex As System.Security.SecurityException
                ErrorMsgToLog("GetProcessableDocumentFile(): FileIOPermission changing failed! Exception message: '" & ex.Message & "'.")
            End Try

            SpannedMsgToLog("GetProcessableDocumentFile() successfuly returned: '" & sDst & "'")
            Return sDst
        Catch ex As Exception
            ErrorMsgToLog("GetProcessableDocumentFile() failed! Exception message: '" & ex.Message & "'.")
        End Try
        Return ""
    End Function    'GetProcessableDocumentFile

End Class
