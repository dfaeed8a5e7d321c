' Stand-in for the CAD program's automation server (AutoCAD.Application and its versioned ProgID),
' not its code: only the members ACADHelper calls. Calls are recorded in the stub journal (see
' StubJournal). A drawing is its file's non-empty lines: Width is the longest line's length,
' Height the number of lines. It is in model space unless its first line is "paper".
Imports System.IO
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("AutoCAD")>

<ProgId("AutoCAD.Application")>
Public Class Application
    Public Visible As Boolean = True
    Public Documents As Documents
    Public ActiveDocument As Document
    Public Preferences As New Preferences
    Private m_sVersion As String

    Public Sub New()
        Me.New("24.0")
    End Sub

    Protected Sub New(ByVal sVersion As String)
        Me.m_sVersion = sVersion
        Me.Documents = New Documents(Me)
    End Sub

    Public ReadOnly Property Version As String
        Get
            Return Me.m_sVersion
        End Get
    End Property

    Public Sub Quit()
        Journal.Record("Quit")
    End Sub
End Class

<ProgId("AutoCAD.Application.20")>
Public Class Application20 : Inherits Application
    Public Sub New()
        MyBase.New("20.0")
    End Sub
End Class

Public Class Preferences
    Public [System] As New PreferencesSystem
    Public OpenSave As New PreferencesOpenSave
End Class

Public Class PreferencesSystem
    Public ShowWarningMessages As Boolean = True
    Public EnableStartupDialog As Boolean = True
End Class

Public Class PreferencesOpenSave
    Public XrefDemandLoad As Integer = 2
End Class

Public Class Documents
    Private m_oApp As Application
    Private m_aDocuments As New List(Of Document)

    Friend Sub New(ByVal oApp As Application)
        Me.m_oApp = oApp
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Me.m_aDocuments.Count
        End Get
    End Property

    Public Function Add() As Object
        Dim oDoc As New Document(Me, "Drawing" & (Me.m_aDocuments.Count + 1) & ".dwg", New List(Of String))
        Journal.Record("Add", "Name=" & oDoc.Name)
        Return Me.Opened(oDoc)
    End Function

    Public Function Open(ByVal Name As String, ByVal [ReadOnly] As Boolean) As Object
        If Not File.Exists(Name) Then Throw New COMException("File '" & Name & "' not found.")
        Dim oDoc As New Document(Me, Name, StubDocument.Pages(Name))
        Journal.Record("Open", "File=" & Name, "ReadOnly=" & [ReadOnly], "Width=" & oDoc.Width, "Height=" & oDoc.Height)
        Return Me.Opened(oDoc)
    End Function

    Private Function Opened(ByVal oDoc As Document) As Document
        Me.m_aDocuments.Add(oDoc)
        Me.m_oApp.ActiveDocument = oDoc
        Return oDoc
    End Function

    Friend Sub Remove(ByVal oDoc As Document)
        Me.m_aDocuments.Remove(oDoc)
        If Me.m_oApp.ActiveDocument Is oDoc Then Me.m_oApp.ActiveDocument = Me.m_aDocuments.LastOrDefault()
    End Sub

    Friend Sub Activate(ByVal oDoc As Document)
        Me.m_oApp.ActiveDocument = oDoc
    End Sub

    Public Sub Close()
        For Each oDoc As Document In Me.m_aDocuments.ToArray()
            oDoc.Close(False)
        Next
    End Sub
End Class

Public Class Layout
    Public Name As String
    Public PlotType As Integer
    Public UseStandardScale As Boolean
    Public StandardScale As Integer
    Public CenterPlot As Boolean
    Public PlotRotation As Integer
End Class

Public Class Space
    Public Layout As Layout
End Class

Public Class Plot
    Private m_oDoc As Document
    Public QuietErrorMode As Boolean

    Friend Sub New(ByVal oDoc As Document)
        Me.m_oDoc = oDoc
    End Sub

    ''' <summary>
    ''' Nothing is sent to the device in this stub. The call only checks the name and records the
    ''' active layout's settings, while AutoCAD plots the active layout on that device.
    ''' </summary>
    Public Function PlotToDevice(ByVal plotConfig As String) As Boolean
        If Not Journal.IsPrinterInstalled(plotConfig) Then Throw New COMException("Plot device '" & plotConfig & "' not found.")
        Dim oLayout As Layout = If(Me.m_oDoc.ActiveSpace = 0, Me.m_oDoc.PaperSpace, Me.m_oDoc.ModelSpace).Layout
        Journal.Record("PlotToDevice", "Printer=" & plotConfig, "Layout=" & oLayout.Name, "PlotType=" & oLayout.PlotType, "UseStandardScale=" & oLayout.UseStandardScale, "StandardScale=" & oLayout.StandardScale, "CenterPlot=" & oLayout.CenterPlot, "PlotRotation=" & oLayout.PlotRotation, "QuietErrorMode=" & Me.QuietErrorMode)
        Return True
    End Function
End Class

Public Class Document
    Public Name As String
    Public ActiveSpace As Integer
    Public PaperSpace As New Space With {.Layout = New Layout With {.Name = "Layout1"}}
    Public ModelSpace As New Space With {.Layout = New Layout With {.Name = "Model"}}
    Public Plot As Plot
    Private m_oDocuments As Documents
    Private m_aLines As List(Of String)
    Private m_aVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal oDocuments As Documents, ByVal sName As String, ByVal aLines As List(Of String))
        Me.m_oDocuments = oDocuments
        Me.Name = sName
        Me.m_aLines = aLines
        Me.ActiveSpace = If(aLines.Count > 0 AndAlso aLines(0).Trim().ToLower() = "paper", 0, 1)
        Me.Plot = New Plot(Me)
    End Sub

    Public ReadOnly Property Width As Integer
        Get
            Return If(Me.m_aLines.Count = 0, 0, Me.m_aLines.Max(Function(s) s.Length))
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return Me.m_aLines.Count
        End Get
    End Property

    Public Sub Activate()
        Me.m_oDocuments.Activate(Me)
    End Sub

    ''' <summary>
    ''' Any name is stored here without a check, unlike AutoCAD, which refuses a name that is not a
    ''' system variable.
    ''' </summary>
    Public Sub SetVariable(ByVal Name As String, ByVal Value As Object)
        Me.m_aVariables(Name) = Value
    End Sub

    ''' <summary>
    ''' SaveChanges is only recorded, so a True value writes no file in this stub, unlike AutoCAD,
    ''' which saves the drawing before closing it.
    ''' </summary>
    Public Sub Close(ByVal SaveChanges As Boolean)
        Me.m_oDocuments.Remove(Me)
        Journal.Record("Close", "Name=" & Me.Name, "SaveChanges=" & SaveChanges)
    End Sub
End Class
