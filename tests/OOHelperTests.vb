' OOHelper (001) through its program, and the shared classes of 010 its jobs rest on.
Public Class OOHelperTests
    Private Const Part As String = "001_OOHelper"
    Private Const Exe As String = "OOHelper.exe"

    ''' <summary>
    ''' The positional print arguments are action, document, printer, copies, collate, ranges and
    ''' log. A collate of "1" must arrive as Collate=True, and the ranges pass through unchanged
    ''' even though the document has only three lines.
    ''' </summary>
    <Fact>
    Public Sub PrintSendsPagesCopiesAndCollateToThePrinter()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "doc.odt", "one" & vbLf & "two" & vbLf & "three" & vbLf)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, TestSupport.Printer1, "2", "1", "2-3,5", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal({"Print" & vbTab & "Printer=" & TestSupport.Printer1 & vbTab & "CopyCount=2" & vbTab & "Collate=True" & vbTab & "Pages=2-3,5" & vbTab & "Wait=True"}, oRun.Calls("Print"))
        Assert.Contains("CloseHelperApp( 'success' )", oRun.Log)
        ' The office opened a copy, never the user's file, and the copy is gone.
        Dim sOpened As String = oRun.Calls("loadComponentFromURL")(0).Split(ControlChars.Tab)(1).Substring("File=".Length)
        ' The file name is the second tab field of the first loadComponentFromURL call, with its
        ' File= prefix removed. It must differ from the user's document and be gone after the run,
        ' while the user's document stays.
        Assert.NotEqual(sDoc, sOpened)
        Assert.False(File.Exists(sOpened))
        Assert.True(File.Exists(sDoc))
    End Sub

    ''' <summary>
    ''' The convert arguments are action, document, format, output, overwrite flag and log. The .ods
    ''' input must pick the calc exporter, and its two lines must read as 2 pages.
    ''' </summary>
    <Fact>
    Public Sub ConvertWritesThePdfWithTheExporterOfTheInputsType()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "sheet.ods", "a" & vbLf & "b" & vbLf)
        Dim sOut As String = Path.Combine(sDir, "out.pdf")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", sDoc, "pdf", sOut, "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Single(oRun.Calls("storeToURL"))
        Assert.StartsWith("calc_pdf_Export of ", File.ReadAllText(sOut))
        Assert.Contains("2 pages", File.ReadAllText(sOut))
    End Sub

    ''' <summary>
    ''' The first run uses overwrite "0" on an existing output, so it fails and leaves the file's
    ''' text untouched. The second run, on the same path with "1", replaces the file using the
    ''' writer exporter.
    ''' </summary>
    <Fact>
    Public Sub ConvertKeepsAnExistingOutputUnlessOverwriteIsOn()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "doc.odt", "one" & vbLf)
        Dim sOut As String = TestSupport.WriteFile(sDir, "exist.pdf", "mine")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", sDoc, "pdf", sOut, "0", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("SaveAsPDF() failed!", oRun.Log)
        Assert.Equal("mine", File.ReadAllText(sOut))
        oRun = TestSupport.Run(sDir, Part, Exe, {"convert", sDoc, "pdf", sOut, "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Assert.StartsWith("writer_pdf_Export of ", File.ReadAllText(sOut))
    End Sub

    ''' <summary>
    ''' Collate is "0", the ranges are "all", and the log is given as a bare file name rather than a
    ''' full path. The success line must still turn up in oRun.Log.
    ''' </summary>
    <Fact>
    Public Sub AFileWithoutExtensionPrintsWithALogInTheCurrentFolder()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "doc", "one" & vbLf)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, TestSupport.Printer1, "1", "0", "all", "log.html"})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Single(oRun.Calls("Print"))
        Assert.Contains("CloseHelperApp( 'success' )", oRun.Log)
    End Sub

    ''' <summary>
    ''' A relative output path makes the PDF save fail. Close and terminate must still each be
    ''' called exactly once, so the failure path shuts down both the document and the office.
    ''' </summary>
    <Fact>
    Public Sub ARelativeOutputPathFailsAndTheOfficeIsReleased()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "doc.odt", "one" & vbLf)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"convert", sDoc, "pdf", "out.pdf", "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("SaveAsPDF() failed!", oRun.Log)
        Assert.Single(oRun.Calls("Close"))
        Assert.Single(oRun.Calls("terminate"))
    End Sub

    ''' <summary>
    ''' One row has too few arguments and the other an unknown action with a full list. Neither may
    ''' record a call or leave any file in the folder, not even a log.
    ''' </summary>
    <Theory>
    <InlineData("print", "x.odt", "P")>
    <InlineData("scan", "x.odt", "P", "1", "1", "all", "no")>
    Public Sub BadArgumentsFailWithNothingWritten(ByVal ParamArray aArgs As String())
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aArgs)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Journal)
        Assert.Empty(Directory.GetFiles(sDir))
    End Sub
End Class

