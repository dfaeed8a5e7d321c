' Mirrors the Win32 find-data record for interop, so the field order and fixed string sizes must
' match the native layout exactly.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
Friend Structure WIN32_FIND_DATAW
    Public dwFileAttributes As UInt32
    Public ftCreationTime As ComTypes.FILETIME
    Public ftLastAccessTime As ComTypes.FILETIME
    Public ftLastWriteTime As ComTypes.FILETIME
    ''' <summary>
    ''' Size is split into 32-bit halves: high 1, low 0 gives 4294967296 bytes.
    ''' </summary>
    Public nFileSizeHigh As UInt32
    Public nFileSizeLow As UInt32
    Public dwReserved0 As UInt32
    Public dwReserved1 As UInt32

    ''' <summary>
    ''' Held inline as 260 Unicode chars, counting the terminator.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
    Public cFileName As String

    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> _
    Public cAlternateFileName As String
End Structure
