' Runs a command-line helper that prints a document to a named printer through an embedded viewer
' control. Form1_Load hides the form and has CDWFProcessor parse the arguments into its fields. It
' then passes the result of ProcessDWFFile to CloseHelperApp. PrintDWFFile makes the requested
' printer the Windows default through CPrinterInfo, loads the file into the viewer and prints it
' once per copy, then restores the earlier default in a Finally block. CPrinterInfo reads printer
' data through winspool calls and page size and orientation through System.Drawing.Printing.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' Holds no fields, so each query opens or looks up the named printer afresh and no state carries
''' between calls.
''' </summary>
Friend Class CPrinterInfo
    ''' <summary>
    ''' PtrToStructure maps the returned buffer by position, so field order and types must match the
    ''' winspool level-2 layout. The string fields are pointers into that same buffer.
    ''' </summary>
    Private Structure PRINTER_INFO_2
        <MarshalAs(UnmanagedType.LPTStr)> Dim pServerName As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pPrinterName As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pShareName As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pPortName As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pDriverName As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pComment As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pLocation As String
        Dim pDevMode As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)> Dim pSepFile As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pPrintProcessor As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pDatatype As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pParameters As String
        Dim pSecurityDescriptor As IntPtr
        Dim Attributes As Integer
        Dim Priority As Integer
        Dim DefaultPriority As Integer
        Dim StartTime As Integer
        Dim UntilTime As Integer
        Dim Status As Integer
        Dim cJobs As Integer
        Dim AveragePPM As Integer
    End Structure


    Public Enum PageOrientation
        Portright = 0
        Landscape = 1
    End Enum

    <DllImport("winspool.drv", EntryPoint:="GetPrinterW", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> Public Shared Function GetPrinter(ByVal hPrinter As IntPtr, ByVal Level As Integer, ByVal pPrinter As IntPtr, ByVal cbBuf As Integer, ByRef pcbNeeded As Integer) As Integer
    End Function
    <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> Private Shared Function OpenPrinter(ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="ClosePrinter", ExactSpelling:=True, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Opens a handle, asks for the needed size, fills a buffer of that size, copies it into a
    ''' managed structure, then frees the buffer and closes the handle. The copy must happen before
    ''' FreeHGlobal, because the string pointers point into that buffer.
    ''' </summary>
    Private Function GetPrinterInfo(ByRef sPrinterName As String) As PRINTER_INFO_2

        dim dwSize, dwReturn, dwNeeded As Integer
        dim hPrinter, hPrinter_Info, dwBuffer As IntPtr
        dim ret_val as PRINTER_INFO_2

        ' A failure here throws at once with the last Win32 error; nothing has been allocated yet.
        If OpenPrinter(sPrinterName, hPrinter, IntPtr.Zero) = False Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
        ' This sizing call passes a zero buffer, so its return value is ignored and only dwNeeded
        ' is kept for the real call.
        dwReturn = GetPrinter(hPrinter, 2&, dwBuffer, 0, dwNeeded)
        dwSize = dwNeeded
        hPrinter_Info = Marshal.AllocHGlobal(dwSize)
        dwReturn = GetPrinter(hPrinter, 2, hPrinter_Info, dwSize, dwNeeded)
        ' The error code is read before FreeHGlobal and ClosePrinter, so those calls cannot
        ' replace it before the exception is built.
        If dwReturn = 0 Then
            Dim nError As Integer = Marshal.GetLastWin32Error()
            Marshal.FreeHGlobal(hPrinter_Info)
            ClosePrinter(hPrinter)
            Throw New Win32Exception(nError)
        End If
    
        ret_val = CType(Marshal.PtrToStructure(hPrinter_Info, GetType(PRINTER_INFO_2)), PRINTER_INFO_2)
        Marshal.FreeHGlobal(hPrinter_Info)
        ClosePrinter(hPrinter)
        Return ret_val

    End Function

    Public Function GetPrinterPortName (ByRef sPrinterName As String) As String
        GetPrinterPortName = GetPrinterInfo(sPrinterName).pPortName
    End Function

    Public Function GetPrinterDriverName (ByRef sPrinterName As String) As String
        GetPrinterDriverName = GetPrinterInfo(sPrinterName).pDriverName
    End Function

    ' Returns the current page settings for sPrinterName. Basically we just want to see if the orientation is set to Landscape.
    Public Function GetPageSettings (ByRef sPrinterName As String) as System.Drawing.Printing.PageSettings
        ' Setting PrinterName switches the settings object to that printer, so DefaultPageSettings
        ' shows that printer's defaults.
        Dim accessorPS as System.Drawing.Printing.PrinterSettings = New System.Drawing.Printing.PrinterSettings
        accessorPS.PrinterName = sPrinterName
        Return accessorPS.DefaultPageSettings
    End Function
    
    Public Function GetSelectedPaperWidth (ByRef sPrinterName As String) As Double
        dim accessorPS as System.Drawing.Printing.PageSettings = GetPageSettings(sPrinterName)
        ' PaperSize is in hundredths of an inch, so dividing by 100 gives inches; for example
        ' Letter width 850 becomes 8.5.
        Return accessorPS.PaperSize.Width / 100
    End Function

    Public Function GetSelectedPaperHeight (ByRef sPrinterName As String) As Double
        dim accessorPS as System.Drawing.Printing.PageSettings = GetPageSettings(sPrinterName)
        Return accessorPS.PaperSize.Height / 100
    End Function
    
    ''' <summary>
    ''' Uses 72 points per inch and 20 twips per point, which is 1440 twips per inch. For example,
    ''' 8.5 inches gives 612 points, which is 12240 twips; the Double is rounded into the Integer
    ''' result.
    ''' </summary>
    Public Function InchesToTwips (inches as Double) As Integer
        Return (inches * 72) * 20
    End Function

    ''' <summary>
    ''' Only the Landscape flag is checked, so any other setting reports Portright.
    ''' </summary>
    Public Function GetPaperOrientation (ByRef sPrinterName As String) As PageOrientation
        dim accessorPS as System.Drawing.Printing.PageSettings = GetPageSettings(sPrinterName)
        If (accessorPS.Landscape) Then
            Return PageOrientation.Landscape
        End If
        Return PageOrientation.Portright
    End Function


    Public Function GetDefaultPrinterName () As String
        ' A fresh PrintDocument's PrinterSettings names the current Windows default printer. Mono
        ' keeps the default it read first; listing the installed printers reads it anew.
        Dim nInstalled As Integer = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count
        Dim newDoc As New System.Drawing.Printing.PrintDocument
        Return newDoc.PrinterSettings.PrinterName
    End Function

    <DllImport("winspool.drv", EntryPoint:="SetDefaultPrinterA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> Public Shared Function winspool_SetDefaultPrinter(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszPrinter As String) As Boolean
    End Function

    ''' <summary>
    ''' An empty name returns False without calling winspool. A name that is already the default
    ''' returns True without changing anything, so restoring an unchanged default costs only a
    ''' lookup.
    ''' </summary>
    Public Function SetDefaultPrinter (ByRef sPrinter As String) As Boolean
        If sPrinter.Length = 0 Then
            Return False
        End If
        If GetDefaultPrinterName = sPrinter Then
            Return True
        End If
        Return winspool_SetDefaultPrinter(sPrinter)
        
    End Function


End Class

''' <summary>
''' m_Helper holds the parsed settings that the Load handler, ProcessDWFFile and PrintDWFFile all
''' read.
''' </summary>
Public Class Form1
    Dim m_Helper As New CDWFProcessor

    Public Function ProcessDWFFile () As Boolean
        Dim ret_val As Boolean = False
        ' Only the "print" action is dispatched; any other value leaves ret_val False and the
        ' failure is logged.
        Select Case m_Helper.m_sHelperAction
            Case "print"
                ret_val = PrintDWFFile
        End Select

        If ret_val Then
            m_Helper.SpannedMsgToLog(" ProcessDWFFile() succeed") 
        Else
            m_Helper.SpannedMsgToLog(" ProcessDWFFile() failed!")
        End If
    
        Return ret_val
    End Function

    Public Function PrintDWFFile () As Boolean
        Dim pr As New CPrinterInfo()

        ' The current default is saved before any change, so the Finally block can put it back.
        Dim sOldDefaultPrinter As String = pr.GetDefaultPrinterName
        Try

            ' The target printer stays the system default only while printing runs; a failed
            ' switch is logged and handed to CloseHelperApp.
            If pr.SetDefaultPrinter(m_Helper.m_sPrinterName) = False Then
                m_Helper.SpannedMsgToLog(" PrintDWFFile(): unable to change default printer to '" & m_Helper.m_sPrinterName & "'")
                m_Helper.CloseHelperApp(False)
            End If

            m_Helper.SpannedMsgToLog(" PrintDWFFile(): attempt to connect to Autodesk Design Review")
        
            ' The ActiveX host is hidden, and its underlying COM object is cast to the viewer
            ' class so it can be scripted.
            AxCExpressViewerControl1.Visible = False
            Dim viewer As ExpressViewerDll.CExpressViewerControl = CType(AxCExpressViewerControl1.GetOcx(), ExpressViewerDll.CExpressViewerControl)
        
            m_Helper.SpannedMsgToLog(" PrintDWFFile(): attempt to open '" & m_Helper.m_sDocumentFile & "'")
        
            ' Assigning the path opens the document. Its DocumentHandler is then cast to the plot
            ' interface that exposes printing.
            viewer.SourcePath = m_Helper.m_sDocumentFile
        
            ' ePlotViewer Interface
            Dim ePrintViewer As EPlotViewer.IAdEPlotViewer = CType(viewer.DocumentHandler, EPlotViewer.IAdEPlotViewer)

            m_Helper.SpannedMsgToLog(" PrintDWFFile(): attempt to plot file")
        
            ' show print dialog and print the file, once per copy
            For i As Integer = 1 To m_Helper.m_nCopiesToPrint
                ' With zero copies the loop body never runs, and True is still returned.
                ePrintViewer.SimplePrint(True, True)
            Next

            Return True

        Catch e As Exception
            ' Any exception is logged and control falls through to Return False. The Finally block
            ' runs on both this path and the successful Return.
            m_Helper.SpannedMsgToLog(" PrintDWFFile() failed. Exception message: '" & e.Message & "'")
        Finally
            ' If the saved name was empty, SetDefaultPrinter returns False and leaves the current
            ' default in place.
            pr.SetDefaultPrinter(sOldDefaultPrinter)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The form stays hidden. A failed parse is reported to CloseHelperApp with False, then the
    ''' processing result is reported to it as well.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Visible = False
        If (m_Helper.DWFProcessorLoadCMD() = False) Then
            m_Helper.CloseHelperApp(False)
        End If

        ' at this point DWFProcessor settings are setup and ready to start DWF processing
        m_Helper.CloseHelperApp (ProcessDWFFile)
    End Sub
End Class

''' <summary>
''' Turns the command-line arguments into public fields read by Form1. The action field and the
''' logging helpers come from CCommon.
''' </summary>
Friend Class CDWFProcessor
    Inherits CCommon
    Public m_sPrinterName As String
    Public m_nCopiesToPrint As Integer = 0
    Public m_nPrintedCopies As Integer = 0
    Public m_sDocumentFile As String

    Public Function DWFProcessorLoadCMD() As Boolean
        DWFProcessorLoadCMD = False
        Dim sArray() As String = System.Environment.GetCommandLineArgs
        ' The log path is set to "no" before any message is written and replaced later by the path
        ' given in the arguments.
        SetLogFilePath("no")
        ' Element 0 of GetCommandLineArgs is the executable, so at least two elements are needed
        ' to read an action.
        If sArray.Length < 2 Then
            MsgToConsole("DWFProcessorLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        ' The action is lowercased before it is matched, so its case on the command line does not
        ' matter.
        m_sHelperAction = sArray.GetValue(1).ToString.ToLower
        
        Dim nCorrectArgCount As Integer
        Select Case m_sHelperAction
            Case m_sPRINT  ' <print> <FullFileName> <printername> <copies to plot> <logfilepath> 
                ' Six counts the executable plus the five listed arguments, so "print", file,
                ' printer, copies and log path fill indexes 1 to 5.
                nCorrectArgCount = 6
                If sArray.Length < nCorrectArgCount Then
                    MsgToConsole("DWFProcessorLoadCMD(): Not enough quantity of arguments error! Recieved only " & sArray.Length & " of " & nCorrectArgCount & ".")
                    Return False
                End If

                m_sDocumentFile = sArray.GetValue(2)
                m_sPrinterName = sArray.GetValue(3)
                ' Non-numeric text makes Convert.ToInt32 throw. A count of zero or less makes the
                ' function return False.
                m_nCopiesToPrint = Convert.ToInt32(sArray.GetValue(4))
                SetLogFilePath(sArray.GetValue(5).ToString.ToLower)
                DWFProcessorLoadCMD = (m_nCopiesToPrint > 0)
            Case Else
                MsgToConsole("DWFProcessorLoadCMD() failed - unsupported helper action.")
        End Select
        
        ' The outcome is logged either way, after the log path from the arguments has been
        ' applied.
        If DWFProcessorLoadCMD = True Then
            SpannedMsgToLog("DWFProcessorLoadCMD() succeed.")
        Else
            SpannedMsgToLog("DWFProcessorLoadCMD() failed!")
        End If

    End Function
End Class
