' OutlookHelper (014) through its program: download from the Outlook stand-in's inbox folder, print
' and unpack messages the tests write as .eml (and turn into .msg through the program itself).
Public Class OutlookHelperTests
    Private Const Part As String = "014_OutlookHelper"
    Private Const Exe As String = "OutlookHelper.exe"

    ''' <summary>
    ''' A multipart message with CRLF line ends. It holds a plain-text body with characters that
    ''' need HTML encoding, plus a base64 attachment named notes.txt.
    ''' </summary>
    Private Const Mail As String = "From: Ann Lee <ann@example.com>" & vbCrLf &
        "To: Bob Roe <bob@example.com>, carl@example.com" & vbCrLf &
        "Cc: dee@example.com" & vbCrLf &
        "Subject: Quarterly report" & vbCrLf &
        "Date: Tue, 15 Dec 2026 10:30:00 +0000" & vbCrLf &
        "MIME-Version: 1.0" & vbCrLf &
        "Content-Type: multipart/mixed; boundary=""XX""" & vbCrLf & vbCrLf &
        "--XX" & vbCrLf &
        "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf &
        "Hello Bob, 3 < 5 & café ""q"" 'a'" & vbCrLf &
        "--XX" & vbCrLf &
        "Content-Type: text/plain" & vbCrLf &
        "Content-Disposition: attachment; filename=""notes.txt""" & vbCrLf &
        "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf &
        "bGluZSBvbmUKbGluZSB0d28K" & vbCrLf &
        "--XX--" & vbCrLf

    ''' <summary>
    ''' A message with a single HTML part and no recipients, used by the rows that need an HTML
    ''' body.
    ''' </summary>
    Private Const HtmlMail As String = "From: old@example.com" & vbCrLf &
        "Subject: Old news" & vbCrLf &
        "Content-Type: text/html; charset=utf-8" & vbCrLf & vbCrLf &
        "<p>old <b>news</b></p>" & vbCrLf

    ''' <summary>
    ''' The CUPS default printer now. It is then set back to Printer1, so a failed check does not
    ''' spill into later tests.
    ''' </summary>
    Private Shared Function TakeDefaultPrinter() As String
        ' The default is read before the reset, so the value returned is the one the program left
        ' behind. The printer name is whatever follows the last colon of the lpstat -d output.
        Dim oLpstat As Process = Process.Start(New ProcessStartInfo("lpstat", "-d") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim sOut As String = oLpstat.StandardOutput.ReadToEnd()
        oLpstat.WaitForExit()
        Process.Start("lpadmin", "-d " & TestSupport.Printer1).WaitForExit()
        Return sOut.Substring(sOut.LastIndexOf(":"c) + 1).Trim()
    End Function

    ''' <summary>
    ''' The files the log's data block lists, in order.
    ''' </summary>
    Private Shared Function Listed(ByVal oRun As HelperRun) As String()
        ' Takes the log from the <!--data--> marker onward and keeps the trimmed lines that start
        ' with f. From each of these it keeps the file name found after the first double quote,
        ' with the closing quote dropped. A log without the marker makes Substring throw.
        Dim sBlock As String = oRun.Log.Substring(oRun.Log.IndexOf("<!--data-->"))
        Return sBlock.Split({vbLf}, StringSplitOptions.None).Select(Function(s) s.Trim()).Where(Function(s) s.StartsWith("f")).Select(Function(s) Path.GetFileName(s.Substring(s.IndexOf("""") + 1).TrimEnd(""""c))).ToArray()
    End Function

    Private Shared Function Unpack(ByVal sDir As String, ByVal sSrc As String, ByVal ParamArray aArgs As String()) As HelperRun
        ' The fixed part holds the unpack verb, the source, an out folder under sDir and the log
        ' path; the caller's flags are added after it.
        Dim aAll As New List(Of String) From {"-verb", "unpack", "-src", sSrc, "-outdir", Path.Combine(sDir, "out"), "-log", Path.Combine(sDir, "log.html")}
        aAll.AddRange(aArgs)
        Return TestSupport.Run(sDir, Part, Exe, aAll.ToArray())
    End Function

    ''' <summary>
    ''' Reads one output file, by name, from the out folder under sDir.
    ''' </summary>
    Private Shared Function Out(ByVal sDir As String, ByVal sName As String) As String
        Return File.ReadAllText(Path.Combine(sDir, "out", sName))
    End Function

    ''' <summary>
    ''' One message sits at the top of the inbox and the other in its read subfolder. With -unread 1
    ''' only the first is saved, with 0 both are, and each is named after its subject.
    ''' </summary>
    <Theory>
    <InlineData("1", "Quarterly report.msg")>
    <InlineData("0", "Quarterly report.msg|Old news.msg")>
    Public Sub DownloadSavesTheInboxMessagesAsMsgFiles(ByVal sUnread As String, ByVal sExpected As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sInbox As String = Path.Combine(sDir, "inbox")
        Directory.CreateDirectory(Path.Combine(sInbox, "read"))
        TestSupport.WriteFile(sInbox, "a.eml", Mail)
        TestSupport.WriteFile(Path.Combine(sInbox, "read"), "b.eml", HtmlMail)
        Environment.SetEnvironmentVariable("HELPER_OUTLOOK_INBOX", sInbox)
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"-verb", "download", "-outdir", Path.Combine(sDir, "out"), "-unread", sUnread, "-log", Path.Combine(sDir, "log.html")})
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal(sExpected.Split("|"c), Listed(oRun))
        ' There must be one SaveAs call for each file listed in the log.
        Assert.Equal(sExpected.Split("|"c).Length, oRun.Calls("SaveAs").Length)
        ' Every inbox item is closed, saved or not.
        Assert.Equal(2, oRun.Calls("Close").Length)
        ' A real .msg: a compound file the program reads back.
        Assert.Equal(&HD0, File.ReadAllBytes(Path.Combine(sDir, "out", "Quarterly report.msg"))(0))
        ' The saved .msg is unpacked again to text with its attachments, and the body and
        ' notes.txt must match the source message.
        Dim oBack As HelperRun = Unpack(sDir, Path.Combine(sDir, "out", "Quarterly report.msg"), "-outfmt", "txt", "-att", "1")
        Assert.Equal(0, oBack.ExitCode)
        Assert.StartsWith("Hello Bob, 3 < 5 & café", Out(sDir, "Quarterly report.txt"))
        Assert.Equal("line one" & vbLf & "line two" & vbLf, Out(sDir, "notes.txt"))
    End Sub

    <Fact>
    Public Sub DownloadOfAnEmptyInboxFails()
        Dim sDir As String = TestSupport.NewFolder()
        ' The inbox folder is never created, so the download has nothing to fetch.
        Environment.SetEnvironmentVariable("HELPER_OUTLOOK_INBOX", Path.Combine(sDir, "inbox"))
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"-verb", "download", "-outdir", Path.Combine(sDir, "out"), "-log", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("OLCloseHelperApp( 'FAIL!' )", oRun.Log)
    End Sub

    <Theory>
    <InlineData("16.0.0.0", "OpenSharedItem")>
    <InlineData("11.0.5510", "CreateItemFromTemplate")>
    Public Sub PrintOpensTheEmlAsMsgAndPrintsCopiesOnThePrinterThenRestoresTheDefault(ByVal sVersion As String, ByVal sOpen As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim sMail As String = TestSupport.WriteFile(sDir, "a.eml", Mail)
        Environment.SetEnvironmentVariable("HELPER_OUTLOOK_VERSION", sVersion)
        Dim oRun As HelperRun
        ' Finally clears the version variable even when the run throws, so later tests see no
        ' version set.
        Try
            oRun = TestSupport.Run(sDir, Part, Exe, {"-verb", "print", "-src", sMail, "-prn", TestSupport.Printer2, "-copies", "2", "-log", Path.Combine(sDir, "log.html")})
        Finally
            Environment.SetEnvironmentVariable("HELPER_OUTLOOK_VERSION", Nothing)
        End Try
        Assert.Equal(0, oRun.ExitCode)
        Assert.EndsWith("a.msg", Assert.Single(oRun.Calls(sOpen)))
        ' Two copies give two PrintOut calls, each ending with the subject and Printer2.
        ' ProcessedPages=2 and a single Close must follow.
        Assert.Equal(2, oRun.Calls("PrintOut").Count(Function(s) s.EndsWith(vbTab & "Subject=Quarterly report" & vbTab & "Printer=" & TestSupport.Printer2)))
        Assert.Single(oRun.Calls("Close"))
        Assert.Contains("ProcessedPages=2", oRun.Log)
        Assert.Equal(TestSupport.Printer1, TakeDefaultPrinter())
    End Sub

    <Fact>
    Public Sub PrintOfAMissingFileFailsAndKeepsTheDefault()
        Dim sDir As String = TestSupport.NewFolder()
        ' A missing source must fail before any PrintOut and must leave Printer1 as the default.
        Dim oRun As HelperRun = TestSupport.Run(sDir, Part, Exe, {"-verb", "print", "-src", Path.Combine(sDir, "none.msg"), "-prn", TestSupport.Printer2, "-log", Path.Combine(sDir, "log.html")})
        Assert.Equal(1, oRun.ExitCode)
        Assert.Empty(oRun.Calls("PrintOut"))
        Assert.Equal(TestSupport.Printer1, TakeDefaultPrinter())
    End Sub

    ''' <summary>
    ''' With -att 1, notes.txt joins the output; -getheader totxt adds a-headers.txt, which is
    ''' listed first.
    ''' </summary>
    <Theory>
    <InlineData("1", "a-headers.txt|a.eml|notes.txt")>
    <InlineData("0", "a-headers.txt|a.eml")>
    Public Sub UnpackWritesTheMessageItsHeaderTextAndWithAttItsAttachments(ByVal sAtt As String, ByVal sExpected As String)
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = Unpack(sDir, TestSupport.WriteFile(sDir, "a.eml", Mail), "-outfmt", "eml", "-att", sAtt, "-getheader", "totxt")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal(sExpected.Split("|"c), Listed(oRun))
        ' Both sides are sorted, so the out folder must hold exactly the listed files and nothing
        ' more.
        Assert.Equal(sExpected.Split("|"c).OrderBy(Function(s) s), Directory.GetFiles(Path.Combine(sDir, "out")).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        ' The eml output keeps the attachment either way.
        Assert.Contains("Content-Disposition: attachment; filename=""notes.txt""", Out(sDir, "a.eml"))
        ' This is the Date header's instant in local time, as a long date followed by a short
        ' time. It is computed here because the text depends on the machine's time zone and
        ' culture.
        Dim oSent As DateTime = New DateTimeOffset(2026, 12, 15, 10, 30, 0, TimeSpan.Zero).LocalDateTime
        ' Display names are quoted, the two To recipients are joined by "; ", and an Attachments
        ' line names notes.txt.
        Assert.Equal("From: ""Ann Lee"" <ann@example.com>" & vbCrLf &
                     "Sent: " & oSent.ToLongDateString & ", " & oSent.ToShortTimeString & vbCrLf &
                     "To: ""Bob Roe"" <bob@example.com>; carl@example.com" & vbCrLf &
                     "Cc: dee@example.com" & vbCrLf &
                     "Subject: Quarterly report" & vbCrLf &
                     "Attachments: notes.txt" & vbCrLf, Out(sDir, "a-headers.txt"))
    End Sub

    <Theory>
    <InlineData("msg", "mail", Nothing)>
    <InlineData("eml", "mail", "Hello Bob, 3 < 5 & café")>
    <InlineData("txt", "mail", "Hello Bob, 3 < 5 & café")>
    <InlineData("html", "html", "<p>old <b>news</b></p>")>
    <InlineData("mht", "html", "<p>old <b>news</b></p>")>
    <InlineData("doc", "html", "<p>old <b>news</b></p>")>
    Public Sub UnpackWritesEachFormat(ByVal sFmt As String, ByVal sMail As String, ByVal sBody As String)
        Dim sDir As String = TestSupport.NewFolder()
        ' The html, mht and doc rows use the HTML-only message and the others use the multipart
        ' one. For msg, only the first byte of the output is checked.
        Dim oRun As HelperRun = Unpack(sDir, TestSupport.WriteFile(sDir, "a.eml", If(sMail = "mail", Mail, HtmlMail)), "-outfmt", sFmt)
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal({"a." & sFmt}, Listed(oRun))
        If sFmt = "msg" Then
            ' An Outlook compound file.
            Assert.Equal(&HD0, File.ReadAllBytes(Path.Combine(sDir, "out", "a.msg"))(0))
            Return
        End If
        Dim sOut As String = Out(sDir, "a." & sFmt)
        Assert.Contains(sBody, sOut)
        ' The mht and doc outputs drop the mail headers, and only doc goes through SaveAs, exactly
        ' once.
        If sFmt = "mht" Or sFmt = "doc" Then
            ' Without the mail headers; the doc is what the word processor saved.
            Assert.DoesNotContain("Subject:", sOut)
            Assert.Equal(If(sFmt = "doc", 1, 0), oRun.Calls("SaveAs").Length)
        End If
    End Sub

    <Fact>
    Public Sub UnpackToMhtWrapsAPlainTextBodyHtmlEncodedAndDropsTheAttachments()
        Dim sDir As String = TestSupport.NewFolder()
        Dim oRun As HelperRun = Unpack(sDir, TestSupport.WriteFile(sDir, "a.eml", Mail), "-outfmt", "mht")
        Assert.Equal(0, oRun.ExitCode)
        Dim sOut As String = Out(sDir, "a.mht")
        ' The plain body is wrapped in <pre>, with <, &, é and both kinds of quote encoded.
        ' Neither the text/plain part nor the attachment name is left in the output.
        Assert.Contains("<pre>Hello Bob, 3 &lt; 5 &amp; caf&#233; &quot;q&quot; &#39;a&#39;", sOut)
        Assert.DoesNotContain("text/plain", sOut)
        Assert.DoesNotContain("notes.txt", sOut)
    End Sub

    <Fact>
    Public Sub UnpackToDocWithTomsgPutsTheHeaderTextAboveTheMessageAndUpdatesFields()
        Dim sDir As String = TestSupport.NewFolder()
        ' -getheader tomsg puts the header text at the very top of the doc, before the <pre> body.
        ' -updatefields 1 must call UpdateFields once, and the word processor must quit once.
        Dim oRun As HelperRun = Unpack(sDir, TestSupport.WriteFile(sDir, "a.eml", Mail), "-outfmt", "doc", "-getheader", "tomsg", "-updatefields", "1")
        Assert.Equal(0, oRun.ExitCode)
        Assert.Equal({"a.doc"}, Listed(oRun))
        Dim sOut As String = Out(sDir, "a.doc")
        Assert.StartsWith("From: ""Ann Lee"" <ann@example.com>" & vbCrLf, sOut)
        Assert.True(sOut.IndexOf("Attachments: notes.txt") < sOut.IndexOf("<pre>Hello Bob"))
        Assert.Single(oRun.Calls("UpdateFields"))
        Assert.Single(oRun.Calls("Quit"))
    End Sub

    <Theory>
    <InlineData("missing.eml", "txt")>
    <InlineData("a.eml", "html")>
    Public Sub UnpackFailsWithoutASourceOrABodyOfTheFormat(ByVal sSrc As String, ByVal sFmt As String)
        Dim sDir As String = TestSupport.NewFolder()
        TestSupport.WriteFile(sDir, "a.eml", Mail)
        ' A missing source fails the run, and so does asking for html from a message whose only
        ' body is plain text.
        Dim oRun As HelperRun = Unpack(sDir, Path.Combine(sDir, sSrc), "-outfmt", sFmt)
        Assert.Equal(1, oRun.ExitCode)
        Assert.Contains("OLCloseHelperApp( 'FAIL!' )", oRun.Log)
    End Sub
End Class
