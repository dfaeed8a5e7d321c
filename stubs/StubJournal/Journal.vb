' Stand-in support (not the host programs' code): every host stand-in in stubs/ records its calls here.
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' One line per call that opens, prints, exports, saves or quits, appended to the file named by
''' HELPER_STUB_JOURNAL (default: helper-stubs-journal.txt in the temp folder). Fields are tab-separated:
''' the call's name first, then name=value pairs.
''' </summary>
Public Class Journal
    Public Const JournalVariable As String = "HELPER_STUB_JOURNAL"

    Public Shared Function JournalPath() As String
        Dim sPath As String = Environment.GetEnvironmentVariable(JournalVariable)
        If String.IsNullOrEmpty(sPath) Then sPath = Path.Combine(Path.GetTempPath(), "helper-stubs-journal.txt")
        Return sPath
    End Function

    Public Shared Sub Record(ByVal sCall As String, ByVal ParamArray aFields() As Object)
        Dim aLine As New List(Of String) From {sCall}
        For Each oField As Object In aFields
            aLine.Add(Convert.ToString(oField))
        Next
        SyncLock GetType(Journal)
            File.AppendAllText(JournalPath(), String.Join(vbTab, aLine) & vbLf)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The printer System.Drawing (CUPS here) reports as the default now. Mono keeps the default it
    ''' read first; listing the printers reads it anew.
    ''' </summary>
    Public Shared Function IsPrinterInstalled(ByVal sPrinter As String) As Boolean
        Return System.Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String)().Contains(sPrinter)
    End Function

    Public Shared Function DefaultPrinterName() As String
        Dim nInstalled As Integer = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count
        Return New System.Drawing.Printing.PrinterSettings().PrinterName
    End Function
End Class

''' <summary>
''' The stand-ins' document model: a document's pages (slides, sheets, drawing pages) are the
''' non-empty lines of its file; a PDF's pages are its /Type /Page objects.
''' </summary>
Public Class StubDocument
    Public Shared Function Pages(ByVal sFile As String) As List(Of String)
        Return File.ReadAllLines(sFile).Where(Function(s) s.Trim().Length > 0).ToList()
    End Function

    Public Shared Function PdfPageCount(ByVal sFile As String) As Integer
        Return Regex.Matches(File.ReadAllText(sFile, Text.Encoding.GetEncoding(28591)), "/Type\s*/Page(?![A-Za-z])").Count
    End Function

    ''' <summary>
    ''' Writes an export's target: a text naming what was written from what.
    ''' </summary>
    Public Shared Sub WriteTarget(ByVal sTarget As String, ByVal sText As String)
        File.WriteAllText(sTarget, sText & vbLf)
    End Sub
End Class
