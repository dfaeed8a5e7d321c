' WBHelper (006) through its program, under Xvfb (run the tests with xvfb-run -a). Mono's WebBrowser has
' no engine here: the page never loads, so a print run is followed up to navigation and then ended.
Public Class WBHelperTests
    Private Const Part As String = "006_WBHelper"
    Private Const Exe As String = "WBHelper.exe"

    ' A path longer than the helpers' limit is copied into the helper folder first; a short one is
    ' navigated as it is.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub PrintNavigatesToTheLocalFileOrItsCopy(ByVal bLongPath As Boolean)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sPage As String = TestSupport.WriteFile(sDir, If(bLongPath, New String("p"c, 200), "page") & ".html", "<html><body>one</body></html>")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sPage, TestSupport.Printer1, "2", Path.Combine(sDir, "log.html")}, 15)
        Assert.Contains(" OpenWebFile(): succeed", oRun.Log)
        Assert.DoesNotContain("CloseHelperApp(", oRun.Log)
        Dim sOpened As String = Text.RegularExpressions.Regex.Match(oRun.Log, "GetProcessableDocumentFile\(\) successfuly returned: '([^']*)'").Groups(1).Value
        Assert.Equal(bLongPath, sOpened <> sPage)
        Assert.Equal("<html><body>one</body></html>", File.ReadAllText(sOpened))
        If bLongPath Then Directory.Delete(Path.GetDirectoryName(sOpened), True)
    End Sub

    ' Copies 0 is refused once the log setting is read; too few arguments and an unknown action fail
    ' before it, so their message goes to the console.
    <Theory>
    <InlineData(True, "print", "page.html", "HelperPDF", "0")>
    <InlineData(False, "print", "page.html", "HelperPDF")>
    <InlineData(False, "scan", "page.html", "HelperPDF", "1")>
    Public Sub BadCommandLinesFailTheLoad(ByVal bLogged As Boolean, ByVal ParamArray aArgs As String())
        Dim sDir As String = TestSupport.NewFolder()
        TestSupport.WriteFile(sDir, "page.html", "<html></html>")
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aArgs.Concat({Path.Combine(sDir, "log.html")}).ToArray(), 60)
        Assert.Equal(1, oRun.ExitCode)
        If bLogged Then
            Assert.Contains("WBHelperLoadCMD() failed!", oRun.Log)
            Assert.Contains("CloseHelperApp( 'FAIL!' )", oRun.Log)
        Else
            Assert.Contains("WBHelperLoadCMD()", oRun.Output)
            Assert.Equal("", oRun.Log)
        End If
        Assert.DoesNotContain("OpenWebFile()", oRun.Log)
    End Sub
End Class
