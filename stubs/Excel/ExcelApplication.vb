' Stand-in for the spreadsheet program's automation server (Excel.Application), not its code: only
' the members XLSHelper (007) calls. A workbook's sheets are the non-empty lines of its file; a line
' starting with "~" is a hidden sheet, one starting with "*" the active sheet (else the first), and
' "|" splits a sheet into pages ("a|b|c" is three pages at zoom 100). A text file opened with
' OpenText is one sheet whose pages are its lines. Opens, prints, exports, saves, closes and quits
' are recorded in the stub journal (see StubJournal); ExportAsFixedFormat and SaveAs write the target.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("Excel")>

<ProgId("Excel.Application")>
Public Class Application
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Hwnd As Integer = 0 'the stand-in has no window
    Public Property Visible As Boolean
    Public Property UserControl As Boolean
    Public Property Interactive As Boolean = True
    Public Property AskToUpdateLinks As Boolean = True
    Public Property DisplayAlerts As Boolean = True
    Public Property EnableLargeOperationAlert As Boolean = True
    Public Property AlertBeforeOverwriting As Boolean = True
    Public Property FeatureInstall As Integer
    Public Property AutomationSecurity As Integer = 1
    Public Property FileValidation As Integer
    ''' <summary>
    ''' This property is read-only here and changes only through a worksheet's PrintOut, while Excel
    ''' also lets ActivePrinter be set directly.
    ''' </summary>
    Public ReadOnly Property ActivePrinter As String = Journal.DefaultPrinterName()
    Public ReadOnly Property Workbooks As Workbooks

    Public Sub New()
        Me.Workbooks = New Workbooks(Me)
    End Sub

    ''' <summary>
    ''' Printing on a named printer makes it the active one; only an installed printer is taken.
    ''' </summary>
    Friend Sub SetActivePrinter(ByVal sPrinter As String)
        If Not Journal.IsPrinterInstalled(sPrinter) Then Throw New COMException("There is no printer '" & sPrinter & "'.")
        _ActivePrinter = sPrinter
    End Sub

    Public Sub Quit()
        ' Quit only records here. The open workbooks stay in the list, while Excel closes them and
        ' exits.
        Journal.Record("Quit", "OpenWorkbooks=" & Me.Workbooks.Count)
    End Sub
End Class

Public Class Workbooks
    Friend m_oApp As Application
    Friend m_aOpen As New List(Of Workbook)

    Friend Sub New(ByVal oApp As Application)
        Me.m_oApp = oApp
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Me.m_aOpen.Count
        End Get
    End Property

    ''' <summary>
    ''' Only a 1-based number is taken here, while Excel also finds a workbook by its name.
    ''' </summary>
    Public Function Item(ByVal Index As Object) As Workbook
        Return Me.m_aOpen(CInt(Index) - 1)
    End Function

    Public Function Open(ByVal Filename As Object, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing, Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing, Optional ByVal AddToMru As Object = Nothing) As Workbook
        Dim oBook As New Workbook(Me, Me.Existing(Filename))
        For Each sLine As String In StubDocument.Pages(oBook.m_sFile)
            Dim nVisible As Integer = If(sLine.StartsWith("~"), 0, -1)
            If sLine.StartsWith("*") Then oBook.m_nActive = oBook.Worksheets.Count
            oBook.Worksheets.Add(New Worksheet(oBook, sLine.TrimStart("~"c, "*"c).Split("|"c).ToList(), nVisible))
        Next
        Journal.Record("Open", "File=" & oBook.m_sFile, "Sheets=" & oBook.Worksheets.Count, "ReadOnly=" & Convert.ToString([ReadOnly]), "IgnoreReadOnlyRecommended=" & Convert.ToString(IgnoreReadOnlyRecommended), "AddToMru=" & Convert.ToString(AddToMru))
        Return oBook
    End Function

    Public Sub OpenText(ByVal Filename As Object, Optional ByVal Origin As Object = Nothing, Optional ByVal StartRow As Object = Nothing, Optional ByVal DataType As Object = Nothing, Optional ByVal TextQualifier As Object = Nothing, Optional ByVal ConsecutiveDelimiter As Object = Nothing, Optional ByVal Tab As Object = Nothing, Optional ByVal Semicolon As Object = Nothing, Optional ByVal Comma As Object = Nothing, Optional ByVal Space As Object = Nothing, Optional ByVal Other As Object = Nothing, Optional ByVal OtherChar As Object = Nothing, Optional ByVal FieldInfo As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal DecimalSeparator As Object = Nothing, Optional ByVal ThousandsSeparator As Object = Nothing, Optional ByVal TrailingMinusNumbers As Object = Nothing, Optional ByVal Local As Object = Nothing)
        Dim oBook As New Workbook(Me, Me.Existing(Filename))
        Dim oSheet As New Worksheet(oBook, StubDocument.Pages(oBook.m_sFile), -1)
        oBook.Worksheets.Add(oSheet)
        Journal.Record("OpenText", "File=" & oBook.m_sFile, "Pages=" & oSheet.m_aParts.Count, "Local=" & Convert.ToString(Local))
    End Sub

    Private Function Existing(ByVal Filename As Object) As String
        Dim sFile As String = Convert.ToString(Filename)
        If Not File.Exists(sFile) Then Throw New COMException("'" & sFile & "' could not be found.")
        Return sFile
    End Function

    Public Sub Close()
        For Each oBook As Workbook In Me.m_aOpen.ToList()
            oBook.Close()
        Next
    End Sub
