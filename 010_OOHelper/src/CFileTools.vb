' Path parsing, unique naming, copy, move and delete helpers, plus a routine that returns a
' document path ready for processing. That path is the file itself when it opens read-write and
' its path fits 218 characters; otherwise it is a copy in a temporary helper folder. That folder
' is the shared state: GetHelperFolderPath or GetProcessableDocumentFile create it on first need
' under the temp path and mark it owned, SetHelperFolderPath puts in an outside, unowned folder,
' and Clean deletes it only when owned. Outcomes go to the inherited CLogging log; several
' failures come back as False or an empty string, but CreateUnicueFileName and
' GetProcessableFolder throw.
Imports System.IO
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Security.AccessControl
''' <summary> File and folder related helper tools </summary>

Public Class CFileTools : Inherits CLogging
    ''' <summary>
    ''' Stays Nothing until a caller needs the folder; once set, the same folder receives every
    ''' later copy made by GetProcessableDocumentFile.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Put before a dash and a random name to form each temporary folder name made by
    ''' GetProcessableFolder.
    ''' </summary>
    Private m_sHelperID As String = Nothing 'identifier of this COO_Helper derrived class
    ''' <summary>
    ''' Clean deletes m_sHelperFolder only while this is True; only a folder this instance created
    ''' sets it.
    ''' </summary>
    Private m_bHelperFolderOwner As Boolean = False 'is Helper the owner of m_sHelperFolder
    ''' <summary>
    ''' Upper bound on full path length: CreateUnicueFileName shortens the base name so its result
    ''' stays within it, and a longer path fails ValidatePathLength, which makes
    ''' GetProcessableDocumentFile work on a copy.
    ''' </summary>
    Private Const m_nMaxPathLen As Integer = 218

    ''' <summary>
    ''' The ID is only stored here for naming temporary folders; no folder is created until one is
    ''' asked for.
    ''' </summary>
    Sub New(ByVal sHelperID As String)
        Me.m_sHelperID = sHelperID
    End Sub
    ''' <summary>
    ''' The result keeps the leading dot, e.g. "C:\in\doc.txt" gives ".txt"; no dot in the file name
    ''' (one in a folder name does not count) gives "" and Nothing gives Nothing.
    ''' </summary>
    Function GetFileExt(ByRef sSrcPath As String) As String
        If IsNothing(sSrcPath) Then Return Nothing
        Dim nExtPos As Integer = sSrcPath.LastIndexOf(".")
        ' A dot at or before the last separator belongs to a folder; with no dot at all, -1 is
        ' never greater than the separator index (itself -1 when there is none), so "" is
        ' returned. Example: "C:\a.b\c" has its dot at 4 and its last separator at 6, giving "".
        If nExtPos <= sSrcPath.LastIndexOfAny({"\"c, "/"c}) Then Return ""  'no extension
        Return sSrcPath.Substring(nExtPos)
    End Function
    ''' <summary>
    ''' A backslash or a slash counts as a separator; without one the whole string is returned.
    ''' </summary>
    Function GetFileNameExt(ByRef sSrcPath As String) As String
        If IsNothing(sSrcPath) Then Return Nothing
        ' LastIndexOfAny gives -1 without a separator, so Substring(0) returns the whole string;
        ' "C:\in\doc.txt" gives "doc.txt", and a trailing separator gives "".
        Return sSrcPath.Substring(sSrcPath.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function
    Function GetFileName(ByRef sSrcPath As String) As String
        Dim sName As String = Me.GetFileNameExt(sSrcPath)
        If IsNothing(sName) Then Return Nothing
        ' The name holds no separator any more, so the last dot splits off only the extension:
        ' "C:\x\a.tar.gz" gives "a.tar", and ".cfg" gives "".
        Dim nExtPos As Integer = sName.LastIndexOf(".")
        If nExtPos < 0 Then Return sName                    'no extension
        Return sName.Substring(0, nExtPos)
    End Function
    ''' <summary>
    ''' The result keeps the source folder and extension; the base name is cut so that folder,
    ''' separator, name and extension fit m_nMaxPathLen, and " (n)" suffixes from 1 upward are tried
    ''' until no file exists. Example: folder "C:\t" and ".txt" leave 218 - (5 + 4) = 209 characters
    ''' for the name; if "C:\t\a.txt" exists, "C:\t\a (1).txt" and then "C:\t\a (2).txt" are tried.
    ''' </summary>
    Function CreateUnicueFileName(ByRef sSrcPath As String, Optional bCreateFile As Boolean = True) As String

        'Returns new unique file name not the same as an existing one.
        'Create empty file if not exists
        Dim sDir As String = Me.GetFileDirectory(sSrcPath)
        Dim sFileExt As String = Me.GetFileExt(sSrcPath)
        Dim sFileName As String = Me.GetFileName(sSrcPath)
        ' The folder is created before any length check; a bare file name yields an empty folder,
        ' which CreateFolder cannot create, so the method throws here.
        If Not Me.CreateFolder(sDir) Then Throw New System.Exception("CreateUnicueFileName() is unable to create folder '" & sDir & "'!")
        Dim nMaxNameLen As Integer = m_nMaxPathLen - _
            (((sDir.Length) + 1) + sFileExt.Length)
        ' With ".txt", a folder of 213 characters or more leaves no room for a name and throws.
        If nMaxNameLen < 1 Then Throw New System.Exception("CreateUnicueFileName() is unable to create file in folder '" & sDir & "'. Full path length is more than 259 characters!")
        Dim sName As String = Me.CombinePath(sDir, sFileName.Substring(0, CInt(CMath.Minimum(sFileName.Length, nMaxNameLen))) & sFileExt)
        Dim i As Integer = 1
        While (Me.IsFileExists(sName))
            Dim sIdx As String = " (" & i & ")"
            ' The budget shrinks by the suffix length, so with a long base name " (10)" cuts one
            ' more character off it than " (9)".
            nMaxNameLen = m_nMaxPathLen - _
                (((sDir.Length) + 1 + sIdx.Length) + sFileExt.Length)
            sName = Me.CombinePath(sDir, sFileName.Substring(0, CInt(CMath.Minimum(sFileName.Length, nMaxNameLen))) & sIdx & sFileExt)
            i += 1
        End While
        ' With bCreateFile, an empty file is created and closed at the name, so later IsFileExists
        ' checks already see it as taken.
        If bCreateFile Then System.IO.File.Create(sName).Close()
        Return sName
    End Function
    Public Function IsFileExists(ByRef sSrcPath As String) As Boolean
        Return LongFilePathIO.Exists(sSrcPath)
    End Function

    Public Function CanReadTheFile(ByRef sSrcPath As String) As Boolean
        If Not Me.IsFileExists(sSrcPath) Then Me.ErrorMsgToLog("CanReadTheFile() failed! '" & sSrcPath & "' not exist.") : Return False
        Try
            ' True only when LongFilePathIO.CanOpenReadWrite reports success; a False result or an
            ' exception gives False, and the exception is logged.
            If LongFilePathIO.CanOpenReadWrite(sSrcPath) Then Me.SpannedMsgToLog("CanOpenReadWrite() succeed.") : Return True
        Catch ex As Exception
            Me.ErrorMsgToLog("CanReadTheFile() failed! Exception message: '" & ex.Message & "'.")

        End Try
        Return False
    End Function
    'DO NOT USE: it's not the best way, depreciated
    Public Function DetectEncodingFromBom(ByVal BOMBytes() As Byte) As Encoding
        ' Detect byte order mark if any - otherwise assume default
        If ((BOMBytes(0) = &H2B) _
            And (BOMBytes(1) = &H2F) _
            And (BOMBytes(2) = &H76)) Then
            Return Encoding.UTF7
        ElseIf ((BOMBytes(0) = &HEF) _
            And (BOMBytes(1) = &HBB) _
            And (BOMBytes(2) = &HBF)) Then
            Return Encoding.UTF8
        ElseIf ((BOMBytes(0) = &HFE) _
            And (BOMBytes(1) = &HFF)) Then
            Return Encoding.BigEndianUnicode
        ElseIf ((BOMBytes(0) = &HFF) _
            And (BOMBytes(1) = &HFE) _
            And (BOMBytes(2) = &H0) _
            And (BOMBytes(3) = &H0)) Then
            ' This four-byte pattern is tested before the two-byte one that returns Unicode, which
            ' is its prefix; in the reverse order this branch would never be reached.
            Return Encoding.UTF32
        ElseIf ((BOMBytes(0) = &HFF) _
            And (BOMBytes(1) = &HFE)) Then
            Return Encoding.Unicode
        ElseIf ((BOMBytes(0) = &H0) _
            And (BOMBytes(1) = &H0) _
            And (BOMBytes(2) = &HFE) _
            And (BOMBytes(3) = &HFF)) Then
            Return Encoding.GetEncoding(12001)
        Else
            Return Encoding.Default
        End If
    End Function
    'DO NOT USE: it's not the best way, depreciated
    Public Function GetTXTFileEncoding(ByRef sPath As String) As Encoding
        ' ASCII is the result for files shorter than four bytes, short reads and any failure to
        ' open or read.
        Dim FoundEncoding As Encoding = Encoding.ASCII
        ' Declares five bytes (indices 0 to 4); only the first four are filled and inspected.
        Dim aBuf(4) As Byte
        Try
            Using fileStream As System.IO.FileStream = New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                If (fileStream.Length < 4) Then Return FoundEncoding
                If (fileStream.Read(aBuf, 0, 4) <> 4) Then Return FoundEncoding
                FoundEncoding = DetectEncodingFromBom(aBuf)
                Me.SpannedMsgToLog("GetTXTFileEncoding(): '" & FoundEncoding.ToString() & "' encoding detected.")
            End Using
        Catch ex As Exception
            Me.ErrorMsgToLog("GetTXTFileEncoding(): failed! Exception text: '" & ex.Message & "'")
        End Try

        Return FoundEncoding
    End Function
    Public Function CopyFile(ByRef sSrcPath As String, ByRef sDstPath As String) As Boolean
        If Not Me.IsFileExists(sSrcPath) Then Me.ErrorMsgToLog("CopyFile() FAILED: File '" & sSrcPath & "' is not found!")
        ' The destination folder is created first, and the copy runs only if that succeeds; every
        ' failure path ends in the single FAILED log line and False.
        If Me.CreateFolder(Me.GetFileDirectory(sDstPath)) Then
            If LongFilePathIO.CopyFile(sSrcPath, sDstPath) Then
                Me.SpannedMsgToLog("CopyFile('" & sSrcPath & "', '" & sDstPath & "') succeed.")
                Return True
            End If
        End If
        Me.ErrorMsgToLog("CopyFile('" & sSrcPath & "', '" & sDstPath & "') FAILED!")
        Return False
    End Function
    Public Function RemoveFile(ByRef sFile As String) As Boolean
        ' A file that does not exist counts as removed, so MoveFile can clear a destination that
        ' may not be there yet.
        If Not Me.IsFileExists(sFile) Then Me.SpannedMsgToLog("RemoveFile(): File '" & sFile & "' is not found. OK, there is noting to remove!") : Return True

        If Win32Interop.DeleteFileW(sFile) Then
            Me.SpannedMsgToLog("RemoveFile() successd. File '" & sFile & "' is removed.")
            Return True
        End If

        Me.ErrorMsgToLog("RemoveFile('" & sFile & "') FAILED!")
        Return False
    End Function


    Public Shared Function RemoveAttribute(ByVal attributes As FileAttributes, ByVal attributesToRemove As FileAttributes) As FileAttributes
        ' Clears the given flags bit by bit: Hidden Or ReadOnly with Hidden removed leaves
        ' ReadOnly, and removing a flag that is not set changes nothing.
        Return CType(CInt(attributes) And Not CInt(attributesToRemove), FileAttributes)
    End Function 'RemoveAttribute

    Public Shared Function AddAttribute(ByVal attributes As FileAttributes, ByVal attributesToAdd As FileAttributes) As FileAttributes
        Return attributes Or attributesToAdd
    End Function 'AddAttribute

    Function GetFileLength(ByRef sFilePath As String) As Long
        Return LongFilePathIO.GetFileSizeEx(sFilePath)
    End Function

    Sub Clean()
        If Not Me.m_bHelperFolderOwner Then Exit Sub

        Try
            If Not System.IO.Directory.Exists(Me.m_sHelperFolder) Then Exit Sub
            ' A recursive delete removes the folder with every copy made into it; failures are
            ' logged, not thrown, and m_sHelperFolder and the owner flag are not reset here.
            Directory.Delete(Me.m_sHelperFolder, True)
            Me.SpannedMsgToLog("Folder '" & Me.m_sHelperFolder & "' is removed.")
        Catch ex As Exception
            Me.ErrorMsgToLog("Unable to remove folder '" & Me.m_sHelperFolder & "'. Exception message: " & ex.Message)
        End Try
    End Sub
    Public Function GetProcessableFolder() As String
        Dim sFolder As String = Nothing
        ' Draws names under the system temp path, each being m_sHelperID, a dash and a random file
        ' name, until one does not exist as a folder.
        While (True)
            sFolder = CombinePath(Path.GetTempPath(), Me.m_sHelperID & "-" & Path.GetRandomFileName())
            If Not Directory.Exists(sFolder) Then Exit While
        End While
        ' The folder is created but not recorded: a caller that keeps it must set m_sHelperFolder
        ' and the owner flag itself, as GetHelperFolderPath does.
        If Not Me.CreateFolder(sFolder) Then Throw New Exception("Unable to create folder '" & sFolder & "'.")

        Return sFolder
    End Function
    Public Function GetHelperFolderPath() As String
        ' Creates the folder on the first call and takes ownership, so a later Clean removes it;
        ' after that the same path comes back on every call.
        If IsNothing(Me.m_sHelperFolder) Then Me.m_sHelperFolder = Me.GetProcessableFolder() : Me.m_bHelperFolderOwner = True
        Return Me.m_sHelperFolder
    End Function
    Public Sub SetHelperFolderPath(ByVal sPath As String)
        ' Nothing or an empty string keeps the current folder. A folder this instance created is
        ' removed first; the given one is not this instance's to remove.
        If IsNothing(sPath) Then Exit Sub
        If sPath.Length = 0 Then Exit Sub
        ' Clean reads the current m_sHelperFolder, so it must run before that field is
        ' overwritten.
        Me.Clean()
        Me.m_sHelperFolder = sPath
        Me.m_bHelperFolderOwner = False
    End Sub

    Function MoveFile(ByRef sSrc As String, ByRef sDst As String)
        If Not Me.IsFileExists(sSrc) Then Me.ErrorMsgToLog("MoveFile() failed! File '" & sSrc & "' is not found.") : Return False
        ' The same-path check comes before clearing the destination, since RemoveFile(sDst) would
        ' otherwise delete the source; the comparison ignores case, so "C:\A.txt" and "c:\a.txt"
        ' count as the same.
        If String.Compare(sSrc, sDst, True) = 0 Then Me.SpannedMsgToLog("MoveFile(): the source and destination files are the same. OK, there is noting to move!") : Return True
        If Not Me.RemoveFile(sDst) Then Me.ErrorMsgToLog("MoveFile() failed! Unable to remove file '" & sDst & "'.") : Return False
        ' The move is carried out as removing the destination, copying, then deleting the source.
        If Not Me.CopyFile(sSrc, sDst) Then Me.ErrorMsgToLog("MoveFile() failed! Unable to copy file '" & sSrc & "' to '" & sDst & "'.") : Return False
        ' A source that cannot be deleted is only logged; True is still returned with the copy in
        ' place.
        If Not Me.RemoveFile(sSrc) Then Me.ErrorMsgToLog("MoveFile() failed! Unable to remove source file '" & sSrc & "' after copying!")
        Me.SpannedMsgToLog("MoveFile('" & sSrc & "', '" & sDst & "'): succeed.")
        Return True
    End Function
    Public Function ClearFileName(ByVal sSrcPath As String) As String
        Dim sName As String = sSrcPath
        ' Nine characters are replaced, separators included, so a full path collapses into one
        ' name: "C:\a?.txt" gives "C__a_.txt".
        Dim aInvalidChars As Char() = {"\", "/", ":", "*", "?", "<", ">", "|", """"}
        For Each ch As Char In aInvalidChars
            sName = sName.Replace(ch, "_")
        Next
        Return sName
    End Function
    Public Function CombinePath(sPath1 As String, sPath2 As String) As String
        ' Path.Combine returns sPath2 alone when it is rooted, and inserts a separator between the
        ' parts when sPath1 does not end in one.
        Return Path.Combine(sPath1, sPath2)
    End Function
    Function ValidatePathLength(ByVal sFile As String) As Boolean
        ' A path exactly at the limit passes: 218 characters is valid, 219 is not.
        Return (sFile.Length <= m_nMaxPathLen)
    End Function
    ' Add a demand to the access control list (ACL) of the specified file.
    Public Sub AddFileSecurity(ByVal fileName As String, ByVal account As String, ByVal rights As FileSystemRights, ByVal controlType As AccessControlType)
        ' Get a FileSecurity object that represents the
        ' current security settings.
        Dim fSecurity As FileSecurity = File.GetAccessControl(fileName)

        ' Add the FileSystemAccessRule to the security settings.
        fSecurity.AddAccessRule(New FileSystemAccessRule(account, _
            rights, controlType))

        ' Set the new access settings.
        File.SetAccessControl(fileName, fSecurity)

    End Sub

    ''' <summary>
    ''' Mirrors AddFileSecurity: reads the file's ACL, removes the matching rule and writes the ACL
    ''' back.
    ''' </summary>
    Public Sub RemoveFileSecurity(ByVal fileName As String, ByVal account As String, ByVal rights As FileSystemRights, ByVal controlType As AccessControlType)
        ' Get a FileSecurity object that represents the
        ' current security settings.
        Dim fSecurity As FileSecurity = File.GetAccessControl(fileName)

        ' Remove the FileSystemAccessRule from the security settings.
        fSecurity.RemoveAccessRule(New FileSystemAccessRule(account, _
            rights, controlType))

        ' Set the new access settings.
        File.SetAccessControl(fileName, fSecurity)

    End Sub

    ''' <summary>
    ''' Returns sFile unchanged when it can be opened read-write and its path is within the limit;
    ''' otherwise copies it into the helper folder and returns the copy. Any exception, such as a
    ''' missing file or a failed copy, is logged and "" is returned.
    ''' </summary>
    Function GetProcessableDocumentFile(ByRef sFile As String) As String
        Me.SpannedMsgToLog("GetProcessableDocumentFile() begins")

        Try
            If Not Me.IsFileExists(sFile) Then Throw New Exception("'" & sFile & "' not found.")
            ' And evaluates both sides, so ValidatePathLength runs even after CanReadTheFile has
            ' failed; either failure leads to the copy below.
            If (Me.CanReadTheFile(sFile) And Me.ValidatePathLength(sFile)) Then
                'everything is OK
                Me.SpannedMsgToLog("GetProcessableDocumentFile() successfuly returned: '" & sFile & "'")
                Return sFile
            End If

            'Need to create the copy of file
            If IsNothing(Me.m_sHelperFolder) Then Me.m_sHelperFolder = Me.GetProcessableFolder() : Me.m_bHelperFolderOwner = True
            Dim sSrc As String = Me.GetFileNameExt(sFile)
            ' CreateUnicueFileName creates an empty file at a free name in the helper folder, so
            ' same-named files from different folders do not collide: a second "doc.txt" becomes
            ' "doc (1).txt".
            Dim sDst As String = Me.CreateUnicueFileName(Me.CombinePath(Me.m_sHelperFolder, sSrc))
            If Not LongFilePathIO.CopyFile(sFile, sDst) Then Throw New System.Exception("Unable to copy file '" & sFile & "' to '" & sDst & "'.")
            ' nAttributeState carries each change forward, so clearing ReadOnly below writes a
            ' value that already lacks Hidden and does not bring it back.
            Dim nAttributeState As FileAttributes = File.GetAttributes(sDst)
            If ((nAttributeState And FileAttributes.Hidden) = FileAttributes.Hidden) Then
                nAttributeState = RemoveAttribute(nAttributeState, FileAttributes.Hidden)
                File.SetAttributes(sDst, nAttributeState)
                Me.SpannedMsgToLog("GetProcessableDocumentFile() : The '" & sDst & "' file is no longer hidden.")
            End If

            If ((nAttributeState And FileAttributes.ReadOnly) = FileAttributes.ReadOnly) Then
                nAttributeState = RemoveAttribute(nAttributeState, FileAttributes.ReadOnly)
                File.SetAttributes(sDst, nAttributeState)
                Me.SpannedMsgToLog("GetProcessableDocumentFile() : The '" & sDst & "' file is no longer ReadOnly.")
            End If

            ' Demand checks read and write permission for the copy; a SecurityException is only
            ' logged, and the copy is still returned.
            Dim FilePermission As New System.Security.Permissions.FileIOPermission(FileIOPermissionAccess.Read Or FileIOPermissionAccess.Write, sDst)
            Try
                FilePermission.Demand()
            Catch ex As System.Security.SecurityException
                Me.ErrorMsgToLog("GetProcessableDocumentFile(): FileIOPermission changing failed! Exception message: '" & ex.Message & "'.")
            End Try
            Me.SpannedMsgToLog("GetProcessableDocumentFile() successfuly returned: '" & sDst & "'")
            Return sDst
        Catch ex As Exception
            Me.ErrorMsgToLog("GetProcessableDocumentFile() failed! Exception message: '" & ex.Message & "'.")
        End Try
        ' Reached only after an exception; the empty string tells callers that no usable path was
        ' produced.
        Return ""
    End Function

End Class
