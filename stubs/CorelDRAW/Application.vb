' Stand-in for the drawing program's automation server (CorelDRAW.Application), not its code:
' only the members CorelHelper calls. Calls are recorded in the stub journal (see StubJournal).
' A page is a non-empty line of the file; a line holding "W x H" is a page of W by H inches, any
' other line a 4 x 6 inch page. Paper sizes are the printer's, in millimetres.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Stubs

<Assembly: ImportedFromTypeLib("CorelDRAW")>

<ProgId("CorelDRAW.Application")>
Public Class Application
    Public Visible As Boolean = True
    Public StartupMode As Integer

    Public Function OpenDocument(ByVal FileName As String, ByVal Options As Integer) As Object
        If Not File.Exists(FileName) Then Throw New COMException("File '" & FileName & "' not found.")
        Dim oDoc As New Document(Me, FileName)
        Journal.Record("OpenDocument", "File=" & FileName, "Pages=" & oDoc.Pages.Count)
        Return oDoc
    End Function

    Public Function CreateStructExportOptions() As Object
        Return New StructExportOptions()
    End Function

    Public Sub Quit()
        Journal.Record("Quit")
    End Sub
End Class

Public Class StructExportOptions
    Public ImageType As Integer
End Class

Public Class Page
    Public SizeWidth As Double
    Public SizeHeight As Double
End Class

Public Class Printer
    Public Name As String
End Class

Public Class PrintLayout
    Public Placement As Integer
End Class

Public Class PrintSettings
    Public Printer As New Printer With {.Name = Journal.DefaultPrinterName()}
    Public Copies As Integer = 1
    Public Collate As Boolean
    Public Layout As New PrintLayout

    Public Sub SelectPrinter(ByVal Name As String)
        If Not Journal.IsPrinterInstalled(Name) Then Throw New COMException("Printer '" & Name & "' not found.")
        Me.Printer.Name = Name
    End Sub

    Private Function PaperSize() As PaperSize
        Return New PrinterSettings With {.PrinterName = Me.Printer.Name}.DefaultPageSettings.PaperSize
    End Function

    Public ReadOnly Property PaperWidth As Double
        Get
            Return Me.PaperSize().Width * 0.254
        End Get
    End Property

    Public ReadOnly Property PaperHeight As Double
        Get
            Return Me.PaperSize().Height * 0.254
        End Get
    End Property
End Class

Public Class Document
    Public Application As Application
    Public Pages As New List(Of Page)
    Public PrintSettings As New PrintSettings
    Private m_sFile As String

    Friend Sub New(ByVal oApp As Application, ByVal sFile As String)
        Me.Application = oApp
        Me.m_sFile = sFile
        For Each sLine As String In StubDocument.Pages(sFile)
            Dim m As Match = Regex.Match(sLine, "(\d+(?:\.\d+)?)\s*x\s*(\d+(?:\.\d+)?)")
            Me.Pages.Add(If(m.Success, New Page With {.SizeWidth = Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture), .SizeHeight = Double.Parse(m.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)}, New Page With {.SizeWidth = 4, .SizeHeight = 6}))
        Next
    End Sub

    Public Sub PrintOut()
        ' Only the settings are recorded here and nothing reaches the printer, unlike CorelDRAW,
        ' which prints the document.
        Journal.Record("PrintOut", "Printer=" & Me.PrintSettings.Printer.Name, "Copies=" & Me.PrintSettings.Copies, "Collate=" & Me.PrintSettings.Collate, "Placement=" & Me.PrintSettings.Layout.Placement, "Pages=" & Me.Pages.Count)
    End Sub

    Public Sub PublishToPDF(ByVal FileName As String)
        ' The target gets one line of text rather than a PDF, unlike CorelDRAW, which writes the
        ' published file.
        StubDocument.WriteTarget(FileName, "PDF of " & Me.m_sFile & ", " & Me.Pages.Count & " pages")
        Journal.Record("PublishToPDF", "Target=" & FileName)
    End Sub

    Public Sub Export(ByVal FileName As String, ByVal Filter As Integer, ByVal Range As Integer, ByVal Options As Object, ByVal PaletteOptions As Object)
        Dim nImageType As Integer = If(IsNothing(Options), 0, CType(Options, StructExportOptions).ImageType)
        ' The target gets one line of text instead of an exported image. Range and PaletteOptions
        ' are ignored here, while CorelDRAW honours them.
        StubDocument.WriteTarget(FileName, "Filter " & Filter & " (image type " & nImageType & ") of " & Me.m_sFile & ", " & Me.Pages.Count & " pages")
        Journal.Record("Export", "Target=" & FileName, "Filter=" & Filter, "Range=" & Range, "ImageType=" & nImageType)
    End Sub

    Public Sub Close()
        Journal.Record("Close", "File=" & Me.m_sFile)
    End Sub
End Class
