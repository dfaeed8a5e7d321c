' Declares four entry points from the native PSDirect.dll and runs the helper. Main parses the
' command line, processes the file only when parsing succeeded, and closes the helper through
' CloseHelperApp.
Option Explicit On
Imports System.Runtime.InteropServices

Module Module1
    ''' <summary>
    ''' CharSet.Unicode with ExactSpelling marshals strings as UTF-16 and binds to the exact export
    ''' name, with no A or W suffix added; by default, a Boolean parameter is marshalled as a
    ''' four-byte Win32 BOOL.
    ''' </summary>
    <DllImport("PSDirect.dll", EntryPoint:="IsPSPrinter", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> Public Function IsPSPrinter(ByVal lpszPrinterName As String) As Integer
    End Function
    <DllImport("PSDirect.dll", EntryPoint:="PS2Printer", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> Public Function PS2Printer(ByVal lpszPrinterName As String, ByVal lpszPSFilePath As String, ByVal nCopies As Integer) As Integer
    End Function
    <DllImport("PSDirect.dll", EntryPoint:="GSPrintFile", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> Public Function GSPrintFile(ByVal lpszPrinterName As String, ByVal lpszPSFilePath As String, ByVal nPageFrom As Integer, ByVal nPageTo As Integer, ByVal nCopies As Integer, ByVal bColor As Boolean) As Integer
    End Function
    <DllImport("PSDirect.dll", EntryPoint:="GSConvertFile", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> Public Function GSConvertFile(ByVal lpszOutputFMT As String, ByVal lpszSRCFilePath As String, ByVal lpszDSTFilePath As String) As Integer
    End Function

    Sub Main()
        Dim objHelperApp As CPSProcessor
        Dim bRes As Boolean = False

        objHelperApp = New CPSProcessor

        ' Processing, and the CloseHelperApp call that carries its result, happen only when every
        ' required argument was parsed.
        If objHelperApp.PSHelperLoadCMD Then

            bRes = objHelperApp.ProcessPSFile()

            objHelperApp.CloseHelperApp(bRes)
        End If

        objHelperApp.CloseHelperApp(False)

    End Sub
End Module
