' ACADHelper (012) through its program, with the AutoCAD.Application stand-in. A stand-in drawing
' is as wide as its longest line and as tall as its number of lines.
Public Class ACADHelperTests
    Private Const Part As String = "012_ACADHelper"
    Private Const Exe As String = "ACADHelper.exe"
    Private Const Wide As String = "+--------+" & vbLf & "|  plan  |" & vbLf & "+--------+" & vbLf

    Private Shared Function Field(ByVal sLine As String, ByVal sName As String) As String
        Return sLine.Split(ControlChars.Tab).First(Function(s) s.StartsWith(sName & "=")).Substring(sName.Length + 1)
    End Function

    <Fact>
    Public Sub PrintPlotsEachCopyToThePrinter()
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "plan.dwg", Wide)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, "HelperPDF2", "2", "1", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Dim sPlot As String = "PlotToDevice" & vbTab & "Printer=HelperPDF2" & vbTab & "Layout=Model" & vbTab & "PlotType=1" & vbTab & "UseStandardScale=True" & vbTab & "StandardScale=0" & vbTab & "CenterPlot=True" & vbTab & "PlotRotation=3" & vbTab & "QuietErrorMode=True"
        Assert.Equal({sPlot, sPlot}, oRun.Calls("PlotToDevice"))
        Assert.Contains("ProcessedPages=2", oRun.Log)
        ' A copy of the drawing was plotted and closed unsaved; the copy is gone, the user's file kept.
        Dim sOpened As String = Field(oRun.Calls("Open").Single(), "File")
        Assert.NotEqual(sDoc, sOpened)
        Assert.Contains("Close" & vbTab & "Name=" & sOpened & vbTab & "SaveChanges=False", oRun.Journal)
        Assert.False(File.Exists(sOpened))
        Assert.True(File.Exists(sDoc))
    End Sub

    ' This machine's printers all report portrait (Mono reads no orientation from CUPS), so the
    ' 0-degree case (wider than tall on a landscape printer) cannot be reached here.
    <Theory>
    <InlineData(Wide, "1", "Model", "3")>
    <InlineData("a|b|c", "1", "Model", "3")>
    <InlineData(Wide, "0", "Model", "0")>
    <InlineData("paper|a", "0", "Layout1", "0")>
    Public Sub RotationAndLayoutFollowTheDrawing(ByVal sDrawing As String, ByVal sAutoRotate As String, ByVal sLayout As String, ByVal sRotation As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sDoc As String = TestSupport.WriteFile(sDir, "d.dwg", sDrawing.Replace("|", vbLf))
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"print", sDoc, TestSupport.Printer1, "1", sAutoRotate, "no"})
        Assert.Equal(0, oRun.ExitCode)
        Dim sPlot As String = oRun.Calls("PlotToDevice").Single()
        Assert.Equal(sLayout, Field(sPlot, "Layout"))
        Assert.Equal(sRotation, Field(sPlot, "PlotRotation"))
    End Sub

    <Theory>
    <InlineData("print", "{dir}/none.dwg", "HelperPDF", "1", "1", "{log}")>
    <InlineData("print", "{dir}/d.dwg", "HelperPDF", "1")>
    Public Sub AMissingFileOrTooFewArgumentsFail(ByVal ParamArray aArgs As String())
        Dim sDir As String = TestSupport.NewFolder()
        TestSupport.WriteFile(sDir, "d.dwg", "a" & vbLf)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, aArgs.Select(Function(s) s.Replace("{dir}", sDir).Replace("{log}", Path.Combine(sDir, "log.html"))).ToArray())
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Journal)
    End Sub
End Class
