' NuanceHelper (015) through its program, on PDFs the tests make. Each run waits 10 s for the app to close.
Public Class NuanceHelperTests
    Private Const Part As String = "015_NuanceHelper"
    Private Const Exe As String = "NuanceHelper.exe"

    ''' <summary>
    ''' print file printer copies collate pages shrink log, on a 5-page PDF, to Printer2.
    ''' </summary>
    Private Shared Function Print(ByVal sCopies As String, ByVal sCollate As String, ByVal sPages As String) As HelperRun
        Dim sDir As String = TestSupport.NewFolder()
        Dim sPdf As String = TestSupport.WritePdf(sDir, "doc.pdf", 5)
        Return TestSupport.Run(sDir, Part, Exe, {"print", sPdf, TestSupport.Printer2, sCopies, sCollate, sPages, "1", Path.Combine(sDir, "log.html")})
    End Function

    ''' <summary>
    ''' The zero-based pages of each PrintPagesSilent job.
    ''' </summary>
    Private Shared Function Jobs(ByVal oRun As HelperRun) As String
        Return String.Join(" ", oRun.Calls("PrintPagesSilent").Select(Function(s) s.Split(ControlChars.Tab)(2).Substring("Pages=".Length)))
    End Function

    ''' <summary>
    ''' The CUPS default printer now (this process's System.Drawing would keep the one it read first).
    ''' </summary>
    Private Shared Function DefaultPrinter() As String
        Dim oInfo As New ProcessStartInfo("lpstat", "-d") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using oProcess As Process = Process.Start(oInfo)
            Dim sOut As String = oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            Return sOut.Substring(sOut.IndexOf(":") + 1).Trim()
        End Using
    End Function

    <Fact>
    Public Sub PrintSendsCollatedRangesOnThePrinterAndRestoresTheDefault()
        Dim oRun As HelperRun = Print("2", "1", "2-3,5-last")
        Assert.Equal(0, oRun.ExitCode)
        Dim aJob As String() = {"1-2", "4-4", "1-2", "4-4"}
        Assert.Equal(aJob.Select(Function(s) String.Join(vbTab, {"PrintPagesSilent", "Printer=" & TestSupport.Printer2, "Pages=" & s, "PSLevel=2", "BinaryOK=1", "ShrinkToFit=1"})), oRun.Calls("PrintPagesSilent"))
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
        Assert.Single(oRun.Calls("Exit"))
        Assert.Contains("ProcessedPages=6", oRun.Log)
    End Sub

    <Fact>
    Public Sub UncollatedCopiesSendOnePagePerJobRangeByRange()
        Dim oRun As HelperRun = Print("2", "0", "1-2,4")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal("0-0 0-0 1-1 1-1 3-3 3-3", Jobs(oRun))
        Assert.Contains("ProcessedPages=6", oRun.Log)
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
    End Sub

    <Theory>
    <InlineData("1")>
    <InlineData("0")>
    Public Sub RangePastTheEndStopsTheLoop(ByVal sCollate As String)
        ' Page 6 is the first past the end of the 5 pages.
        Dim oRun As HelperRun = Print("1", sCollate, "2,6,1")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal("1-1", Jobs(oRun))
        Assert.Contains("is out of the document!", oRun.Log)
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
    End Sub

    <Fact>
    Public Sub AFailedPrintStillRestoresTheDefault()
        ' 3-2 ends before it starts, so the app refuses the job.
        Dim oRun As HelperRun = Print("1", "1", "3-2")
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("PrintPDFFile() failed.", oRun.Log)
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
    End Sub

    <Fact>
    Public Sub CopiesBelowOneAreRefusedBeforeTheDefaultChanges()
        Dim oRun As HelperRun = Print("0", "1", "all")
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Calls("PrintPagesSilent"))
        Assert.Single(oRun.Calls("Exit"))
        Assert.Contains("m_nCopiesToPrint = 0", oRun.Log)
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
    End Sub
End Class
