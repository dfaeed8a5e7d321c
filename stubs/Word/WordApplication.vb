' Stand-in for the word processor's automation server (Word.Application), not its code: only the
' members WordHelper (011) calls. A document's pages are the non-empty lines of its file. Opens,
' saves, prints, exports, closes and quits are recorded in the stub journal (see StubJournal).
' The classes are Partial: another helper adds the members it needs in its own file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("Word")>

<ProgId("Word.Application")>
Partial Public Class Application
    Public Property Visible As Boolean = True
    Public Property DisplayAlerts As Integer = -1
    Public Property DisplayRecentFiles As Boolean = True
    Public Property FeatureInstall As Integer
    Public Property AutomationSecurity As Integer = 1
    Public Property DisplayDocumentInformationPanel As Boolean
    ''' <summary>
    ''' Fixed at "16.0" in this stub, unlike Word, which reports the version that is installed.
    ''' </summary>
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Documents As Documents
    Public ReadOnly Property Options As New Options
    Public ReadOnly Property WordBasic As New WordBasic
    Public ReadOnly Property AddIns As New AddIns
    Friend m_oActiveDocument As Document
    Private m_sActivePrinter As String = Journal.DefaultPrinterName()

    Public Sub New()
        Me.Documents = New Documents(Me)
    End Sub

    ''' <summary>
    ''' The printer this instance prints to; only an installed printer is taken.
    ''' </summary>
    Public Property ActivePrinter As String
        Get
            Return Me.m_sActivePrinter
        End Get
        Set(ByVal sPrinter As String)
            If Not Journal.IsPrinterInstalled(sPrinter) Then Throw New COMException("There is no printer '" & sPrinter & "'.")
            Me.m_sActivePrinter = sPrinter
        End Set
    End Property

    Public ReadOnly Property ActiveWindow As Window
        Get
            If IsNothing(Me.m_oActiveDocument) Then Throw New COMException("This command is not available because no document is open.")
            Return Me.m_oActiveDocument.m_oWindow
        End Get
    End Property

    Public Sub Quit()
        ' Unlike Word, which ends the application, this only records the call with the count of
        ' documents still in the list; nothing is closed or saved.
        Journal.Record("Quit", "OpenDocuments=" & Me.Documents.m_aOpen.Count)
    End Sub
End Class

Partial Public Class Documents
    Friend m_oApp As Application
    Friend m_aOpen As New List(Of Document)

    Friend Sub New(ByVal oApp As Application)
        Me.m_oApp = oApp
    End Sub

    Public Function OpenNoRepairDialog(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing, Optional ByVal PasswordTemplate As Object = Nothing, Optional ByVal Revert As Object = Nothing, Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal OpenAndRepair As Object = Nothing, Optional ByVal DocumentDirection As Object = Nothing, Optional ByVal NoEncodingDialog As Object = Nothing, Optional ByVal XMLTransform As Object = Nothing) As Document
        Return Me.OpenFile("OpenNoRepairDialog", FileName, [ReadOnly], Visible)
    End Function

    Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing, Optional ByVal PasswordTemplate As Object = Nothing, Optional ByVal Revert As Object = Nothing, Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal OpenAndRepair As Object = Nothing, Optional ByVal DocumentDirection As Object = Nothing, Optional ByVal NoEncodingDialog As Object = Nothing, Optional ByVal XMLTransform As Object = Nothing) As Document
        Return Me.OpenFile("Open", FileName, [ReadOnly], Visible)
    End Function

    Private Function OpenFile(ByVal sCall As String, ByVal FileName As Object, ByVal [ReadOnly] As Object, ByVal Visible As Object) As Document
        Dim sFile As String = Convert.ToString(FileName)
        If Not File.Exists(sFile) Then Throw New COMException("Sorry, we couldn't find your file '" & sFile & "'.")
        Dim oDoc As New Document(Me.m_oApp, sFile)
        Me.m_aOpen.Add(oDoc)
        Journal.Record(sCall, "File=" & sFile, "Pages=" & oDoc.m_aPages.Count, "ReadOnly=" & Convert.ToString([ReadOnly]), "Visible=" & Convert.ToString(Visible))
        Return oDoc
    End Function
