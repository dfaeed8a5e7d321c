' Managed layout of the Win32 WIN32_FIND_DATAW record, sequential with Unicode strings.
Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
<StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
Structure WIN32_FIND_DATAW
    Public dwFileAttributes As UInteger
    Public ftCreationTime As System.Runtime.InteropServices.ComTypes.FILETIME
    Public ftLastAccessTime As System.Runtime.InteropServices.ComTypes.FILETIME
    Public ftLastWriteTime As System.Runtime.InteropServices.ComTypes.FILETIME
    ''' <summary>
    ''' The size is split into two 32-bit halves: high 1 and low 0 give 4294967296 bytes.
    ''' </summary>
    Public nFileSizeHigh As UInteger
    Public nFileSizeLow As UInteger
    Public dwReserved0 As UInteger
    Public dwReserved1 As UInteger
    ''' <summary>
    ''' Inline fixed buffers of 260 and 14 characters.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=260)> Public cFileName As String
    <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=14)> Public cAlternateFileName As String
End Structure
