' AcrobatHelper (003) through its program, on PDFs the tests make.
Public Class AcrobatHelperTests
    Private Const Part As String = "003_AcrobatHelper"
    Private Const Exe As String = "AcrobatHelper.exe"

    ''' <summary>
    ''' print file printer copies collate image dpi handling center rotate tray pages log, on a 5-page PDF.
    ''' </summary>
    Private Shared Function Print(ByVal sDir As String, ByVal sCopies As String, ByVal sCollate As String, ByVal sImage As String, ByVal sCenter As String, ByVal sRotate As String, ByVal sTray As String, ByVal sPages As String) As HelperRun
        ' Every print run starts from a fresh 5-page PDF with the dpi argument 600 and the
        ' handling argument 3; the expected lines show that handling as PageHandling=2.
        Dim sPdf As String = TestSupport.WritePdf(sDir, "doc.pdf", 5)
        Return TestSupport.Run(sDir, Part, Exe, {"print", sPdf, TestSupport.Printer2, sCopies, sCollate, sImage, "600", "3", sCenter, sRotate, sTray, sPages, Path.Combine(sDir, "log.html")})
    End Function

    ''' <summary>
    ''' Builds the journal line one print call of the helper must leave; the pages in it are
    ''' zero-based, so the user's page 2 appears as 1.
    ''' </summary>
    Private Shared Function PrintLine(ByVal sPages As String, ByVal nCopies As Integer, ByVal sImage As String, ByVal sFlags As String, ByVal bRotate As Boolean) As String
        Return String.Join(vbTab, {"print", "Printer=" & TestSupport.Printer2, "Pages=" & sPages, "NumCopies=" & nCopies, "Interactive=silent", "PageHandling=2", sImage, "Flags=" & sFlags, "NUpAutoRotate=" & bRotate})
    End Function

    <Fact>
    Public Sub PrintSendsEachRangeClampedToTheDocument()
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = Print(sDir, "2", "0", "1", "0", "1", "1", "2-3,5-last")
        Assert.Equal(0, oRun.ExitCode)
        Dim sImage As String = "PrintAsImage=True" & vbTab & "BitmapDPI=600"
        ' On the 5-page file 2-3 becomes 1-2 and 5-last becomes 4-4. Without collate each range
        ' goes out once with NumCopies=2, so ProcessedPages is (2 + 1) × 2 = 6. Center 0 adds
        ' suppressCenter, and the image switch gives PrintAsImage with the 600 dpi passed in.
        Assert.Equal({PrintLine("1-2", 2, sImage, "suppressCenter,setPageSize", True), PrintLine("4-4", 2, sImage, "suppressCenter,setPageSize", True)}, oRun.Calls("print"))
        Assert.Single(oRun.Calls("Close"))
        Assert.Single(oRun.Calls("Exit"))
        Assert.Contains("ProcessedPages=6", oRun.Log)
        Assert.Contains("CloseHelperApp( 'success' )", oRun.Log)
        ' The second field of the Open line is the file opened: a copy of doc.pdf, which is gone
        ' once the run ends.
        Dim sOpened As String = oRun.Calls("Open")(0).Split(ControlChars.Tab)(1).Substring("File=".Length)
        Assert.NotEqual(Path.Combine(sDir, "doc.pdf"), sOpened)
        Assert.False(File.Exists(sOpened))
    End Sub

    <Fact>
    Public Sub CollateSendsOneCopyPerPassAndCountsEachPageOnce()
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = Print(sDir, "3", "1", "0", "1", "1", "1", "2-3")
        Assert.Equal(0, oRun.ExitCode)
        Dim sLine As String = PrintLine("1-2", 1, "PrintAsImage=False" & vbTab & "BitmapDPI=300", "setPageSize", True)
        ' With collate on, the 2-page range goes out three times with NumCopies=1 each, which
        ' still makes 2 × 3 = 6 pages processed.
        Assert.Equal({sLine, sLine, sLine}, oRun.Calls("print"))
        Assert.Contains("ProcessedPages=6", oRun.Log)
    End Sub

    <Theory>
    <InlineData("1", "1", "1", "setPageSize", True)>
    <InlineData("0", "0", "0", "suppressCenter,suppressRotate", False)>
    Public Sub SwitchesSetTheFlagBits(ByVal sCenter As String, ByVal sRotate As String, ByVal sTray As String, ByVal sFlags As String, ByVal bRotate As Boolean)
        Dim oRun As HelperRun = Print(TestSupport.NewFolder(), "1", "0", "0", sCenter, sRotate, sTray, "1")
        Assert.Equal(0, oRun.ExitCode)
        ' With center, rotate and tray all on, only setPageSize is set. With all three off, the
        ' flags are suppressCenter and suppressRotate, and NUpAutoRotate is off. Image off prints
        ' at 300 dpi rather than the 600 passed.
        Assert.Equal({PrintLine("0-0", 1, "PrintAsImage=False" & vbTab & "BitmapDPI=300", sFlags, bRotate)}, oRun.Calls("print"))
    End Sub

    <Fact>
    Public Sub RangePastTheEndStopsTheLoop()
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = Print(sDir, "1", "0", "0", "1", "1", "1", "2,6,1")
        Assert.Equal(0, oRun.ExitCode)
        ' Page 2 goes out as 1-1. Page 6 lies past the 5-page end, so the loop stops there and
        ' page 1 is never sent.
        Assert.Equal({"Pages=1-1"}, oRun.Calls("print").Select(Function(s) s.Split(ControlChars.Tab)(2)))
        Assert.Contains("Pages range '6-6' is out of the document!", oRun.Log)
        Assert.Contains("ProcessedPages=1", oRun.Log)
    End Sub

    <Theory>
    <InlineData("0", "doc.pdf", True)>
    <InlineData("1", "none.pdf", False)>
    Public Sub RefusedJobsPrintNothingAndFail(ByVal sCopies As String, ByVal sFile As String, ByVal bOpened As Boolean)
        Dim sDir As String = TestSupport.NewFolder()
        TestSupport.WritePdf(sDir, "doc.pdf", 2)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", Path.Combine(sDir, sFile), TestSupport.Printer2, sCopies, "0", "0", "300", "3", "1", "1", "1", "all", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Calls("print"))
        ' Zero copies still opens doc.pdf, so it is closed and the application exited; the missing
        ' none.pdf is never opened, so neither call is made.
        Assert.Equal(bOpened, oRun.Calls("Close").Length = 1 And oRun.Calls("Exit").Length = 1)
        Assert.Contains("CloseHelperApp( 'FAIL!' )", oRun.Log)
    End Sub
End Class