End Class

Partial Public Class Document
    Friend m_oApp As Application
    Friend m_sFile As String
    Friend m_sText As String
    Friend m_aPages As List(Of String)
    Friend m_oWindow As New Window
    Public Property Saved As Boolean = True
    Public Property ShowGrammaticalErrors As Boolean = True
    Public Property ShowSpellingErrors As Boolean = True

    Friend Sub New(ByVal oApp As Application, ByVal sFile As String)
        Me.m_oApp = oApp
        Me.m_sFile = sFile
        Me.m_sText = File.ReadAllText(sFile)
        Me.m_aPages = StubDocument.Pages(sFile)
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return Me.m_oApp
        End Get
    End Property

    Public Sub Activate()
        Me.m_oApp.m_oActiveDocument = Me
    End Sub

    ''' <summary>
    ''' Writes the document's text to FileName, which the document then is.
    ''' </summary>
    Public Sub SaveAs(ByVal FileName As Object)
        Dim sTarget As String = Convert.ToString(FileName)
        ' Writes the text as it was read, whatever FileName's extension, where Word writes a
        ' document file.
        File.WriteAllText(sTarget, Me.m_sText)
        Journal.Record("SaveAs", "File=" & Me.m_sFile, "Target=" & sTarget)
        Me.m_sFile = sTarget
    End Sub

    Public Function ComputeStatistics(ByVal Statistic As Integer) As Integer
        ' Only statistic 2, the page count, is kept; Word computes the other statistics, which
        ' throw here.
        If Statistic <> 2 Then Throw New COMException("Statistic " & Statistic & " is not kept by the stand-in.")
        Return Me.m_aPages.Count
    End Function

    ''' <summary>
    ''' Range 0 prints the whole document, 4 the pages in Pages ("1-3,5"); Printed is how many of
    ''' the document's pages that is.
    ''' </summary>
    Public Sub PrintOut(Optional ByVal Background As Object = Nothing, Optional ByVal Append As Object = Nothing, Optional ByVal Range As Object = Nothing, Optional ByVal OutputFileName As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Item As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Pages As Object = Nothing, Optional ByVal PageType As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing, Optional ByVal Collate As Object = Nothing, Optional ByVal FileName As Object = Nothing, Optional ByVal ActivePrinterMacGX As Object = Nothing, Optional ByVal ManualDuplexPrint As Object = Nothing, Optional ByVal PrintZoomColumn As Object = Nothing, Optional ByVal PrintZoomRow As Object = Nothing, Optional ByVal PrintZoomPaperWidth As Object = Nothing, Optional ByVal PrintZoomPaperHeight As Object = Nothing)
        Dim nPrinted As Integer = Me.m_aPages.Count
        ' Only ranges 0 and 4 are handled; Word also prints other ranges, such as 3 for the pages
        ' From to To, which throw here. Nothing reaches a printer: the page count goes only to the
        ' journal.
        If Convert.ToInt32(Range) = 4 Then
            Dim aRanges As New List(Of Integer())
            For Each sPart As String In Convert.ToString(Pages).Split(","c)
                Dim aEnds As String() = sPart.Split("-"c)
                aRanges.Add({Integer.Parse(aEnds(0)), Integer.Parse(aEnds(aEnds.Length - 1))})
            Next
            nPrinted = Enumerable.Range(1, Me.m_aPages.Count).Count(Function(n) aRanges.Any(Function(r) r(0) <= n And n <= r(1)))
        ElseIf Convert.ToInt32(Range) <> 0 Then
            Throw New COMException("Print range " & Convert.ToString(Range) & " is not kept by the stand-in.")
        End If
        Journal.Record("PrintOut", "Printer=" & Me.m_oApp.ActivePrinter, "Range=" & Convert.ToString(Range), "Pages=" & Convert.ToString(Pages), "Copies=" & Convert.ToString(Copies), "Collate=" & Convert.ToString(Collate), "Background=" & Convert.ToString(Background), "PaperWidth=" & Convert.ToString(PrintZoomPaperWidth), "PaperHeight=" & Convert.ToString(PrintZoomPaperHeight), "Printed=" & nPrinted)
    End Sub

    ''' <summary>
    ''' Format 17 is PDF (PDF/A with UseISO19005_1), 18 XPS; Range 0 is the whole document, 3 the
    ''' pages From to To (cut at the last page). Writes the target.
    ''' </summary>
    Public Sub ExportAsFixedFormat(ByVal OutputFileName As Object, ByVal ExportFormat As Object, Optional ByVal OpenAfterExport As Object = Nothing, Optional ByVal OptimizeFor As Object = Nothing, Optional ByVal Range As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Item As Object = Nothing, Optional ByVal IncludeDocProps As Object = Nothing, Optional ByVal KeepIRM As Object = Nothing, Optional ByVal CreateBookmarks As Object = Nothing, Optional ByVal DocStructureTags As Object = Nothing, Optional ByVal BitmapMissingFonts As Object = Nothing, Optional ByVal UseISO19005_1 As Object = Nothing)
        Dim sFormat As String
        Select Case Convert.ToInt32(ExportFormat)
            Case 17 : sFormat = If(Convert.ToBoolean(UseISO19005_1), "PDF/A", "PDF")
            Case 18 : sFormat = "XPS"
            Case Else : Throw New COMException("Export format " & Convert.ToString(ExportFormat) & " is not valid.")
        End Select
        Dim nFirst As Integer = 1
        Dim nLast As Integer = Me.m_aPages.Count
        If Convert.ToInt32(Range) = 3 Then
            nFirst = Convert.ToInt32(From)
            nLast = Math.Min(Convert.ToInt32([To]), nLast)
        ElseIf Convert.ToInt32(Range) <> 0 Then
            Throw New COMException("Export range " & Convert.ToString(Range) & " is not kept by the stand-in.")
        End If
        If nFirst < 1 Or nFirst > nLast Then Throw New COMException("The page range " & Convert.ToString(From) & "-" & Convert.ToString([To]) & " is not valid.")
        Dim sTarget As String = Convert.ToString(OutputFileName)
        ' The target gets one line of text naming the format and the pages, not the PDF or XPS
        ' file Word would write.
        StubDocument.WriteTarget(sTarget, sFormat & " of " & Me.m_sFile & ", pages " & nFirst & "-" & nLast & " of " & Me.m_aPages.Count)
        Journal.Record("ExportAsFixedFormat", "Target=" & sTarget, "Format=" & sFormat, "Range=" & Convert.ToString(Range), "From=" & Convert.ToString(From), "To=" & Convert.ToString([To]), "UseISO19005_1=" & Convert.ToString(UseISO19005_1), "Pages=" & nFirst & "-" & nLast)
    End Sub

    Public Sub Close(ByVal SaveChanges As Object)
        ' Never saves, whatever SaveChanges is; Word saves the document first when SaveChanges
        ' asks for it.
        Me.m_oApp.Documents.m_aOpen.Remove(Me)
        If Me.m_oApp.m_oActiveDocument Is Me Then Me.m_oApp.m_oActiveDocument = Nothing
        Journal.Record("Close", "File=" & Me.m_sFile, "SaveChanges=" & Convert.ToString(SaveChanges))
    End Sub
End Class

Partial Public Class Window
    Public Property Visible As Boolean = True
End Class

Partial Public Class Options
    Public Property WarnBeforeSavingPrintingSendingMarkup As Boolean = True
    Public Property BackgroundSave As Boolean
    Public Property SavePropertiesPrompt As Boolean
    Public Property PromptUpdateStyle As Boolean = True
    Public Property ConfirmConversions As Boolean = True
    Public Property DoNotPromptForConvert As Boolean
    Public Property UpdateFieldsAtPrint As Boolean
    Public Property UpdateLinksAtPrint As Boolean
End Class

Partial Public Class WordBasic
    Friend m_bAutoMacrosDisabled As Boolean

    Public Sub DisableAutoMacros(ByVal Disable As Integer)
        Me.m_bAutoMacrosDisabled = (Disable <> 0)
    End Sub
End Class

''' <summary>
''' The stand-in loads no add-ins, so there is nothing to unload.
''' </summary>
Partial Public Class AddIns
    Public Sub Unload(ByVal RemoveFromList As Boolean)
    End Sub
End Class
