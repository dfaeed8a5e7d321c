' PSHelper (008) through its program, over the PSDirect replacement (Ghostscript and CUPS).
Public Class PSHelperTests
    ''' <summary>
    ''' Part and Exe locate the program as Part/src/bin/Debug/Exe under the repository root, where
    ''' TestSupport.ProgramPath looks for it.
    ''' </summary>
    Private Const Part As String = "008_PSHelper"
    Private Const Exe As String = "PSHelper.exe"

    ''' <summary>
    ''' A PostScript file of nPages pages, each with red text.
    ''' </summary>
    Private Shared Function WritePs(ByVal sDir As String, ByVal nPages As Integer) As String
        ' The PostScript loop "1 1 nPages { ... } for" runs its body once for each n from 1 to
        ' nPages, drawing "Page n" in red and calling showpage, so the file has exactly nPages
        ' pages; nPages = 3 gives pages reading "Page 1" to "Page 3".
        Return TestSupport.WriteFile(sDir, "doc.ps", "%!PS" & vbLf & "/Helvetica findfont 40 scalefont setfont" & vbLf &
            "1 1 " & nPages & " { /n exch def 1 0 0 setrgbcolor 100 100 moveto (Page ) show n 3 string cvs show showpage } for" & vbLf)
    End Function

    Private Shared Function Field(ByVal sLine As String, ByVal sName As String) As String
        ' A journal line is the call name followed by tab-separated Name=Value items; this returns
        ' the value of the first item that starts with "Name=", and First throws if there is none,
        ' so a missing field fails the test. The "=" keeps "Page" from matching "Pages=".
        Return sLine.Split(ControlChars.Tab).First(Function(s) s.StartsWith(sName & "=")).Substring(sName.Length + 1)
    End Function

    ''' <summary>
    ''' The call name with the pages rendered for Ghostscript jobs, e.g. "GSPrintFile 2-3 (2)".
    ''' </summary>
    Private Shared Function Summary(ByVal oRun As HelperRun) As String
        ' Journal order is kept and the parts are joined with "|", so the expected string checks
        ' which calls were made, how many, and in what order; for example, "GSPrintFile" with
        ' From=2, To=3, Pages=2, Color=1 becomes "GSPrintFile 2-3 (2)".
        Return String.Join("|", oRun.Journal.Select(Function(s) If(s.StartsWith("GSPrintFile"),
            "GSPrintFile " & Field(s, "From") & "-" & Field(s, "To") & " (" & Field(s, "Pages") & ")" & If(Field(s, "Color") = "0", " grey", ""),
            s.Split(ControlChars.Tab)(0))))
    End Function

    <Fact>
    Public Sub PrintDirectSendsTheFileAsACupsJob()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sPs As String = WritePs(sDir, 2)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", "direct", sPs, "HelperPDF2", "2", "all", "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        ' Assert.Single fails unless PS2Printer was called exactly once, and returns that call's
        ' line.
        Dim sCall As String = Assert.Single(oRun.Calls("PS2Printer"))
        Assert.Equal("2", Field(sCall, "Copies"))
        ' A real CUPS job on that printer.
        Dim oLpstat As Process = Process.Start(New ProcessStartInfo("lpstat", "-W all -o HelperPDF2") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is read to the end before WaitForExit, so lpstat cannot block on a full
        ' pipe. "-W all" lists completed jobs as well as pending ones.
        Dim sJobs As String = oLpstat.StandardOutput.ReadToEnd()
        oLpstat.WaitForExit()
        ' Job ids appear as "Printer-Job"; the trailing space stops job 1 from matching a line for
        ' job 12.
        Assert.Contains("HelperPDF2-" & Field(sCall, "Job") & " ", sJobs)
        Assert.Contains("CloseHelperApp( 'success' )", oRun.Log)
    End Sub

    <Fact>
    Public Sub ConvertWritesThePdfOfAllPages()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = Path.Combine(sDir, "out.pdf")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", WritePs(sDir, 3), "pdf", sOut, "0", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        ' Code page 28591 (Latin-1) maps each byte to one character, so binary streams in the PDF
        ' can be read as text and searched without decoding errors.
        Dim sPdf As String = File.ReadAllText(sOut, Text.Encoding.GetEncoding(28591))
        Assert.StartsWith("%PDF", sPdf)
        ' The negative lookahead leaves out the "/Type /Pages" tree node, so only page objects
        ' count: three PostScript pages give three matches.
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(sPdf, "/Type\s*/Page(?![A-Za-z])").Count)
        ' The pattern needs a space after "out", so it matches leftover siblings such as "out
        ' (1).pdf" but not out.pdf itself.
        Assert.Empty(Directory.GetFiles(sDir, "out *"))
    End Sub

    ' auto: a whole-document colour job on a PostScript printer goes straight to it; a raw queue, grey
    ' or a page range goes through Ghostscript, and each range is printed once.
    <Theory>
    <InlineData("HelperPDF", "all", "1", "PS2Printer")>
    <InlineData("HelperRaw", "all", "1", "GSPrintFile 1-4 (4)")>
    <InlineData("HelperPDF", "all", "0", "GSPrintFile 1-4 (4) grey")>
    <InlineData("HelperPDF", "2-3,4", "1", "GSPrintFile 2-3 (2)|GSPrintFile 4-4 (1)")>
    Public Sub AutoPicksDirectOrGhostscript(ByVal sPrinter As String, ByVal sPages As String, ByVal sColor As String, ByVal sExpected As String)
        Dim sDir As String = TestSupport.NewFolder()
        ' The 4-page document makes "all" resolve to 1-4. "no" takes the place of the log path.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", "auto", WritePs(sDir, 4), sPrinter, "1", sPages, sColor, "no"})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal(sExpected, Summary(oRun))
        ' Field throws on a line without Job, so every recorded call, PS2Printer and GSPrintFile
        ' alike, must report a job id other than 0.
        Assert.All(oRun.Journal, Sub(s) Assert.NotEqual("0", Field(s, "Job")))
    End Sub

    <Fact>
    Public Sub GhostPrintsOnlyTheRangesPages()
        Dim sDir As String = TestSupport.NewFolder()
        ' On the five-page file, "2-last-1" resolves to pages 2 to 4, which is three pages, as
        ' asserted on the next check.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", "ghost", WritePs(sDir, 5), TestSupport.Printer1, "1", "2-last-1", "1", "no"})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal("GSPrintFile 2-4 (3)", Summary(oRun))
    End Sub

    ' A failed conversion leaves no file at the output path, and an earlier file there stays as it was.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub FailedConversionLeavesNoOutput(ByVal bEarlierFile As Boolean)
        Dim sDir As String = TestSupport.NewFolder()
        ' "nosuchoperator" is not a defined PostScript name, so interpreting the file stops with
        ' an error.
        Dim sBad As String = TestSupport.WriteFile(sDir, "bad.ps", "%!PS" & vbLf & "nosuchoperator" & vbLf)
        Dim sOut As String = Path.Combine(sDir, "out.pdf")
        If bEarlierFile Then File.WriteAllText(sOut, "earlier")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", sBad, "pdf", sOut, "0", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("GSConvertFile() failed!", oRun.Log)
        ' The output exists only when it was created beforehand, and then it keeps its "earlier"
        ' text; the next check also requires that no temporary out* sibling is left.
        Assert.Equal(bEarlierFile, File.Exists(sOut))
        If bEarlierFile Then Assert.Equal("earlier", File.ReadAllText(sOut))
        Assert.Empty(Directory.GetFiles(sDir, "out*").Where(Function(s) s <> sOut))
    End Sub

    ''' <summary>
    ''' Each row breaks the load differently: "scan" is an unknown action, the print row has seven
    ''' arguments where other print runs pass eight, and the convert row lacks the log path.
    ''' </summary>
    <Theory>
    <InlineData("scan", "doc.ps", "HelperPDF", "1", "all", "1", "no", "x")>
    <InlineData("print", "auto", "doc.ps", "HelperPDF", "1", "all", "1")>
    <InlineData("convert", "doc.ps", "pdf", "out.pdf", "0")>
    Public Sub BadCommandLinesFailTheLoad(ByVal ParamArray aArgs As String())
        Dim sDir As String = TestSupport.NewFolder()
        ' Run sets the working directory to sDir, so the relative "doc.ps" in the rows resolves to
        ' this file.
        WritePs(sDir, 1)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aArgs)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("PSHelperLoadCMD()", oRun.Output)
        Assert.Empty(oRun.Journal)
        Assert.False(File.Exists(Path.Combine(sDir, "out.pdf")))
    End Sub
End Class
