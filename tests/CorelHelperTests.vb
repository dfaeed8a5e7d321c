' CorelHelper (005) through its program, with the CorelDRAW.Application stand-in.
Public Class CorelHelperTests
    Private Const Part As String = "005_CorelHelper"
    Private Const Exe As String = "CorelHelper.exe"

    ''' <summary>
    ''' Gives the value of the tab-separated name=value field sName in a journal line; First throws
    ''' when no such field is there.
    ''' </summary>
    Private Shared Function Field(ByVal sLine As String, ByVal sName As String) As String
        Return sLine.Split(ControlChars.Tab).First(Function(s) s.StartsWith(sName & "=")).Substring(sName.Length + 1)
    End Function

    <Fact>
    Public Sub PrintSendsPrinterCopiesAndCollate()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "logo.cdr", "logo 4x3" & vbLf & vbLf & "card" & vbLf)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, "HelperPDF2", "2", "1", "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        ' One PrintOut call carries Copies=2 and the page count, so ProcessedPages below is 2
        ' pages × 2 copies = 4.
        Assert.Equal({"PrintOut" & vbTab & "Printer=HelperPDF2" & vbTab & "Copies=2" & vbTab & "Collate=True" & vbTab & "Placement=0" & vbTab & "Pages=2"}, oRun.Calls("PrintOut"))
        Assert.Single(oRun.Calls("Close"))
        Assert.Single(oRun.Calls("Quit"))
        Assert.Contains("ProcessedPages=4", oRun.Log)
        Assert.Contains("CloseHelperApp( 'success' )", oRun.Log)
    End Sub

    <Theory>
    <InlineData("pdf", "PublishToPDF", "PDF of ")>
    <InlineData("TIFF", "Export", "Filter 772 (image type 4) of ")>
    Public Sub ConvertWritesTheTarget(ByVal sFormat As String, ByVal sCall As String, ByVal sWritten As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "plan.cdr", "a" & vbLf & "b" & vbLf & "c" & vbLf)
        Dim sOut As String = Path.Combine(sDir, "out.x")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", sDoc, sFormat, sOut, "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal(sOut, Field(oRun.Calls(sCall).Single(), "Target"))
        Assert.Equal(sWritten & sDoc & ", 3 pages" & vbLf, File.ReadAllText(sOut))
        Assert.Contains("ProcessedPages=3", oRun.Log)
    End Sub

    <Theory>
    <InlineData("4x3", "1", "0")>
    <InlineData("4x3|30x1", "1", "1")>
    <InlineData("1x30", "1", "1")>
    <InlineData("30x40", "0", "0")>
    Public Sub BestFitSwitchesToFitToPageOnlyForAPageLargerThanThePaper(ByVal sPages As String, ByVal sBestFit As String, ByVal sPlacement As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "d.cdr", sPages.Replace("|", vbLf))
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, TestSupport.Printer1, "1", "0", sBestFit, "no"})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal(sPlacement, Field(oRun.Calls("PrintOut").Single(), "Placement"))
    End Sub

    <Theory>
    <InlineData("print", "{doc}", "HelperPDF", "0", "1", "1", "{log}")>
    <InlineData("convert", "{doc}", "doc", "{dir}/out.doc", "1", "{log}")>
    Public Sub ZeroCopiesOrAnUnknownFormatFailAndTheDocumentIsClosed(ByVal ParamArray aArgs As String())
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "d.cdr", "a" & vbLf)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aArgs.Select(Function(s) s.Replace("{doc}", sDoc).Replace("{log}", Path.Combine(sDir, "log.html")).Replace("{dir}", sDir)).ToArray())
        Assert.Equal(1, oRun.ExitCode)
        ' Both runs fail only after the document was opened, so the journal holds just the open,
        ' the close and the quit, with no print or export.
        Assert.Equal({"OpenDocument", "Close", "Quit"}, oRun.Journal.Select(Function(s) s.Split(ControlChars.Tab)(0)))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", oRun.Log)
    End Sub

    <Theory>
    <InlineData("0", "out (1).pdf")>
    <InlineData("1", "out.pdf")>
    Public Sub OverwriteOffWritesAUniqueName(ByVal sOverwrite As String, ByVal sWritten As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "d.cdr", "a" & vbLf)
        TestSupport.WriteFile(sDir, "out.pdf", "old")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", sDoc, "pdf", Path.Combine(sDir, "out.pdf"), sOverwrite, "no"})
        Assert.Equal(0, oRun.ExitCode)
        Assert.StartsWith("PDF of ", File.ReadAllText(Path.Combine(sDir, sWritten)))
        ' The old text survives exactly when overwrite was off.
        Assert.Equal(sOverwrite = "0", File.ReadAllText(Path.Combine(sDir, "out.pdf")) = "old")
    End Sub
End Class