Public Class SharedClassesTests
    ''' <summary>
    ''' Parses one range string into a CRangesCollection and renders each item as first..last,
    ''' joined by spaces, so "1;4" becomes "1..1 4..4".
    ''' </summary>
    Private Shared Function Ranges(ByVal s As String) As String
        Dim oRanges As New CRangesCollection
        oRanges.Add(s)
        Return String.Join(" ", Enumerable.Range(0, oRanges.GetItemsQuantity).Select(Function(i) oRanges.GeItem(i).m_nFirst & ".." & oRanges.GeItem(i).m_nLast))
    End Function

    ''' <summary>
    ''' A last of -1 marks an open end, as for "all" and "5-last". A single number gives a one-page
    ''' range, a semicolon separates ranges, and text that is not a number throws FormatException.
    ''' </summary>
    <Fact>
    Public Sub RangesParse()
        Assert.Equal("0..-1", Ranges("all"))
        Assert.Equal("2..5", Ranges("2-5"))
        Assert.Equal("3..3", Ranges("3"))
        Assert.Equal("5..-1", Ranges("5-last"))
        Assert.Equal("1..1 4..4", Ranges("1;4"))
        Assert.Throws(Of FormatException)(Function() Ranges("x"))
    End Sub

    ''' <summary>
    ''' The overlap keeps the larger first and the smaller last, so 3..8 with 1..5 gives 3..5. A
    ''' last of -1 takes the other range's end, and -3 counts back from it: 10 - 3 + 1 = 8. Ranges
    ''' that do not meet give Nothing.
    ''' </summary>
    <Fact>
    Public Sub RangeIntersection()
        Assert.Equal("3..5", Ranges2(New CRange(3, 8).IntersectionWith(New CRange(1, 5))))
        Assert.Equal("4..10", Ranges2(New CRange(4, -1).IntersectionWith(New CRange(1, 10))))
        Assert.Equal("4..8", Ranges2(New CRange(4, -3).IntersectionWith(New CRange(1, 10))))
        Assert.Null(New CRange(6, 9).IntersectionWith(New CRange(1, 5)))
        Assert.Equal("4..8", Ranges2(New CRange(4, 8).IntersectionWith(New CRange(1, -1))))
    End Sub

    Private Shared Function Ranges2(ByVal r As CRange) As String
        Return r.m_nFirst & ".." & r.m_nLast
    End Function

    ''' <summary>
    ''' Each call for a.pdf returns the next free name, first a (1).pdf and then a (2).pdf. A
    ''' 300-character name is cut so the whole path is 218 characters and still ends in n.pdf, and
    ''' the repeat call keeps that length.
    ''' </summary>
    <Fact>
    Public Sub UniqueFileNamesAreNumberedAndCutToTheLengthLimit()
        Dim oTools As New CFileTools("test")
        Dim sDir As String = TestSupport.NewFolder()
        Dim sFirst As String = oTools.CreateUnicueFileName(Path.Combine(sDir, "a.pdf"))
        Assert.Equal(Path.Combine(sDir, "a.pdf"), sFirst)
        Assert.Equal(Path.Combine(sDir, "a (1).pdf"), oTools.CreateUnicueFileName(Path.Combine(sDir, "a.pdf")))
        Assert.Equal(Path.Combine(sDir, "a (2).pdf"), oTools.CreateUnicueFileName(Path.Combine(sDir, "a.pdf")))
        Dim sLong As String = oTools.CreateUnicueFileName(Path.Combine(sDir, New String("n"c, 300) & ".pdf"))
        Assert.Equal(218, sLong.Length)
        Assert.EndsWith("n.pdf", sLong)
        Assert.Equal(218, oTools.CreateUnicueFileName(Path.Combine(sDir, New String("n"c, 300) & ".pdf")).Length)
    End Sub

    <Fact>
    Public Sub ProcessableDocumentFile()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "d.txt", "x")
        Dim oCommon As New CCommon("test")
        ' The one-argument form gives a readable file back as it is; the helper form always copies.
        Assert.Equal(sDoc, oCommon.GetProcessableDocumentFile(sDoc))
        ' Each call to the helper form gives a new copy, and a missing file gives an empty string.
        ' Clean removes the copies made.
        Dim sCopy As String = oCommon.GetProcessableDocumentFile(sDoc, "Test")
        Assert.NotEqual(sDoc, sCopy)
        Assert.Equal("x", File.ReadAllText(sCopy))
        Assert.NotEqual(sCopy, oCommon.GetProcessableDocumentFile(sDoc, "Test"))
        Assert.Equal("", oCommon.GetProcessableDocumentFile(Path.Combine(sDir, "none.txt"), "Test"))
        oCommon.Clean()
        Assert.False(File.Exists(sCopy))
    End Sub

    <Fact>
    Public Sub CommandLineParser()
        ' The first element is the program name, and keys match regardless of case. A value such
        ' as -2 is still taken as a value, and an unparsable x falls back to each reader's
        ' default. A trailing key with no value reads as empty, not as the default.
        Dim oParser As New CCmdLineParser({"prog.exe", "-verb", "print", "-Copies", "3", "-range", "-2", "-collate", "false", "-bad", "x", "-last"})
        Assert.Equal("print", oParser.GetFeatureValue("-verb", ""))
        Assert.Equal(3, oParser.GetIntegerFeatureValue("-copies", 1))
        Assert.Equal("-2", oParser.GetFeatureValue("-range", ""))
        Assert.False(oParser.GetBooleanFeatureValue("-collate", True))
        Assert.True(oParser.GetBooleanFeatureValue("-bad", True))
        Assert.Equal(7, oParser.GetIntegerFeatureValue("-bad", 7))
        Assert.Equal("none", oParser.GetFeatureValue("-missing", "none"))
        Assert.Equal("", oParser.GetFeatureValue("-last", "none"))
        Assert.Contains("-verb print", oParser.GetCommandLine())
    End Sub
End Class