End Class

Public Class Workbook
    Friend m_oBooks As Workbooks
    Friend m_sFile As String
    Friend m_nActive As Integer = 0
    Public ReadOnly Property Worksheets As New List(Of Worksheet)
    Public Property Saved As Boolean = True

    Friend Sub New(ByVal oBooks As Workbooks, ByVal sFile As String)
        Me.m_oBooks = oBooks
        Me.m_sFile = sFile
        oBooks.m_aOpen.Add(Me)
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return Me.m_oBooks.m_oApp
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return Me.Worksheets(Me.m_nActive)
        End Get
    End Property

    ''' <summary>
    ''' Publishes the pages From to To (cut at the last page) of the visible sheets.
    ''' </summary>
    Public Sub ExportAsFixedFormat(ByVal [Type] As Object, ByVal Filename As Object, Optional ByVal Quality As Object = Nothing, Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal OpenAfterPublish As Object = Nothing)
        Dim nPages As Integer = Me.Worksheets.Where(Function(s) s.Visible = -1).Sum(Function(s) s.PageSetup.Pages.Count)
        Dim nFrom As Integer = If(IsNothing(From), 1, CInt(From))
        Dim nTo As Integer = If(IsNothing([To]), nPages, Math.Min(CInt([To]), nPages))
        If nFrom > nTo Then Throw New COMException("Nothing to publish: pages " & nFrom & "-" & nTo & " of " & nPages & ".")
        Dim sFormat As String = If(CInt([Type]) = 0, "PDF", "XPS")
        ' The target gets one line of text rather than a PDF or XPS file, unlike Excel.
        StubDocument.WriteTarget(Convert.ToString(Filename), sFormat & " of " & Me.m_sFile & ", pages " & nFrom & "-" & nTo & " of " & nPages)
        Journal.Record("ExportAsFixedFormat", "Type=" & sFormat, "Target=" & Convert.ToString(Filename), "From=" & nFrom, "To=" & nTo)
    End Sub

    ''' <summary>
    ''' Writes the workbook in the stand-in's form: one line per sheet.
    ''' </summary>
    Public Sub SaveAs(ByVal Filename As Object, ByVal FileFormat As Object)
        Dim aLines As New List(Of String)
        For i As Integer = 0 To Me.Worksheets.Count - 1
            Dim sMark As String = If(Me.Worksheets(i).Visible <> -1, "~", If(i = Me.m_nActive And i > 0, "*", ""))
            aLines.Add(sMark & String.Join("|", Me.Worksheets(i).m_aParts))
        Next
        ' The target is written in this stub's one-line-per-sheet text whatever FileFormat says,
        ' while Excel writes the requested format.
        StubDocument.WriteTarget(Convert.ToString(Filename), String.Join(vbLf, aLines))
        Journal.Record("SaveAs", "Target=" & Convert.ToString(Filename), "FileFormat=" & Convert.ToString(FileFormat), "Sheets=" & Me.Worksheets.Count)
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        ' SaveChanges is only recorded, so a True value saves nothing here, unlike Excel, which
        ' saves the workbook first.
        Me.m_oBooks.m_aOpen.Remove(Me)
        Journal.Record("Close", "File=" & Me.m_sFile, "SaveChanges=" & Convert.ToString(SaveChanges))
    End Sub
