Imports System.Runtime.InteropServices

Namespace Interop

    ''' <summary>What MonitorFromWindow returns when the window is on no monitor.</summary>
    Public Enum MONITOR_FLAGS
        MONITOR_DEFAULTTONULL = 0
        MONITOR_DEFAULTTOPRIMARY = 1
        MONITOR_DEFAULTTONEAREST = 2
    End Enum

    ''' <summary>A rectangle in device pixels, as user32 passes it.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>GetMonitorInfo's result: the monitor's whole area and its work area (without the task bar).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure MONITORINFO
        Public cbSize As Integer
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As Integer
    End Structure

End Namespace
