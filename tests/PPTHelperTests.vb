' PPTHelper, both generations, through their programs: 002 (positional arguments) and 009 (-verb
' arguments), on the PowerPoint.Application stand-in. A presentation's slides are its lines.
Public Class PPTHelper002Tests
    Private Const Part As String = "002_PPTHelper"
    Private Const Exe As String = "PPTHelper.exe"

    ''' <summary>
    ''' Writes deck.pptx with one line per slide, slide 1 to slide n, each ending in a line feed.
    ''' </summary>
    Private Shared Function Deck(ByVal sDir As String, ByVal nSlides As Integer) As String
        Return TestSupport.WriteFile(sDir, "deck.pptx", String.Join(vbLf, Enumerable.Range(1, nSlides).Select(Function(i) "slide " & i)) & vbLf)
    End Function

    ''' <summary>
    ''' Returns the value of the name=value field in a tab-separated line; First throws if the line
    ''' has no such field.
    ''' </summary>
    Private Shared Function Field(ByVal sLine As String, ByVal sName As String) As String
        Return sLine.Split(ControlChars.Tab).First(Function(s) s.StartsWith(sName & "=")).Substring(sName.Length + 1)
    End Function

    <Fact>
    Public Sub PrintSendsEachRangeWithCopiesAndCollateToThePrinter()
        Dim sDir As String = TestSupport.NewFolder()
        ' The positional print arguments are action, deck, printer, copies, collate, ranges and
        ' log.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", Deck(sDir, 5), TestSupport.Printer2, "2", "1", "2-3,5", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Dim sTail As String = vbTab & "Copies=2" & vbTab & "Collate=True" & vbTab & "OutputType=1"
        ' There is one PrintOut per range, and the single slide 5 is sent as 5-5. ProcessedPages
        ' counts slides times copies, (2 + 1) × 2 = 6, and Open must carry AutomationSecurity 3.
        Assert.Equal({"PrintOut" & vbTab & "Printer=" & TestSupport.Printer2 & vbTab & "Slides=2-3" & sTail,
                      "PrintOut" & vbTab & "Printer=" & TestSupport.Printer2 & vbTab & "Slides=5-5" & sTail}, oRun.Calls("PrintOut"))
        Assert.Contains("ProcessedPages=6", oRun.Log)
        Assert.Single(oRun.Calls("Quit"))
        Assert.Equal("3", Field(oRun.Calls("Open")(0), "AutomationSecurity"))
    End Sub

    <Fact>
    Public Sub ConvertExportsTheRangeInTheChosenFormat()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = Path.Combine(sDir, "out.pdf")
        ' The convert arguments are action, deck, format, ranges, output, overwrite and log. PDF/A
        ' exports as a PDF with the PDF/A flag set, and ProcessedPages counts the two slides of
        ' 2-3.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", Deck(sDir, 4), "PDF/A", "2-3", sOut, "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Single(oRun.Calls("ExportAsFixedFormat"))
        Assert.StartsWith("PDF of ", File.ReadAllText(sOut))
        Assert.Contains("slides 2-3, PDF/A=True" & vbLf & "slide 2" & vbLf & "slide 3" & vbLf, File.ReadAllText(sOut))
        Assert.Contains("ProcessedPages=2", oRun.Log)
    End Sub

    ' First at least 1, an open or too large end is the last slide, a range past the end stops the loop.
    <Theory>
    <InlineData("0-9", "1-3")>
    <InlineData("2-last", "2-3")>
    <InlineData("2,7,3", "2-2")>
    Public Sub SlideRangesAreClampedToTheShorterPresentation(ByVal sRanges As String, ByVal sPrinted As String)
        Dim sDir As String = TestSupport.NewFolder()
        ' On three slides, 0-9 prints 1-3 and 2-last prints 2-3. In 2,7,3 the 7 ends the loop, so
        ' slide 3 is never printed.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", Deck(sDir, 3), TestSupport.Printer1, "1", "0", sRanges, "no"})
        Assert.Equal(0, oRun.ExitCode)
        ' Field picks the Slides= value from each PrintOut line, and the values are joined by
        ' spaces.
        Assert.Equal(sPrinted, String.Join(" ", oRun.Calls("PrintOut").Select(Function(s) Field(s, "Slides"))))
    End Sub

    ''' <summary>
    ''' With zero copies or an unknown printer the deck is opened and closed once, but nothing
    ''' prints and the log records the failure.
    ''' </summary>
    <Theory>
    <InlineData(TestSupport.Printer1, "0")>
    <InlineData("NoSuchPrinter", "1")>
    Public Sub PrintIsRefusedBeforeAnyPrintOut(ByVal sPrinter As String, ByVal sCopies As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", Deck(sDir, 3), sPrinter, sCopies, "1", "all", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Calls("PrintOut"))
        Assert.Single(oRun.Calls("Close"))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", oRun.Log)
    End Sub

    <Fact>
    Public Sub WithoutOverwriteTheExistingFileStaysAndANumberedOneIsWritten()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = TestSupport.WriteFile(sDir, "out.pdf", "old")
        ' With overwrite 0 the existing out.pdf keeps its text, and the xps export goes to out
        ' (1).pdf, keeping the .pdf name as given.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", Deck(sDir, 2), "xps", "all", sOut, "0", "no"})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal("old", File.ReadAllText(sOut))
        Assert.StartsWith("XPS of ", File.ReadAllText(Path.Combine(sDir, "out (1).pdf")))
    End Sub

    <Fact>
    Public Sub WithOverwriteOnlyTheFirstRangeReplacesTheFile()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = TestSupport.WriteFile(sDir, "out.pdf", "old")
        ' The first range, 1, replaces out.pdf, and the second, 3, goes to the next numbered name.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", Deck(sDir, 3), "pdf", "1,3", sOut, "1", "no"})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Contains("slides 1-1", File.ReadAllText(sOut))
        Assert.Contains("slides 3-3", File.ReadAllText(Path.Combine(sDir, "out (1).pdf")))
    End Sub

    ''' <summary>
    ''' The cases are no arguments at all, print without its log, and convert with only three
    ''' arguments. In each, the argument count check fails before anything is opened.
    ''' </summary>
    <Theory>
    <InlineData()>
    <InlineData("print", "x.pptx", "P", "1", "1", "all")>
    <InlineData("convert", "x.pptx", "pdf")>
    Public Sub TooFewArgumentsFailWithNothingOpened(ByVal ParamArray aArgs As String())
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aArgs)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("Not enough quantity of arguments", oRun.Output)
        Assert.Empty(oRun.Journal)
    End Sub
End Class

Public Class PPTHelper009Tests
    Private Const Part As String = "009_PPTHelper"
    Private Const Exe As String = "PPTHelper.exe"

    Private Shared Function Run(ByVal sDir As String, ByVal nSlides As Integer, ByVal ParamArray aArgs As String()) As HelperRun
        Dim sDeck As String = TestSupport.WriteFile(sDir, "deck.pptx", String.Join(vbLf, Enumerable.Range(1, nSlides).Select(Function(i) "slide " & i)) & vbLf)
        ' Writes a deck with one line per slide, then puts -src and -log in front of the caller's
        ' flags.
        Return TestSupport.Run(sDir, Part, Exe, {"-src", sDeck, "-log", Path.Combine(sDir, "log.html")}.Concat(aArgs).ToArray())
    End Function

    ' Without -potype the slides themselves are printed; with it, its output type reaches PrintOut.
    <Theory>
    <InlineData("1")>
    <InlineData("5", "-potype", "5")>
    Public Sub PrintSendsSlidesCopiesAndOutputTypeToThePrinter(ByVal sOutputType As String, ByVal ParamArray aPoType As String())
        Dim sDir As String = TestSupport.NewFolder()
        ' sOutputType is the expected value and the rest are extra flags; without -potype the
        ' output type is 1. ProcessedPages is 2 slides × 3 copies = 6.
        Dim oRun As HelperRun = Run(sDir, 5, {"-verb", "print", "-prn", TestSupport.Printer2, "-copies", "3", "-collate", "0", "-prange", "2-3"}.Concat(aPoType).ToArray())
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal({"PrintOut" & vbTab & "Printer=" & TestSupport.Printer2 & vbTab & "Slides=2-3" & vbTab & "Copies=3" & vbTab & "Collate=False" & vbTab & "OutputType=" & sOutputType}, oRun.Calls("PrintOut"))
        Assert.Contains("ProcessedPages=6", oRun.Log)
        ' AutomationSecurity=3 must be the last field of the first Open call.
        Assert.EndsWith("AutomationSecurity=3", oRun.Calls("Open")(0))
    End Sub

    <Fact>
    Public Sub ConvertExportsAllSlidesToTheOutputFile()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = Path.Combine(sDir, "out.xps")
        ' Without -prange every slide is exported, 1-3, and xps sets PDF/A to False.
        Dim oRun As HelperRun = Run(sDir, 3, "-verb", "convert", "-outfmt", "xps", "-outfile", sOut, "-overwrite", "1")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Single(oRun.Calls("ExportAsFixedFormat"))
        Assert.StartsWith("XPS of ", File.ReadAllText(sOut))
        Assert.Contains("slides 1-3, PDF/A=False", File.ReadAllText(sOut))
    End Sub

    <Fact>
    Public Sub GetInfoReportsTheSlideCount()
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = Run(sDir, 4, "-verb", "getinfo")
        Assert.Equal(0, oRun.ExitCode)
        ' Carriage returns are removed so the match holds whatever line ends the log uses; here
        ' ProcessedPages is the slide count.
        Assert.Contains("<!--data-->" & vbLf & "  ProcessedPages=4" & vbLf, oRun.Log.Replace(vbCr, ""))
        Assert.Empty(oRun.Calls("PrintOut"))
    End Sub

    <Fact>
    Public Sub ARangePastTheLastSlideIsSkippedWhileTheOthersExport()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = Path.Combine(sDir, "out.pdf")
        ' Unlike 002, the range past the end, 7, is skipped and the later ranges still export,
        ' each to its own file. 2-3 goes to out.pdf and 4-last, as 4-5, to out (1).pdf, so 2 + 2 =
        ' 4 pages.
        Dim oRun As HelperRun = Run(sDir, 5, "-verb", "convert", "-prange", "7,2-3,4-last", "-outfmt", "pdf", "-outfile", sOut)
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal({"Slides=2-3", "Slides=4-5"}, oRun.Calls("ExportAsFixedFormat").Select(Function(s) s.Split(ControlChars.Tab).Last()))
        Assert.Contains("slides 2-3", File.ReadAllText(sOut))
        Assert.Contains("slides 4-5", File.ReadAllText(Path.Combine(sDir, "out (1).pdf")))
        Assert.Contains("ProcessedPages=4", oRun.Log)
    End Sub

    <Fact>
    Public Sub WithOverwriteOnlyTheFirstRangeReplacesTheFile()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = TestSupport.WriteFile(sDir, "out.pdf", "old")
        ' Same as in 002 but with -verb flags: range 1 replaces out.pdf and range 3 goes to out
        ' (1).pdf.
        Dim oRun As HelperRun = Run(sDir, 3, "-verb", "convert", "-prange", "1,3", "-outfmt", "pdf", "-outfile", sOut, "-overwrite", "1")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Contains("slides 1-1", File.ReadAllText(sOut))
        Assert.Contains("slides 3-3", File.ReadAllText(Path.Combine(sDir, "out (1).pdf")))
    End Sub

    <Fact>
    Public Sub AnOverLongPathIsOpenedFromACopyThatIsRemovedAfterwards()
        ' A 200-character folder name makes the deck path over-long. The file that Open receives
        ' must lie outside sDir, and its folder must be gone after the run.
        Dim sDir As String = Directory.CreateDirectory(Path.Combine(TestSupport.NewFolder(), New String("d"c, 200))).FullName
        Dim oRun As HelperRun = Run(sDir, 2, "-verb", "getinfo")
        Assert.Equal(0, oRun.ExitCode)
        Dim sOpened As String = oRun.Calls("Open")(0).Split(ControlChars.Tab)(1).Substring("File=".Length)
        Assert.False(sOpened.StartsWith(sDir))
        Assert.False(Directory.Exists(Path.GetDirectoryName(sOpened)))
    End Sub

    <Fact>
    Public Sub AnUnknownVerbFailsTheLoad()
        Dim sDir As String = TestSupport.NewFolder()
        ' An unknown verb fails while the command line is loaded, before any call is recorded.
        Dim oRun As HelperRun = Run(sDir, 2, "-verb", "scan")
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Journal)
        Assert.Contains("PPTHelperLoadCMD() failed.", oRun.Log)
    End Sub
End Class
