' DRHelper (004) through its program: a DWF printed through the viewer stand-in on the given
' printer, and the load rules that refuse a job.
Public Class DRHelperTests
    Private Const Part As String = "004_DRHelper"
    Private Const Exe As String = "DRHelper.exe"

    ''' <summary>
    ''' Reads the CUPS default by running lpstat -d and keeping what follows the last colon,
    ''' trimmed, so a line ending in "destination: P1" gives "P1"; output without any colon comes
    ''' back whole. The output is read to its end before WaitForExit, so a full pipe cannot hold up
    ''' the child process.
    ''' </summary>
    Private Shared Function DefaultPrinter() As String
        Dim oLpstat As Process = Process.Start(New ProcessStartInfo("lpstat", "-d") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim sOut As String = oLpstat.StandardOutput.ReadToEnd()
        oLpstat.WaitForExit()
        Return sOut.Substring(sOut.LastIndexOf(":"c) + 1).Trim()
    End Function

    ''' <summary>
    ''' Runs once with Printer2 and once with Printer1, and both runs must end with Printer1 as the
    ''' default. The earlier default therefore has to come back whether or not the program had to
    ''' change it.
    ''' </summary>
    <Theory>
    <InlineData(TestSupport.Printer2)>
    <InlineData(TestSupport.Printer1)>
    Public Sub PrintReachesTheViewerWithThePrinterAsDefaultAndPutsTheOldDefaultBack(ByVal sPrinter As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "plan.dwf", "sheet 1" & vbLf & "sheet 2" & vbLf)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, sPrinter, "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        ' The document has two lines, and the call is expected to carry Pages=2 with the dialog
        ' and print flags both on.
        Assert.Equal({"SimplePrint" & vbTab & "File=" & sDoc & vbTab & "Printer=" & sPrinter & vbTab & "Pages=2" & vbTab & "ShowDialog=True" & vbTab & "Print=True"}, oRun.Calls("SimplePrint"))
        Assert.Contains("CloseHelperApp( 'success' )", oRun.Log)
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
    End Sub

    <Fact>
    Public Sub AFileThatFailsToOpenStillPutsTheOldDefaultBack()
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", Path.Combine(sDir, "none.dwf"), TestSupport.Printer2, "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("PrintDWFFile() failed.", oRun.Log)
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
    End Sub

    ''' <summary>
    ''' Each row breaks one load rule: zero copies, only four arguments (Take drops the log path),
    ''' the action plot, or an unknown printer. An empty journal means no call was made at all.
    ''' </summary>
    <Theory>
    <InlineData("print", TestSupport.Printer2, "0", 5)>
    <InlineData("print", TestSupport.Printer2, "1", 4)>
    <InlineData("plot", TestSupport.Printer2, "1", 5)>
    <InlineData("print", "NoSuchPrinter", "1", 5)>
    Public Sub RefusedJobsEndWithExitCode1AndPrintNothing(ByVal sAction As String, ByVal sPrinter As String, ByVal sCopies As String, ByVal nArgs As Integer)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "plan.dwf", "sheet 1" & vbLf)
        Dim aArgs As String() = {sAction, sDoc, sPrinter, sCopies, Path.Combine(sDir, "log.html")}
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aArgs.Take(nArgs).ToArray())
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Journal)
        Assert.Equal(TestSupport.Printer1, DefaultPrinter())
    End Sub
End Class
