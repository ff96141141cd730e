' Win32 monitor structures and flag enums, laid out sequentially so that they marshal field by
' field to native monitor queries.
Imports System.Runtime.InteropServices

Namespace Interop
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure MONITORINFO
        Public cbSize As Integer
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As UInt32
    End Structure

    ''' <summary>
    ''' CharSet Auto with a 32-character ByValTStr makes szDevice a fixed buffer held inside the
    ''' struct.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure MONITORINFOEX
        ''' <summary>
        ''' As with the Win32 struct, cbSize must hold the marshalled struct size before the call.
        ''' </summary>
        Public cbSize As Integer
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As UInt32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public szDevice As String
    End Structure

    Public Enum MONITORINFO_FLAGS
        MONITORINFOF_PRIMARY = 1
    End Enum

    Public Enum MONITOR_FLAGS
        MONITOR_DEFAULTTONULL = 0
        MONITOR_DEFAULTTOPRIMARY = 1
        MONITOR_DEFAULTTONEAREST = 2
    End Enum

End Namespace
