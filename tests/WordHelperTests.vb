' WordHelper (011) through its program, with the Word.Application stand-in (stubs/Word).
Public Class WordHelperTests
    Private Const Part As String = "011_WordHelper"
    Private Const Exe As String = "WordHelper.exe"

    ' Ten pages (the stand-in's pages are the non-empty lines).
    Private Shared Function TenPageDoc(ByVal sDir As String) As String
        ' The result is ten lines, "page 1" to "page 10", each ending in vbLf. The .docx name is
        ' the only thing that makes it a Word document.
        Return TestSupport.WriteFile(sDir, "doc.docx", String.Join(vbLf, Enumerable.Range(1, 10).Select(Function(n) "page " & n)) & vbLf)
    End Function

    ''' <summary>
    ''' Same lookup as the other test classes: the value of the first tab-separated "Name=" item of
    ''' a journal line, throwing if it is absent.
    ''' </summary>
    Private Shared Function Field(ByVal sLine As String, ByVal sName As String) As String
        Return sLine.Split(ControlChars.Tab).First(Function(s) s.StartsWith(sName & "=")).Substring(sName.Length + 1)
    End Function

    <Fact>
    Public Sub PrintSendsThePageListCopiesAndCollateToPrintOut()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TenPageDoc(sDir)
        ' "7--1" has an end of -1, which reaches PrintOut as 9999999. Printed is 8 because 1-3
        ' gives 3 pages, 5 gives 1, and 7 to the last page gives 4. With 2 copies, ProcessedPages
        ' is 16. The collate argument "1" becomes Collate=True.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, TestSupport.Printer2, "2", "1", "1-3,5,7--1", "", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Dim sPrint As String = Assert.Single(oRun.Calls("PrintOut"))
        Assert.Equal(TestSupport.Printer2, Field(sPrint, "Printer"))
        Assert.Equal("4", Field(sPrint, "Range"))
        Assert.Equal("1-3,5,7-9999999", Field(sPrint, "Pages"))
        Assert.Equal("2", Field(sPrint, "Copies"))
        Assert.Equal("True", Field(sPrint, "Collate"))
        Assert.Equal("8", Field(sPrint, "Printed"))
        ' The paper's width and height (of a portrait sheet) reach their own parameters.
        Assert.True(CInt(Field(sPrint, "PaperWidth")) < CInt(Field(sPrint, "PaperHeight")))
        ' Eight pages, two copies each.
        Assert.Contains("ProcessedPages=16", oRun.Log)
        Assert.Contains("CloseHelperApp( 'success' )", oRun.Log)
        ' Quit is the last journal call and reports no open documents, so every document was
        ' closed before Word quit.
        Assert.Equal("Quit" & vbTab & "OpenDocuments=0", oRun.Journal.Last())
        ' Word worked on copies, never on the user's file, and the copies are gone.
        Dim sOpened As String = Field(oRun.Calls("OpenNoRepairDialog")(0), "File")
        ' The opened file differs from sDoc and is gone after the run, while sDoc remains.
        Assert.NotEqual(sDoc, sOpened)
        Assert.False(File.Exists(sOpened))
        Assert.True(File.Exists(sDoc))
    End Sub

    <Fact>
    Public Sub ConvertExportsThePagesToTheOutputFile()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sOut As String = Path.Combine(sDir, "out.pdf")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", TenPageDoc(sDir), "pdf", "2-4", sOut, "x", "", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Dim sExport As String = Assert.Single(oRun.Calls("ExportAsFixedFormat"))
        Assert.Equal("PDF", Field(sExport, "Format"))
        Assert.Equal("2-4", Field(sExport, "Pages"))
        Assert.StartsWith("PDF of ", File.ReadAllText(sOut))
        Assert.Contains("pages 2-4 of 10", File.ReadAllText(sOut))
        Assert.Contains("ProcessedPages=3", oRun.Log)
        Assert.Equal("Quit" & vbTab & "OpenDocuments=0", oRun.Journal.Last())
    End Sub

    ' "all" switches PrintOut to the whole document; a range past the last page counts nothing.
    <Theory>
    <InlineData("ALL", "0", "10", 30)>
    <InlineData("12-15", "4", "0", 0)>
    Public Sub PrintRangeAndProcessedPages(ByVal sPages As String, ByVal sRange As String, ByVal sPrinted As String, ByVal nProcessed As Integer)
        ' In the "ALL" row (case does not matter), Range 0 and 10 pages times 3 copies give 30.
        ' The "12-15" row lies past page 10: Range 4, with 0 pages printed and counted. Collate
        ' "0" gives False.
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", TenPageDoc(sDir), TestSupport.Printer1, "3", "0", sPages, "", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Dim sPrint As String = Assert.Single(oRun.Calls("PrintOut"))
        Assert.Equal(sRange, Field(sPrint, "Range"))
        Assert.Equal(sPrinted, Field(sPrint, "Printed"))
        Assert.Equal("False", Field(sPrint, "Collate"))
        ' CRs are removed, then the trailing vbLf anchors the number, so "ProcessedPages=3" cannot
        ' match inside "ProcessedPages=30".
        Assert.Contains("ProcessedPages=" & nProcessed & vbLf, oRun.Log.Replace(vbCr, ""))
    End Sub

    ' PDF/A is PDF with the ISO 19005-1 flag; 0 to -1 is the whole document, while a from/to
    ' range starting at 0 starts (and counts) at page 1.
    <Theory>
    <InlineData("pdf/a", "0--1", "PDF/A", "0", "True", "1-10", 10)>
    <InlineData("xps", "0-5", "XPS", "3", "False", "1-5", 5)>
    Public Sub ExportFormatAndRange(ByVal sFormat As String, ByVal sPages As String, ByVal sExported As String, ByVal sRange As String, ByVal sIso As String, ByVal sExportedPages As String, ByVal nProcessed As Integer)
        Dim sDir As String = TestSupport.NewFolder()
        ' The name carries no format, so the content prefix checked below comes only from the
        ' format argument.
        Dim sOut As String = Path.Combine(sDir, "out.file")
        ' In the pdf/a row, "0--1" becomes Range 0 with Pages 1-10 and 10 counted, plus the ISO
        ' flag. In the xps row, "0-5" becomes Range 3 with Pages 1-5, so page 0 is counted as page
        ' 1 and the total is 5.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", TenPageDoc(sDir), sFormat, sPages, sOut, "x", "", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Dim sExport As String = Assert.Single(oRun.Calls("ExportAsFixedFormat"))
        Assert.Equal(sExported, Field(sExport, "Format"))
        Assert.Equal(sRange, Field(sExport, "Range"))
        Assert.Equal(sIso, Field(sExport, "UseISO19005_1"))
        Assert.Equal(sExportedPages, Field(sExport, "Pages"))
        Assert.StartsWith(sExported & " of ", File.ReadAllText(sOut))
        Assert.Contains("ProcessedPages=" & nProcessed & vbLf, oRun.Log.Replace(vbCr, ""))
    End Sub

    ' Copies below 1 and a printer that is not installed are refused before PrintOut; a missing
    ' document or too few arguments start no Word at all.
    <Theory>
    <InlineData(True, "print", "{doc}", "HelperPDF", "0", "1", "all", "", "{log}")>
    <InlineData(True, "print", "{doc}", "NoSuchPrinter", "1", "1", "all", "", "{log}")>
    <InlineData(False, "convert", "{dir}/none.docx", "pdf", "all", "{dir}/out.pdf", "x", "", "{log}")>
    <InlineData(False, "convert", "{doc}", "pdf", "all", "{dir}/out.pdf", "x", "")>
    Public Sub RefusedJobsFail(ByVal bWordStarted As Boolean, ByVal ParamArray aArgs As String())
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TenPageDoc(sDir)
        ' Placeholders are filled per run. {doc} and {log} are replaced before {dir}, and their
        ' values contain no placeholder. "{dir}/none.docx" names a file that is never written.
        Dim aReal As String() = aArgs.Select(Function(s) s.Replace("{doc}", sDoc).Replace("{log}", Path.Combine(sDir, "log.html")).Replace("{dir}", sDir)).ToArray()
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aReal)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Calls("PrintOut"))
        Assert.Empty(oRun.Calls("ExportAsFixedFormat"))
        ' Word counts as started exactly when one Quit was recorded: true for the copies and
        ' printer rows, false for the missing document and the row without a log path.
        Assert.Equal(bWordStarted, oRun.Calls("Quit").Length = 1)
        ' None of the refused runs may leave out.pdf behind.
        Assert.False(File.Exists(Path.Combine(sDir, "out.pdf")))
    End Sub
End Class
