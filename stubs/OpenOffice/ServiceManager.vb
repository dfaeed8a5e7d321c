' Stand-in for the office suite's automation server (com.sun.star.ServiceManager), not its code:
' only the members OOHelper calls. Calls are recorded in the stub journal (see StubJournal).
Imports System.IO
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("com.sun.star")>

<ProgId("com.sun.star.ServiceManager")>
Public Class ServiceManager
    Public Function createInstance(ByVal sService As String) As Object
        If sService = "com.sun.star.frame.Desktop" Then Return New Desktop()
        Throw New COMException("Unknown service '" & sService & "'.")
    End Function

    Public Function Bridge_GetStruct(ByVal sStruct As String) As Object
        If sStruct = "com.sun.star.beans.PropertyValue" Then Return New PropertyValue()
        Throw New COMException("Unknown struct '" & sStruct & "'.")
    End Function
End Class

Public Class PropertyValue
    Public Name As String
    Public Value As Object

    ''' <summary>
    ''' The value of the named property in a property list, or Nothing. An empty entry is refused:
    ''' it is no PropertyValue.
    ''' </summary>
    Public Shared Function Find(ByVal aProps As Object(), ByVal sName As String) As Object
        If Array.IndexOf(aProps, Nothing) >= 0 Then Throw New COMException("An entry of the property list is empty.")
        For Each oProp As PropertyValue In aProps
            If oProp.Name = sName Then Return oProp.Value
        Next
        Return Nothing
    End Function
End Class

Public Class Desktop
    Public Function loadComponentFromURL(ByVal sURL As String, ByVal sFrame As String, ByVal nFlags As Integer, ByVal aProps As Object()) As Object
        Dim sFile As String = New Uri(sURL).LocalPath
        If Not File.Exists(sFile) Then Throw New COMException("URL seems to be an unsupported one: '" & sURL & "'.")
        Dim oDoc As New Document(sFile)
        Journal.Record("loadComponentFromURL", "File=" & sFile, "Pages=" & oDoc.m_aPages.Count, "ReadOnly=" & Convert.ToString(PropertyValue.Find(aProps, "ReadOnly")), "Hidden=" & Convert.ToString(PropertyValue.Find(aProps, "Hidden")))
        Return oDoc
    End Function

    Public Sub terminate()
        Journal.Record("terminate")
    End Sub
End Class

Public Class Document
    Friend m_sFile As String
    Friend m_aPages As List(Of String)
    Private m_sPrinter As String = ""

    Friend Sub New(ByVal sFile As String)
        Me.m_sFile = sFile
        Me.m_aPages = StubDocument.Pages(sFile)
    End Sub

    Public Sub setPrinter(ByVal aProps As Object())
        Me.m_sPrinter = Convert.ToString(PropertyValue.Find(aProps, "Name"))
    End Sub

    Public Sub Print(ByVal aProps As Object())
        ' Nothing is printed here and the Pages range is only recorded, unlike OpenOffice, which
        ' prints the chosen pages on the set printer.
        Journal.Record("Print", "Printer=" & Me.m_sPrinter, "CopyCount=" & Convert.ToString(PropertyValue.Find(aProps, "CopyCount")), "Collate=" & Convert.ToString(PropertyValue.Find(aProps, "Collate")), "Pages=" & Convert.ToString(PropertyValue.Find(aProps, "Pages")), "Wait=" & Convert.ToString(PropertyValue.Find(aProps, "Wait")))
    End Sub

    Public Sub storeToURL(ByVal sURL As String, ByVal aProps As Object())
        Dim sTarget As String = New Uri(sURL).LocalPath
        Dim sFilter As String = Convert.ToString(PropertyValue.Find(aProps, "FilterName"))
        If File.Exists(sTarget) And Not True.Equals(PropertyValue.Find(aProps, "Overwrite")) Then Throw New COMException("'" & sTarget & "' exists.")
        ' The target gets one line of text naming the filter, not a file in that filter's format.
        StubDocument.WriteTarget(sTarget, sFilter & " of " & Me.m_sFile & ", " & Me.m_aPages.Count & " pages")
        Journal.Record("storeToURL", "Target=" & sTarget, "FilterName=" & sFilter)
    End Sub

    Public Sub Close(ByVal bDeliverOwnership As Boolean)
        Journal.Record("Close", "File=" & Me.m_sFile)
    End Sub
End Class
