' XLSHelper (007) through its program, on workbooks of the Excel stand-in: one sheet a line, "~"
' hidden, "*" active, "|" between pages.
Public Class XLSHelperTests
    Private Const Part As String = "007_XLSHelper"
    Private Const Exe As String = "XLSHelper.exe"
    ' Sheets: 1 Summary (2 pages), 2 hidden (2), 3 Data, the active one (3), 4 Notes (1).
    Private Const Book As String = "Summary|s2" & vbLf & "~Hidden|h2" & vbLf & "*Data|d2|d3" & vbLf & "Notes" & vbLf

    ''' <summary>
    ''' The test's options come first, then -src and a -log pointing at sDir/log.html, the file
    ''' TestSupport.Run reads into Log.
    ''' </summary>
    Private Shared Function Run(ByVal sDir As String, ByVal sSrc As String, ByVal ParamArray aArgs As String()) As HelperRun
        Return TestSupport.Run(sDir, Part, Exe, aArgs.Concat({"-src", sSrc, "-log", Path.Combine(sDir, "log.html")}).ToArray())
    End Function

    ''' <summary>
    ''' Same lookup as in the other test classes: the value after "Name=" among a journal line's
    ''' tab-separated items, and First throws if it is missing.
    ''' </summary>
    Private Shared Function Field(ByVal sLine As String, ByVal sName As String) As String
        Return sLine.Split(ControlChars.Tab).First(Function(s) s.StartsWith(sName & "=")).Substring(sName.Length + 1)
    End Function

    <Fact>
    Public Sub PrintSkipsHiddenSheetsAndSheetsOutOfRange()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sBook As String = TestSupport.WriteFile(sDir, "book.xlsx", Book)
        ' With -srange 1-3, sheet 2 is skipped as hidden and sheet 4 as out of range. Summary (2
        ' pages) and Data (3 pages) are printed, so ProcessedPages is 2 + 3 = 5.
        Dim oRun As HelperRun = Run(sDir, sBook, "-verb", "print", "-prn", TestSupport.Printer2, "-copies", "2", "-collate", "0", "-srange", "1-3", "-pageorient", "2")
        Assert.Equal(0, oRun.ExitCode)
        Dim aPrints As String() = oRun.Calls("PrintOut")
        ' The sequence comparison is ordered, so Summary must be printed before Data.
        Assert.Equal({"Summary", "Data"}, aPrints.Select(Function(s) Field(s, "Sheet")))
        For Each sPrint As String In aPrints
            Assert.Equal(TestSupport.Printer2, Field(sPrint, "Printer"))
            Assert.Equal("2", Field(sPrint, "Copies"))
            Assert.Equal("False", Field(sPrint, "Collate"))
            Assert.Equal("2", Field(sPrint, "Orientation"))
        Next
        Assert.Contains("Worksheet #2 is skiped because it is hidden", oRun.Log)
        Assert.Contains("Worksheet #4 is skiped because it is out of range", oRun.Log)
        Assert.Contains("ProcessedPages=5", oRun.Log)
    End Sub

    <Fact>
    Public Sub DefaultRangePrintsOnlyTheActiveSheetInThePrintersOrientation()
        Dim sDir As String = TestSupport.NewFolder()
        ' No -srange, -copies, -collate or -pageorient is given, so only the active "*" sheet,
        ' Data, is printed, with Orientation 1 and Collate True.
        Dim oRun As HelperRun = Run(sDir, TestSupport.WriteFile(sDir, "book.xls", Book), "-verb", "print", "-prn", TestSupport.Printer1)
        Assert.Equal(0, oRun.ExitCode)
        Dim sPrint As String = Assert.Single(oRun.Calls("PrintOut"))
        Assert.Equal("Data", Field(sPrint, "Sheet"))
        Assert.Equal("1", Field(sPrint, "Orientation"))
        Assert.Equal("True", Field(sPrint, "Collate"))
    End Sub

    ''' <summary>
    ''' Each row gives the Zoom, FitToPagesWide and FitToPagesTall values PrintOut records, and the
    ''' pages counted for Data. For example, "default" gives 100 with 1 by 1 and 3 pages, and
    ''' "fit-to-page" gives False with 1 by 1 and 1 page.
    ''' </summary>
    <Theory>
    <InlineData("default", "100", "1", "1", 3)>
    <InlineData("50", "50", "1", "1", 2)>
    <InlineData("fit-width", "False", "1", "False", 3)>
    <InlineData("fit-height", "False", "False", "1", 1)>
    <InlineData("fit-to-page", "False", "1", "1", 1)>
    Public Sub EachZoomModeReachesTheSheet(ByVal sZoom As String, ByVal sZoomSet As String, ByVal sWide As String, ByVal sTall As String, ByVal nPages As Integer)
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = Run(sDir, TestSupport.WriteFile(sDir, "book.xlsx", Book), "-verb", "print", "-prn", TestSupport.Printer1, "-zoom", sZoom)
        Assert.Equal(0, oRun.ExitCode)
        Dim sPrint As String = Assert.Single(oRun.Calls("PrintOut"))
        ' The arrays are compared element by element, in the order Zoom, wide, tall.
        Assert.Equal({sZoomSet, sWide, sTall}, {Field(sPrint, "Zoom"), Field(sPrint, "FitToPagesWide"), Field(sPrint, "FitToPagesTall")})
        Assert.Contains("ProcessedPages=" & nPages, oRun.Log)
    End Sub

    <Theory>
    <InlineData("-zoom", "5", "Unable to set the Zoom property")>
    <InlineData("-prn", "NoSuchPrinter", "There is no printer 'NoSuchPrinter'")>
    <InlineData("-copies", "0", "PrintExcelFile() failed: m_nCopiesToPrint = 0")>
    Public Sub PrintFailuresEndTheRunWithTheReasonLogged(ByVal sOption As String, ByVal sValue As String, ByVal sReason As String)
        Dim sDir As String = TestSupport.NewFolder()
        ' "-srange all" is used in every row; the zoom and copies rows give no -prn, so only the
        ' option under test is bad.
        Dim oRun As HelperRun = Run(sDir, TestSupport.WriteFile(sDir, "book.xlsx", Book), "-verb", "print", "-srange", "all", sOption, sValue)
        Assert.Equal(1, oRun.ExitCode)
        ' Each failure ends the run before any PrintOut, and the log keeps the reason next to the
        ' FAIL! close.
        Assert.Empty(oRun.Calls("PrintOut"))
        Assert.Contains(sReason, oRun.Log)
        Assert.Contains("CloseHelperApp( 'FAIL!' )", oRun.Log)
    End Sub

    <Fact>
    Public Sub ConvertToPdfNamesTheOutputAfterTheSourceInTheFolder()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sBook As String = TestSupport.WriteFile(sDir, "book.xlsx", Book)
        Dim sOutDir As String = Path.Combine(sDir, "out")
        Directory.CreateDirectory(sOutDir)
        ' An -outfile of "*" in a folder takes its name from the source, giving book.pdf. The "of
        ' 6" counts only the visible sheets, 2 + 3 + 1, leaving out the hidden sheet's 2 pages.
        Dim oRun As HelperRun = Run(sDir, sBook, "-verb", "convert", "-outfile", Path.Combine(sOutDir, "*"), "-prange", "2-3")
        Assert.Equal(0, oRun.ExitCode)
        Dim sExport As String = Assert.Single(oRun.Calls("ExportAsFixedFormat"))
        Assert.Equal("PDF", Field(sExport, "Type"))
        ' The folder holds only book.pdf, so no temporary or second output is left.
        Assert.Equal({"book.pdf"}, Directory.GetFiles(sOutDir).Select(AddressOf Path.GetFileName))
        Assert.Equal("PDF of " & sBook & ", pages 2-3 of 6", File.ReadAllText(Path.Combine(sOutDir, "book.pdf")).Trim())
        Assert.Empty(oRun.Calls("PrintOut"))
    End Sub

    <Fact>
    Public Sub ConvertWithoutOverwriteKeepsAnExistingOutputAndUsesAUniqueName()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sBook As String = TestSupport.WriteFile(sDir, "book.xlsx", Book)
        Dim sOutDir As String = Path.Combine(sDir, "out")
        Directory.CreateDirectory(sOutDir)
        TestSupport.WriteFile(sOutDir, "book.pdf", "mine")
        ' Without an overwrite option, the existing "mine" file is kept and the export goes to
        ' "book (1).pdf".
        Dim oRun As HelperRun = Run(sDir, sBook, "-verb", "convert", "-outfile", Path.Combine(sOutDir, "*"))
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal("mine", File.ReadAllText(Path.Combine(sOutDir, "book.pdf")))
        Assert.StartsWith("PDF of " & sBook, File.ReadAllText(Path.Combine(sOutDir, "book (1).pdf")))
    End Sub

    <Fact>
    Public Sub ConvertWithoutOutfileWritesBesideTheSource()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sBook As String = TestSupport.WriteFile(sDir, "book.xlsx", Book)
        ' Without -outfile, the output is written next to the source, with the extension taken
        ' from -outfmt: book.xps.
        Dim oRun As HelperRun = Run(sDir, sBook, "-verb", "convert", "-outfmt", "xps")
        Assert.Equal(0, oRun.ExitCode)
        Assert.StartsWith("XPS of " & sBook, File.ReadAllText(Path.Combine(sDir, "book.xps")))
    End Sub

    <Fact>
    Public Sub ConvertToXlsxSavesTheWholeWorkbook()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = Path.Combine(sDir, "copy.xlsx")
        ' A conversion to xlsx goes through SaveAs with FileFormat 51, the Excel code for an Open
        ' XML workbook. The "-prange 2" is ignored: the copy holds the whole book, hidden sheet
        ' included.
        Dim oRun As HelperRun = Run(sDir, TestSupport.WriteFile(sDir, "book.xls", Book), "-verb", "convert", "-outfmt", "xlsx", "-outfile", sOut, "-prange", "2")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal("51", Field(Assert.Single(oRun.Calls("SaveAs")), "FileFormat"))
        ' Trim ignores a difference in trailing newlines between the written book and the saved
        ' copy.
        Assert.Equal(Book.Trim(), File.ReadAllText(sOut).Trim())
        Assert.Empty(oRun.Calls("ExportAsFixedFormat"))
    End Sub

    <Fact>
    Public Sub GetinfoCountsThePagesOfEverySheetHiddenOnesIncluded()
        Dim sDir As String = TestSupport.NewFolder()
        ' getinfo counts every sheet, hidden ones included: 2 + 2 + 3 + 1 = 8. It prints nothing
        ' and quits Excel once.
        Dim oRun As HelperRun = Run(sDir, TestSupport.WriteFile(sDir, "book.xlsx", Book), "-verb", "getinfo")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Contains("ProcessedPages=8", oRun.Log)
        Assert.Empty(oRun.Calls("PrintOut"))
        Assert.Single(oRun.Calls("Quit"))
    End Sub

    <Fact>
    Public Sub CsvGoesThroughOpenText()
        Dim sDir As String = TestSupport.NewFolder()
        ' A .csv source is opened with OpenText, with Local=True, and never with Open; the
        ' three-line table prints as 3 pages.
        Dim oRun As HelperRun = Run(sDir, TestSupport.WriteFile(sDir, "table.csv", "a,b" & vbLf & "1,2" & vbLf & "3,4" & vbLf), "-verb", "print", "-prn", TestSupport.Printer1)
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal("True", Field(Assert.Single(oRun.Calls("OpenText")), "Local"))
        Assert.Empty(oRun.Calls("Open"))
        Assert.Equal("3", Field(Assert.Single(oRun.Calls("PrintOut")), "Pages"))
    End Sub

    <Theory>
    <InlineData("scan", "book.xlsx")>
    <InlineData("print", "none.xlsx")>
    Public Sub BadVerbOrMissingSourceFails(ByVal sVerb As String, ByVal sName As String)
        Dim sDir As String = TestSupport.NewFolder()
        TestSupport.WriteFile(sDir, "book.xlsx", Book)
        ' With an unknown verb or a source that does not exist, the run fails before any workbook
        ' is opened.
        Dim oRun As HelperRun = Run(sDir, Path.Combine(sDir, sName), "-verb", sVerb)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Calls("Open"))
        Assert.Empty(oRun.Calls("PrintOut"))
    End Sub
End Class
