Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' The base of every helper's processor: the action names, the COM server the run works with, and
''' the end of the run (CloseHelperApp writes the result to the log and ends the process).
''' </summary>
Public Class CCommon : Inherits CFileTools
    Public Const m_sPRINT As String = "print"
    Public Const m_sCONVERT As String = "convert"
    Public Const m_sGETINFO As String = "getinfo"
    Public Const m_sUNPACK As String = "unpack"
    Public Const m_sDOWNLOAD As String = "download"

    Public m_sHelperAction As String = ""
    ''' <summary>
    ''' Pages (or slides, sheets, files) the run handled; CloseHelperApp reports it in the data block.
    ''' </summary>
    Public m_ProcessedPagesCounter As Integer = 0
    Public m_HelperStartTime As Date = Now.ToLocalTime
    ''' <summary>
    ''' True: always create a new server; False: use a running instance first.
    ''' </summary>
    Public m_bOlwaysCreateNewCOMServerInstance As Boolean = True

    Public Delegate Function COMServerQuit(ByVal x As Object) As Boolean

    Public Enum iCOMServerCreationStatus
        nNone       'no server requested yet, or it is released
        nGetObject  'a running instance is used
        nCreateObject 'this run created the server
    End Enum

    Private m_COMServer As Object = Nothing
    Private m_COMServerQuit As COMServerQuit = Nothing
    Private m_nCOMServerCreationStatus As iCOMServerCreationStatus = iCOMServerCreationStatus.nNone

    Sub New()
        MyBase.New(Nothing)
    End Sub
    Sub New(ByVal sHelperID As String)
        MyBase.New(sHelperID)
    End Sub

    ''' <summary>
    ''' Uses a running instance first unless m_bOlwaysCreateNewCOMServerInstance, else creates one.
    ''' quit is called by ReleaseCOMServerObject for a server this run created.
    ''' </summary>
    Public Function GetCOMServerObject(ByVal sProgID As String, ByVal quit As COMServerQuit) As Object
        Me.m_COMServerQuit = quit
        If Not Me.m_bOlwaysCreateNewCOMServerInstance Then
            Try
                Me.m_COMServer = GetObject(, sProgID)
                Me.m_nCOMServerCreationStatus = iCOMServerCreationStatus.nGetObject
                Me.SpannedMsgToLog("GetCOMServerObject(): running instance of '" & sProgID & "' is used.")
                Return Me.m_COMServer
            Catch ex As Exception
                Me.SpannedMsgToLog("GetCOMServerObject(): no running instance of '" & sProgID & "' (" & ex.Message & ").")
            End Try
        End If
        Me.m_COMServer = CreateObject(sProgID)
        Me.m_nCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
        Me.SpannedMsgToLog("GetCOMServerObject(): new instance of '" & sProgID & "' is created.")
        Return Me.m_COMServer
    End Function

    Public Function GetCOMServerCreationStatus() As iCOMServerCreationStatus
        Return Me.m_nCOMServerCreationStatus
    End Function

    ''' <summary>
    ''' Quits only a server this run created; a running instance that was borrowed stays open.
    ''' </summary>
    Public Sub ReleaseCOMServerObject()
        If IsNothing(Me.m_COMServer) Then Exit Sub
        Try
            If Me.m_nCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject And Not IsNothing(Me.m_COMServerQuit) Then
                Me.m_COMServerQuit(Me.m_COMServer)
            End If
            If Me.IsComObject(Me.m_COMServer) Then Me.FinalReleaseComObject(Me.m_COMServer)
        Catch ex As Exception
            Me.ErrorMsgToLog("ReleaseCOMServerObject() failed! Exception message: '" & ex.Message & "'")
        End Try
        Me.m_COMServer = Nothing
        Me.m_nCOMServerCreationStatus = iCOMServerCreationStatus.nNone
    End Sub

    ''' <summary>
    ''' True for a COM object, and for a managed stand-in of one: an object of an assembly that says
    ''' it was imported from a type library.
    ''' </summary>
    Public Function IsComObject(ByVal o As Object) As Boolean
        If IsNothing(o) Then Return False
        If Marshal.IsComObject(o) Then Return True
        Return o.GetType().Assembly.IsDefined(GetType(ImportedFromTypeLibAttribute), False)
    End Function

    Public Function FinalReleaseComObject(ByVal o As Object) As Integer
        If Not Marshal.IsComObject(o) And Me.IsComObject(o) Then Return 0 'a stand-in holds no COM references
        Return Marshal.FinalReleaseComObject(o)
    End Function

    ''' <summary>
    ''' Type.GetTypeFromProgID first; where the platform has no COM registry, the class marked with
    ''' that ProgId in the program or an assembly in its folder.
    ''' </summary>
    Public Function GetTypeFromProgID(ByVal sProgID As String, Optional ByVal bThrowOnError As Boolean = False) As Type
        Try
            Return Type.GetTypeFromProgID(sProgID, bThrowOnError)
        Catch ex As NotImplementedException
        End Try
        ' The program's folder, not its references: the compiler drops a reference no code names.
        Dim aAssemblies As New List(Of Assembly) From {Assembly.GetEntryAssembly()}
        For Each sDll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Try
                aAssemblies.Add(Assembly.LoadFrom(sDll))
            Catch ex As Exception
            End Try
        Next
        For Each oAssembly As Assembly In aAssemblies
            For Each oType As Type In oAssembly.GetTypes()
                Dim oProgID As ProgIdAttribute = CType(Attribute.GetCustomAttribute(oType, GetType(ProgIdAttribute)), ProgIdAttribute)
                If Not IsNothing(oProgID) AndAlso String.Compare(oProgID.Value, sProgID, True) = 0 Then Return oType
            Next
        Next
        If bThrowOnError Then Throw New COMException("Class '" & sProgID & "' is not registered.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike GetProcessableDocumentFile(sFile), always a fresh copy (in a sHelperID folder of the
    ''' helper folder), so the caller may delete what it gets. "" on failure.
    ''' </summary>
    Public Overloads Function GetProcessableDocumentFile(ByRef sFile As String, ByVal sHelperID As String) As String
        Try
            If Not Me.IsFileExists(sFile) Then Throw New Exception("'" & sFile & "' not found.")
            Dim sDst As String = Me.CreateUnicueFileName(Me.CombinePath(Me.CombinePath(Me.GetHelperFolderPath(), sHelperID), Me.GetFileNameExt(sFile)))
            If Not LongFilePathIO.CopyFile(sFile, sDst) Then Throw New Exception("Unable to copy file '" & sFile & "' to '" & sDst & "'.")
            File.SetAttributes(sDst, RemoveAttribute(File.GetAttributes(sDst), FileAttributes.Hidden Or FileAttributes.ReadOnly))
            Me.SpannedMsgToLog("GetProcessableDocumentFile() successfuly returned: '" & sDst & "'")
            Return sDst
        Catch ex As Exception
            Me.ErrorMsgToLog("GetProcessableDocumentFile() failed! Exception message: '" & ex.Message & "'.")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Cleans the helper folder, writes the time spent, the data block (on success) and the result
    ''' to the log, and ends the process: exit code 0 on success, 1 on failure. It never returns.
    ''' </summary>
    Public Sub CloseHelperApp(Optional ByVal rc As Boolean = False)
        Me.SpannedMsgToLog("CloseHelperApp() begins")
        Me.Clean()
        Me.SpannedMsgToLog("TimeSpent= " & CInt((Now.ToLocalTime - Me.m_HelperStartTime).TotalSeconds) & " sec")
        If rc Then
            Me.TextMsgToLog("<!--data-->")
            Me.TextMsgToLog("ProcessedPages=" & Me.m_ProcessedPagesCounter)
            Me.TextMsgToLog("<!--/data-->")
            Me.SpannedMsgToLog("CloseHelperApp( 'success' )")
        Else
            Me.SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
        End If
        Me.SpannedMsgToLog("------------------------------")
        Me.ExitProcess(If(rc, 0, 1))
    End Sub

    Public Sub ExitProcess(ByVal nExitCode As Integer)
        Environment.Exit(nExitCode)
    End Sub
End Class
