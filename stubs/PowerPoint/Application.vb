' Stand-in for the presentation program's automation server (PowerPoint.Application), not its code:
' only the members PPTHelper (002 and 009) calls. A presentation's slides are the non-empty lines of
' its file; calls are recorded in the stub journal (see StubJournal).
Imports System.IO
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("PowerPoint")>

<ProgId("PowerPoint.Application")>
Public Class Application
    ''' <summary>
    ''' These settings are plain fields that only hold what is set, while the real application acts
    ''' on them; AutomationSecurity is the only one read back, and only into the Open record.
    ''' </summary>
    Public DisplayAlerts As Integer = 2
    Public FeatureInstall As Integer = 1
    Public AutomationSecurity As Integer = 1
    Public WindowState As Integer = 1
    Public DisplayDocumentInformationPanel As Boolean = True
    Public Visible As Integer = 0
    Public Caption As String = "PowerPoint stand-in"
    ''' <summary>
    ''' This is a fixed value, whereas the real application reports the version that is installed.
    ''' </summary>
    Public ReadOnly Version As String = "16.0"
    Public ReadOnly Presentations As New Presentations(Me)

    Public Sub Quit()
        Journal.Record("Quit")
    End Sub
End Class

Public Class Presentations
    Private ReadOnly m_oApplication As Application

    Friend Sub New(ByVal oApplication As Application)
        Me.m_oApplication = oApplication
    End Sub

    ''' <summary>
    ''' Untitled is ignored and ReadOnly and WithWindow are only recorded, while the real method
    ''' opens the presentation as they ask.
    ''' </summary>
    Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As Integer = 0, Optional ByVal Untitled As Integer = 0, Optional ByVal WithWindow As Integer = -1) As Presentation
        If Not File.Exists(FileName) Then Throw New COMException("PowerPoint could not open the file '" & FileName & "'.")
        Dim oPresentation As New Presentation(FileName)
        Journal.Record("Open", "File=" & FileName, "Slides=" & oPresentation.Slides.Count, "ReadOnly=" & [ReadOnly], "WithWindow=" & WithWindow, "AutomationSecurity=" & Me.m_oApplication.AutomationSecurity)
        Return oPresentation
    End Function
End Class

Public Class Presentation
    Private m_sFile As String
    Public Final As Boolean = False
    Public Saved As Integer = -1
    Public ReadOnly Slides As Slides
    Public ReadOnly PrintOptions As PrintOptions

    Friend Sub New(ByVal sFile As String)
        Me.m_sFile = sFile
        Me.Slides = New Slides(StubDocument.Pages(sFile))
        Me.PrintOptions = New PrintOptions(Me.Slides)
    End Sub

    ''' <summary>
    ''' Prints slides From to To (omitted: the first and the last) on PrintOptions.ActivePrinter;
    ''' omitted copies and collate come from PrintOptions.
    ''' </summary>
    Public Sub PrintOut(Optional ByVal From As Integer = -1, Optional ByVal [To] As Integer = -1, Optional ByVal PrintToFile As String = "", Optional ByVal Copies As Integer = 0, Optional ByVal Collate As Object = Nothing)
        If From = -1 Then From = 1
        If [To] = -1 Then [To] = Me.Slides.Count
        Me.Slides.CheckRange(From, [To])
        If Copies = 0 Then Copies = Me.PrintOptions.NumberOfCopies
        If IsNothing(Collate) Then Collate = Me.PrintOptions.Collate
        Journal.Record("PrintOut", "Printer=" & Me.PrintOptions.ActivePrinter, "Slides=" & From & "-" & [To], "Copies=" & Copies, "Collate=" & CBool(Collate), "OutputType=" & Me.PrintOptions.OutputType)
    End Sub

    ''' <summary>
    ''' Writes Path as a PDF (type 2) or XPS (type 1) of the slides of PrintRange when RangeType is
    ''' 4 (a slide range), else of all slides; UseISO19005_1 asks for PDF/A.
    ''' </summary>
    Public Sub ExportAsFixedFormat(ByVal Path As String, ByVal FixedFormatType As Integer, Optional ByVal Intent As Integer = 1, Optional ByVal FrameSlides As Integer = 0,
                                   Optional ByVal HandoutOrder As Integer = 1, Optional ByVal OutputType As Integer = 1, Optional ByVal PrintHiddenSlides As Integer = 0,
                                   Optional ByVal PrintRange As PrintRange = Nothing, Optional ByVal RangeType As Integer = 1, Optional ByVal SlideShowName As String = "",
                                   Optional ByVal IncludeDocProperties As Boolean = False, Optional ByVal KeepIRMSettings As Boolean = True, Optional ByVal DocStructureTags As Boolean = True,
                                   Optional ByVal BitmapMissingFonts As Boolean = True, Optional ByVal UseISO19005_1 As Boolean = False, Optional ByVal ExternalExporter As Object = Nothing)
        ' Only the format, the slide range and UseISO19005_1 are used here, and the other export
        ' options are ignored. StubDocument.WriteTarget is given a text header and the slide
        ' lines, not the rendered PDF or XPS that the real export writes.
        Dim sFormat As String = If(FixedFormatType = 2, "PDF", If(FixedFormatType = 1, "XPS", Nothing))
        If IsNothing(sFormat) Then Throw New COMException("The value is out of the expected range: FixedFormatType " & FixedFormatType & ".")
        Dim nFirst As Integer = 1, nLast As Integer = Me.Slides.Count
        If RangeType = 4 Then nFirst = PrintRange.Start : nLast = PrintRange.End
        Me.Slides.CheckRange(nFirst, nLast)
        Dim sSlides As String = String.Join(vbLf, Me.Slides.m_aLines.GetRange(nFirst - 1, nLast - nFirst + 1))
        StubDocument.WriteTarget(Path, sFormat & " of " & Me.m_sFile & ", slides " & nFirst & "-" & nLast & ", PDF/A=" & UseISO19005_1 & vbLf & sSlides)
        Journal.Record("ExportAsFixedFormat", "Path=" & Path, "Format=" & sFormat, "PDFA=" & UseISO19005_1, "Slides=" & nFirst & "-" & nLast)
    End Sub

    Public Sub Close()
        Journal.Record("Close", "File=" & Me.m_sFile)
    End Sub
End Class

Public Class Slides
    Friend m_aLines As List(Of String)

    Friend Sub New(ByVal aLines As List(Of String))
        Me.m_aLines = aLines
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Me.m_aLines.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Integer) As Slide
        Me.CheckRange(Index, Index)
        Return New Slide(Index)
    End Function

    Friend Sub CheckRange(ByVal nFirst As Integer, ByVal nLast As Integer)
        If nFirst < 1 Or nLast < nFirst Or nLast > Me.Count Then Throw New COMException("Slides " & nFirst & "-" & nLast & " are out of the presentation's 1-" & Me.Count & ".")
    End Sub
End Class

Public Class Slide
    Public ReadOnly SlideNumber As Integer

    Friend Sub New(ByVal nNumber As Integer)
        Me.SlideNumber = nNumber
    End Sub
End Class

Public Class PrintOptions
    Private m_sActivePrinter As String = Journal.DefaultPrinterName()
    Public PrintInBackground As Boolean = True
    Public NumberOfCopies As Integer = 1
    Public Collate As Boolean = True
    Public OutputType As Integer = 1
    Public RangeType As Integer = 1
    Public ReadOnly Ranges As PrintRanges

    Friend Sub New(ByVal oSlides As Slides)
        Me.Ranges = New PrintRanges(oSlides)
    End Sub

    ''' <summary>
    ''' Only an installed printer is taken.
    ''' </summary>
    Public Property ActivePrinter As String
        Get
            Return Me.m_sActivePrinter
        End Get
        Set(ByVal sPrinter As String)
            If Not Journal.IsPrinterInstalled(sPrinter) Then Throw New COMException("Printer '" & sPrinter & "' is not installed.")
            Me.m_sActivePrinter = sPrinter
        End Set
    End Property
End Class

Public Class PrintRanges
    Private m_Slides As Slides

    Friend Sub New(ByVal oSlides As Slides)
        Me.m_Slides = oSlides
    End Sub

    ''' <summary>
    ''' The range is checked and returned but not kept, whereas the real Add also adds it to the
    ''' collection.
    ''' </summary>
    Public Function Add(ByVal Start As Integer, ByVal [End] As Integer) As PrintRange
        Me.m_Slides.CheckRange(Start, [End])
        Return New PrintRange(Start, [End])
    End Function
End Class

Public Class PrintRange
    Public ReadOnly Start As Integer
    Public ReadOnly [End] As Integer

    Friend Sub New(ByVal nStart As Integer, ByVal nEnd As Integer)
        Me.Start = nStart
        Me.End = nEnd
    End Sub
End Class
