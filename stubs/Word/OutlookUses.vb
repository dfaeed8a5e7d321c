' Stand-in for the word processor's automation server (Word.Application), not its code: the members
' OutlookHelper (014) calls beyond WordHelper's, as parts of the Partial classes in WordApplication.vb.
' Setting a range's text edits the document's text, whose non-empty lines are its pages; the documents
' have no fields and no tables. Saves and field updates are recorded in the stub journal.
Imports System.IO
Imports Stubs

Partial Public Class Application
    Public ReadOnly Property Selection As New Selection
End Class

Partial Public Class Document
    Public ReadOnly Property PageSetup As New PageSetup

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return Me.m_oWindow
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    ''' <summary>
    ''' The characters Start to End of the document's text (all of it by default).
    ''' </summary>
    Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
        Return New Range(Me, Convert.ToInt32(Start), If(IsNothing([End]), Me.m_sText.Length, Convert.ToInt32([End])))
    End Function

    ''' <summary>
    ''' Writes the document's text to FileName in FileFormat, which the document then is.
    ''' </summary>
    Public Sub SaveAs(ByVal FileName As Object, ByVal FileFormat As Object)
        Dim sTarget As String = Convert.ToString(FileName)
        File.WriteAllText(sTarget, Me.m_sText)
        Journal.Record("SaveAs", "File=" & Me.m_sFile, "Target=" & sTarget, "FileFormat=" & Convert.ToString(FileFormat))
        Me.m_sFile = sTarget
    End Sub

    ''' <summary>
    ''' The pages are the text's non-empty lines, so there is nothing to lay out again.
    ''' </summary>
    Public Sub Repaginate()
    End Sub

    Friend Sub SetText(ByVal sText As String)
        Me.m_sText = sText
        Me.m_aPages = sText.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(s) s.Trim().Length > 0).ToList()
        Me.Saved = False
    End Sub
End Class

Public Class Range
    Private m_oDoc As Document
    Private m_nStart As Integer
    Private m_nEnd As Integer
    Public ReadOnly Property Font As New Font

    Friend Sub New(ByVal oDoc As Document, ByVal nStart As Integer, ByVal nEnd As Integer)
        Me.m_oDoc = oDoc
        Me.m_nStart = nStart
        Me.m_nEnd = nEnd
    End Sub

    ''' <summary>
    ''' Setting it replaces the range's characters in the document; the range then spans the new text.
    ''' </summary>
    Public Property Text As String
        Get
            Return Me.m_oDoc.m_sText.Substring(Me.m_nStart, Me.m_nEnd - Me.m_nStart)
        End Get
        Set(ByVal sText As String)
            Me.m_oDoc.SetText(Me.m_oDoc.m_sText.Substring(0, Me.m_nStart) & sText & Me.m_oDoc.m_sText.Substring(Me.m_nEnd))
            Me.m_nEnd = Me.m_nStart + sText.Length
        End Set
    End Property

    Public Sub [Select]()
        Me.m_oDoc.m_oApp.Selection.m_oRange = Me
    End Sub
End Class

Public Class Font
    Public Property Size As Single = 11
End Class

Public Class Selection
    Friend m_oRange As Range
    Private m_aBorders As New Dictionary(Of Integer, Border)
    Public ReadOnly Property Tables As New Tables

    Public ReadOnly Property Borders(ByVal Index As Integer) As Border
        Get
            If Not Me.m_aBorders.ContainsKey(Index) Then Me.m_aBorders(Index) = New Border
            Return Me.m_aBorders(Index)
        End Get
    End Property
End Class

''' <summary>
''' The stand-in's documents have no tables.
''' </summary>
Public Class Tables
    Public ReadOnly Property Count As Integer = 0
End Class

Public Class Border
    Public Property LineStyle As Integer
    Public Property LineWidth As Integer
    Public Property Color As Integer
End Class

Partial Public Class Options
    Public Property DefaultBorderLineStyle As Integer = 1 'wdLineStyleSingle
    Public Property DefaultBorderLineWidth As Integer = 4 'wdLineWidth050pt
    Public Property DefaultBorderColor As Integer = -16777216 'wdColorAutomatic
End Class

Partial Public Class Window
    Public ReadOnly Property View As New View
End Class

Public Class View
    Public Property MarkupMode As Integer
    Public Property ShowComments As Boolean = True
End Class

Public Class PageSetup
    Public Property Orientation As Integer
End Class

''' <summary>
''' The stand-in's documents have no fields: Update has nothing to change and returns 0 (no field
''' failed).
''' </summary>
Public Class Fields
    Private m_oDoc As Document

    Friend Sub New(ByVal oDoc As Document)
        Me.m_oDoc = oDoc
    End Sub

    Public Function Update() As Integer
        Journal.Record("UpdateFields", "File=" & Me.m_oDoc.m_sFile)
        Return 0
    End Function
End Class
