' Reads printer details from the Windows print spooler and from System.Drawing.Printing.
' GetPrinterInfo opens a spooler handle, asks once for the size of the level 2 record, queries
' again into an unmanaged buffer of that size, copies the record out, and then frees the buffer
' and closes the handle. The port and driver name lookups read fields from that record. Paper size
' and orientation go through one PrinterSettings instance that each call re-points at the named
' printer. The default printer is read through a new PrintDocument and changed through
' SetDefaultPrinterA.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Class CPrinterInfo
    ''' <summary>
    ''' PtrToStructure reads the buffer in this field order, which follows the Win32 PRINTER_INFO_2
    ''' layout, so reordering or dropping a field would misread every field after it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Private Structure PRINTER_INFO_2
        <MarshalAs(UnmanagedType.LPTStr)> Public pServerName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pPrinterName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pShareName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pPortName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pDriverName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pComment As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pLocation As String
        Public pDevMode As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)> Public pSepFile As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pPrintProcessor As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pDatatype As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pParameters As String
        Public pSecurityDescriptor As IntPtr
        Public Attributes As Integer
        Public Priority As Integer
        Public DefaultPriority As Integer
        Public StartTime As Integer
        Public UntilTime As Integer
        Public Status As Integer
        Public cJobs As Integer
        Public AveragePPM As Integer
    End Structure
    ''' <summary>
    ''' Shared by every page-settings call, and each call overwrites PrinterName, so the settings
    ''' always reflect the printer named most recently.
    ''' </summary>
    Private m_PS As New PrinterSettings
    Public Declare Function GetPrinter Lib "winspool.drv" Alias "GetPrinterW" ( _
    ByVal hPrinter As System.IntPtr, _
    ByVal Level As Integer, _
    ByVal pPrinter As IntPtr, _
    ByVal cbBuf As Integer, _
    ByRef pcbNeeded As Integer) As Integer

    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" ( _
        ByVal pPrinterName As String, _
        ByRef phPrinter As IntPtr, _
        ByVal pDefault As IntPtr) As Boolean
    Private Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Boolean
    Public Declare Function winspool_SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByVal pszPrinter As String) As Boolean
#Region "Private Functions"

    ''' <summary>
    ''' Throws Win32Exception if the printer cannot be opened or queried; on a failed query, the
    ''' buffer and handle are released before the throw.
    ''' </summary>
    Private Function GetPrinterInfo(ByRef sPrinterName As String) As PRINTER_INFO_2

        Dim pcbNeeded As Integer
        Dim ptrPrinters As IntPtr
        Dim hPrinter As IntPtr
        Dim result As Integer
        Dim ret As New PRINTER_INFO_2

        If Not OpenPrinter(sPrinterName, hPrinter, IntPtr.Zero) Then
            Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error)
        End If

        ' With a zero-size buffer this call only reports the byte count needed in pcbNeeded, and
        ' its result is not checked.
        result = GetPrinter(hPrinter, 2, Nothing, 0, pcbNeeded)

        ptrPrinters = Marshal.AllocHGlobal(pcbNeeded)
        ' The record's string pointers point into this same buffer, which is why the size comes
        ' from the probe rather than from the structure size.
        result = GetPrinter(hPrinter, 2, ptrPrinters, pcbNeeded, pcbNeeded)

        If result = 0 Then
            Dim nError As Integer = Marshal.GetLastWin32Error
            Marshal.FreeHGlobal(ptrPrinters)
            ClosePrinter(hPrinter)
            Throw New System.ComponentModel.Win32Exception(nError)
        End If

        ' The marshalled strings are managed copies, so freeing the buffer below leaves ret
        ' intact.
        ret = Marshal.PtrToStructure(ptrPrinters, GetType(PRINTER_INFO_2))

        Marshal.FreeHGlobal(ptrPrinters)
        ClosePrinter(hPrinter)

        Return ret
    End Function

    Public Function GetPrinterPortName(ByRef sPrinterName As String) As String
        Return GetPrinterInfo(sPrinterName).pPortName
    End Function

    Public Function GetPrinterDriverName(ByRef sPrinterName As String) As String
        Return GetPrinterInfo(sPrinterName).pDriverName
    End Function

    Public Function GetPageSettings(ByRef sPrinterName As String) As PageSettings
        m_PS.PrinterName = sPrinterName
        Return m_PS.DefaultPageSettings
    End Function

    ''' <summary>
    ''' PaperSize.Width is in hundredths of an inch, so a width of 850 gives 8.5.
    ''' </summary>
    Public Function GetSelectedPaperWidth(ByRef sPrinterName As String) As Double
        Dim ps As PageSettings = GetPageSettings(sPrinterName)
        'puts width in inches
        Return ps.PaperSize.Width / 100
    End Function

    Public Function GetSelectedPaperHeight(ByRef sPrinterName As String) As Double
        Dim ps As PageSettings = GetPageSettings(sPrinterName)
        'puts height in inches
        Return ps.PaperSize.Height / 100
    End Function

    ''' <summary>
    ''' There are 72 points per inch and 20 twips per point, so 1440 twips per inch; 8.5 inches
    ''' gives 12240, and the Double is rounded to Integer on return.
    ''' </summary>
    Public Function InchesToTwips(ByVal inches As Double) As Integer
        Return inches * 72 * 20
    End Function

    Public Enum PageOrientation
        Portright = 0
        Landscape
    End Enum

    Public Function GetPaperOrientation(ByRef sPrinterName As String) As PageOrientation
        Dim ps As PageSettings = GetPageSettings(sPrinterName)
        If ps.Landscape Then
            Return PageOrientation.Landscape
        Else
            Return PageOrientation.Portright
        End If
    End Function

    Public Function GetDefaultPrinterName() As String
        ' A new PrintDocument starts with its PrinterSettings naming the system default printer.
        Dim doc As New PrintDocument()
        Return doc.PrinterSettings.PrinterName
    End Function

    ''' <summary>
    ''' An empty name returns False without calling the spooler, and a name that is already the
    ''' default returns True without changing anything.
    ''' </summary>
    Public Function SetDefaultPrinter(ByRef sPrinter As String) As Boolean
        If sPrinter.Length = 0 Then Return False
        If GetDefaultPrinterName() = sPrinter Then Return True
        Return winspool_SetDefaultPrinter(sPrinter)
    End Function

    Public Function GetInstalledPrinters() As Specialized.StringCollection
        Dim sc As New Specialized.StringCollection
        ' Each entry is a printer name, copied as a string.
        For Each ItemX As Object In PrinterSettings.InstalledPrinters
            sc.Add(CStr(ItemX))
        Next
        Return sc
    End Function
#End Region

End Class
