' Declares user32 calls for monitor lookup: MonitorFromWindow maps a window handle to a monitor
' handle, which GetMonitorInfo then describes; GetSystemMetrics reads system values.
Imports Valvivio.Interop
Imports System.Windows
Imports System.Runtime.InteropServices
Namespace Interop
    Friend Module Defines
        Public Const PRIMARY_MONITOR As Integer = -1163005939
        Public Const SM_CMONITORS As Integer = 80
        Public Const CCHDEVICENAME As Integer = 32
    End Module

    Public Class Win32

        ''' <summary>
        ''' Private constructor: only the Shared declarations are meant for use.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' lpmi travels in and out, so set its size field before the call.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="GetMonitorInfo")> _
        Public Shared Function GetMonitorInfo(ByVal hMonitor As HandleRef, <[In](), Out()> ByRef lpmi As MONITORINFO) As [Boolean]
        End Function
        <DllImport("user32.dll", EntryPoint:="GetSystemMetrics")> _
        Public Shared Function GetSystemMetrics(ByVal nIndex As Integer) As Integer

        End Function
        <DllImport("user32.dll", EntryPoint:="MonitorFromWindow")> _
        Public Shared Function MonitorFromWindow(ByVal hwnd As HandleRef, ByVal dwFlags As MONITOR_FLAGS) As IntPtr

        End Function

    End Class
End Namespace