End Class

Public Class Worksheet
    Friend m_oBook As Workbook
    Friend m_aParts As List(Of String)
    Public Property Visible As Integer 'xlSheetVisible -1, hidden 0
    Public ReadOnly Property PageSetup As PageSetup

    Friend Sub New(ByVal oBook As Workbook, ByVal aParts As List(Of String), ByVal nVisible As Integer)
        Me.m_oBook = oBook
        Me.m_aParts = aParts
        Me.Visible = nVisible
        Me.PageSetup = New PageSetup(Me)
    End Sub

    Public ReadOnly Property Name As String
        Get
            ' The name is the sheet's first page text here, while Excel keeps a sheet's name apart
            ' from its contents.
            Return Me.m_aParts(0)
        End Get
    End Property

    Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing, Optional ByVal Collate As Object = Nothing)
        Dim oApp As Application = Me.m_oBook.Application
        If Convert.ToString(ActivePrinter) <> "" Then oApp.SetActivePrinter(Convert.ToString(ActivePrinter))
        Dim oSetup As PageSetup = Me.PageSetup
        ' Nothing is printed, and From, To, Preview and PrintToFile are ignored, so the recorded
        ' page count covers all pages, while Excel prints only the chosen range.
        Journal.Record("PrintOut", "Sheet=" & Me.Name, "Printer=" & oApp.ActivePrinter, "Copies=" & Convert.ToString(If(Copies, 1)), "Collate=" & Convert.ToString(If(Collate, True)),
                       "Zoom=" & Convert.ToString(oSetup.Zoom), "FitToPagesWide=" & Convert.ToString(oSetup.FitToPagesWide), "FitToPagesTall=" & Convert.ToString(oSetup.FitToPagesTall), "Orientation=" & oSetup.Orientation, "Pages=" & oSetup.Pages.Count)
    End Sub
End Class

Public Class PageSetup
    Private m_oSheet As Worksheet
    Private m_oZoom As Object = 100
    Private m_nOrientation As Integer = 1 'xlPortrait
    Public Property FitToPagesWide As Object = 1
    Public Property FitToPagesTall As Object = 1

    Friend Sub New(ByVal oSheet As Worksheet)
        Me.m_oSheet = oSheet
    End Sub

    ''' <summary>
    ''' A percentage from 10 to 400, or False to fit to FitToPagesWide by FitToPagesTall pages.
    ''' </summary>
    Public Property Zoom As Object
        Get
            Return Me.m_oZoom
        End Get
        Set(ByVal oValue As Object)
            If Not False.Equals(oValue) AndAlso (CInt(oValue) < 10 Or CInt(oValue) > 400) Then Throw New COMException("Unable to set the Zoom property of the PageSetup class.")
            Me.m_oZoom = oValue
        End Set
    End Property

    Public Property Orientation As Integer
        Get
            Return Me.m_nOrientation
        End Get
        Set(ByVal nValue As Integer)
            If nValue <> 1 And nValue <> 2 Then Throw New COMException("Unable to set the Orientation property of the PageSetup class.")
            Me.m_nOrientation = nValue
        End Set
    End Property

    ''' <summary>
    ''' The sheet's parts scaled by the zoom; fitting only to a height of N pages gives at most N.
    ''' </summary>
    Public ReadOnly Property Pages As Pages
        Get
            Dim nParts As Integer = Me.m_oSheet.m_aParts.Count
            If Not False.Equals(Me.m_oZoom) Then Return New Pages(Math.Max(1, CInt(Math.Ceiling(nParts * CInt(Me.m_oZoom) / 100.0))))
            If Not False.Equals(Me.FitToPagesTall) Then Return New Pages(Math.Min(nParts, CInt(Me.FitToPagesTall)))
            Return New Pages(nParts)
        End Get
    End Property
End Class

Public Class Pages
    Public ReadOnly Property Count As Integer

    Friend Sub New(ByVal nCount As Integer)
        Me.Count = nCount
    End Sub
End Class
