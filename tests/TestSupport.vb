' What the tests share: starting a helper program with mono, its log and the stand-ins' journal,
' and the small input files the tests make.

' The helpers change the CUPS default printer, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class HelperRun
    Public ExitCode As Integer
    Public Output As String
    Public Log As String
    Public Journal As String()

    ''' <summary>
    ''' The journal lines of one call, e.g. Calls("PrintOut").
    ''' </summary>
    Public Function Calls(ByVal sCall As String) As String()
        Return Journal.Where(Function(s) s.Split(ControlChars.Tab)(0) = sCall).ToArray()
    End Function
End Class

Public Class TestSupport
    Public Shared ReadOnly Property RepoRoot As String
        Get
            Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
            While Not File.Exists(Path.Combine(sDir, "Helpers.sln"))
                sDir = Path.GetDirectoryName(sDir.TrimEnd("/"c))
            End While
            Return sDir
        End Get
    End Property

    ''' <summary>
    ''' A new empty folder for one test.
    ''' </summary>
    Public Shared Function NewFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "helpertest-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Public Shared Function WriteFile(ByVal sDir As String, ByVal sName As String, ByVal sText As String) As String
        Dim sPath As String = Path.Combine(sDir, sName)
        File.WriteAllText(sPath, sText)
        Return sPath
    End Function

    ''' <summary>
    ''' A small valid PDF with nPages pages.
    ''' </summary>
    Public Shared Function WritePdf(ByVal sDir As String, ByVal sName As String, ByVal nPages As Integer) As String
        Dim aObjects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", ""}
        Dim aKids As New List(Of String)
        For i As Integer = 1 To nPages
            aKids.Add((i + 2) & " 0 R")
            aObjects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] >>")
        Next
        aObjects(1) = "<< /Type /Pages /Kids [" & String.Join(" ", aKids) & "] /Count " & nPages & " >>"
        Dim sb As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim aOffsets As New List(Of Integer)
        For i As Integer = 0 To aObjects.Count - 1
            aOffsets.Add(sb.Length)
            sb.Append((i + 1) & " 0 obj" & vbLf & aObjects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim nXref As Integer = sb.Length
        sb.Append("xref" & vbLf & "0 " & (aObjects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each n As Integer In aOffsets
            sb.Append(n.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        sb.Append("trailer" & vbLf & "<< /Size " & (aObjects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & nXref & vbLf & "%%EOF" & vbLf)
        Return WriteFile(sDir, sName, sb.ToString())
    End Function

    ''' <summary>
    ''' Starts part's program (e.g. "001_OOHelper", "OOHelper.exe") with mono in sDir, with the
    ''' stand-ins' journal in sDir, and waits for it (nTimeoutSeconds; then it is killed). The log
    ''' is read from sDir/log.html, where the tests point it.
    ''' </summary>
    Public Shared Function Run(ByVal sDir As String, ByVal sPart As String, ByVal sExe As String, ByVal aArgs As String(), Optional ByVal nTimeoutSeconds As Integer = 120) As HelperRun
        Dim sJournal As String = Path.Combine(sDir, "journal.txt")
        Dim aQuoted As New List(Of String) From {Quote(ProgramPath(sPart, sExe))}
        aQuoted.AddRange(aArgs.Select(AddressOf Quote))
        Dim oInfo As New ProcessStartInfo("mono", String.Join(" ", aQuoted))
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oInfo.RedirectStandardError = True
        oInfo.WorkingDirectory = sDir
        oInfo.EnvironmentVariables("HELPER_STUB_JOURNAL") = sJournal
        Dim oRun As New HelperRun
        Using oProcess As Process = Process.Start(oInfo)
            Dim oErr = oProcess.StandardError.ReadToEndAsync()
            Dim oOut = oProcess.StandardOutput.ReadToEndAsync()
            If Not oProcess.WaitForExit(nTimeoutSeconds * 1000) Then oProcess.Kill()
            oProcess.WaitForExit()
            oRun.ExitCode = If(oProcess.HasExited, oProcess.ExitCode, -1)
            oRun.Output = oOut.Result & oErr.Result
        End Using
        Dim sLog As String = Path.Combine(sDir, "log.html")
        oRun.Log = If(File.Exists(sLog), File.ReadAllText(sLog), "")
        oRun.Journal = If(File.Exists(sJournal), File.ReadAllLines(sJournal), New String() {})
        Return oRun
    End Function

    Private Shared Function Quote(ByVal s As String) As String
        Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Public Shared Function ProgramPath(ByVal sPart As String, ByVal sExe As String) As String
        Return Path.Combine(RepoRoot, sPart, "src", "bin", "Debug", sExe)
    End Function

    ''' <summary>
    ''' The CUPS printers stubs/setup.sh adds: a PostScript one (the default) and a raw one.
    ''' </summary>
    Public Const Printer1 As String = "HelperPDF"
    Public Const Printer2 As String = "HelperRaw"
End Class
