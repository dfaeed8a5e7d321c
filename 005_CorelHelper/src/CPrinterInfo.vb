' Reads printer data two ways: through the Windows spooler for a printer's port and driver names,
' and through System.Drawing.Printing for paper size, orientation, the default printer and the
' installed printer list. GetPrinterInfo opens the printer, asks GetPrinter for the buffer size it
' needs, fills an unmanaged buffer, copies it into PRINTER_INFO_2, then frees the buffer and
' closes the handle. The page queries share one PrinterSettings instance whose PrinterName each
' call overwrites. SetDefaultPrinter tries a COM scripting object first and then the spooler call,
' whose result it returns.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Friend Class CPrinterInfo
    ''' <summary>
    ''' Must keep the native field order and types, since PtrToStructure copies the level-2 buffer
    ''' into it field by field; the strings are copied into managed strings, so the buffer can be
    ''' freed afterwards.
    ''' </summary>
    Private Structure PRINTER_INFO_2
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pServerName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pPrinterName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pShareName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pPortName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pDriverName As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pComment As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pLocation As String
        Public pDevMode As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pSepFile As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pPrintProcessor As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pDatatype As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Public pParameters As String
        Public pSecurityDescriptor As IntPtr
        Public Attributes As Int32
        Public Priority As Int32
        Public DefaultPriority As Int32
        Public StartTime As Int32
        Public UntilTime As Int32
        Public Status As Int32
        Public cJobs As Int32
        Public AveragePPM As Int32
    End Structure 'PRINTER_INFO_2

    Public Declare Function GetPrinter Lib "winspool.drv" Alias "GetPrinterW" (ByVal hPrinter As IntPtr,
                                                                          ByVal Level As Int32,
                                                                          ByVal pPrinter As IntPtr,
                                                                          ByVal cbBuf As Int32,
                                                                          ByRef pcbNeeded As Int32) _
                                                                    As Int32

    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String,
                                                                                   ByRef phPrinter As IntPtr,
                                                                                   ByVal pDefault As IntPtr) _
                                                                                     As Boolean
    Private Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Boolean
    ''' <summary>
    ''' Shared by every page query; GetPageSettings retargets it to the requested printer before
    ''' reading, so results always reflect the last name set.
    ''' </summary>
    Private m_PS As New PrinterSettings

    Public Declare Function winspool_SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByVal pszPrinter As String) As Boolean

    Private Function GetPrinterInfo(ByRef sPrinterName As String) As PRINTER_INFO_2
        Dim pcbNeeded As Integer
        Dim hPrinter As IntPtr
        Dim pInfoBuf As IntPtr
        Dim tPI2 As PRINTER_INFO_2 = Nothing
        Dim nResult As Integer
        nResult = OpenPrinter(sPrinterName, hPrinter, 0)
        If nResult = 0 Then
            Throw New Win32Exception(Marshal.GetLastWin32Error)
        End If

        ' The first call passes no buffer only to learn the required size in pcbNeeded; its result
        ' is not checked.
        nResult = GetPrinter(hPrinter, 2, Nothing, 0, pcbNeeded)
        pInfoBuf = Marshal.AllocHGlobal(pcbNeeded)
        ' The second call fills the buffer; on failure the error code is read before cleanup so
        ' FreeHGlobal and ClosePrinter cannot overwrite it.
        nResult = GetPrinter(hPrinter, 2, pInfoBuf, pcbNeeded, pcbNeeded)
        If (nResult = 0) Then
            Dim nError As Integer = Marshal.GetLastWin32Error
            Marshal.FreeHGlobal(pInfoBuf)
            ClosePrinter(hPrinter)
            Throw New Win32Exception(nError)
        End If

        tPI2 = CType(Marshal.PtrToStructure(pInfoBuf,
            GetType(PRINTER_INFO_2)), PRINTER_INFO_2)
        Marshal.FreeHGlobal(pInfoBuf)
        ClosePrinter(hPrinter)
        GetPrinterInfo = tPI2
    End Function   ' GetPrinterInfo

    Public Function GetPrinterPortName(ByRef sPrinterName As String) As String
        GetPrinterPortName = GetPrinterInfo(sPrinterName).pPortName
    End Function ' GetPrinterPortName

    Public Function GetPrinterDriverName(ByRef sPrinterName As String) As String
        GetPrinterDriverName = GetPrinterInfo(sPrinterName).pDriverName
    End Function ' GetPrinterDriverName

    Public Function GetPageSettings(ByRef sPrinterName As String) As PageSettings
        m_PS.PrinterName = sPrinterName
        GetPageSettings = m_PS.DefaultPageSettings
    End Function

    Public Function GetSelectedPaperWidth(ByRef sPrinterName As String) As Double
        Dim PgSettings As PageSettings = GetPageSettings(sPrinterName)
        ' PaperSize is in hundredths of an inch, so a width of 850 becomes 8.5 inches.
        GetSelectedPaperWidth = PgSettings.PaperSize.Width / 100.0
    End Function

    Public Function GetSelectedPaperHeight(ByRef sPrinterName As String) As Double
        Dim PgSettings As PageSettings = GetPageSettings(sPrinterName)
        GetSelectedPaperHeight = PgSettings.PaperSize.Height / 100.0
    End Function

    Public Function InchesToTwips(inches As Double) As Integer
        ' 72 points per inch times 20 twips per point, so 8.5 inches gives 12240 twips.
        Return CInt(inches * 72 * 20)
    End Function

    Public Enum PageOrientation
        Portright
        Landscape
    End Enum

    Public Function GetPaperOrientation(ByRef sPrinterName As String) As PageOrientation
        Dim PgSettings As PageSettings = GetPageSettings(sPrinterName)
        If PgSettings.Landscape Then
            Return PageOrientation.Landscape
        Else
            Return PageOrientation.Portright
        End If
    End Function

    Public Function GetDefaultPrinterName() As String
        ' A new PrintDocument is bound to the current default printer. An invalid or empty name
        ' gives Nothing. Mono keeps the default it read first; listing the printers reads it anew.
        Dim nInstalled As Integer = PrinterSettings.InstalledPrinters.Count
        Dim p As New PrintDocument
        Dim sDefaultPrinter As String = Nothing
        If p.PrinterSettings.IsValid Then
            sDefaultPrinter = p.PrinterSettings.PrinterName
        End If
        If IsNothing(sDefaultPrinter) Then
            Return Nothing
        End If
        If 0 = sDefaultPrinter.Length Then
            Return Nothing
        End If
        Return sDefaultPrinter
    End Function 'GetDefaultPrinterName

    Public Function SetDefaultPrinter(ByRef sPrinter As String) As Boolean
        If sPrinter.Length = 0 Then
            Return False
        End If

        ' When no default printer is found, GetDefaultPrinterName gives Nothing, which VB compares
        ' as '' and so never matches a non-empty name; the set then goes ahead.
        If GetDefaultPrinterName() = sPrinter Then
            Return True
        End If

        Try
            ' Late-bound COM call; any failure is ignored, and the spooler call below alone
            ' decides the returned result.
            Dim vNet As Object = CreateObject("WScript.Network")
            If Not IsNothing(vNet) Then
                vNet.SetDefaultPrinter(sPrinter)
            End If
        Catch ex As Exception

        End Try

        SetDefaultPrinter = winspool_SetDefaultPrinter(sPrinter)
    End Function 'SetDefaultPrinter

    Public Function GetInstalledPrinters() As StringCollection
        Dim sCollection As New StringCollection
        Dim sPrinter As Object
        ' Copies each installed name into a StringCollection; with no printers installed an empty
        ' collection is returned.
        For Each sPrinter In PrinterSettings.InstalledPrinters
            sCollection.Add(CStr(sPrinter))
        Next
        Return sCollection
    End Function ' GetInstalledPrinters


End Class
