' Declares three user32.dll functions through P/Invoke for finding the monitor that shows a window
' and reading its details or system metrics. The handle returned by MonitorFromWindow is the one
' GetMonitorInfo expects.
Imports System.Runtime.InteropServices

Namespace Interop

    Public Class Win32
        ''' <summary>
        ''' The private constructor means the class only holds shared declarations.
        ''' </summary>
        Private Sub New()
        End Sub


        ' Declared for retrieve the monitor info
        <DllImport("user32.dll")>
        Public Shared Function MonitorFromWindow(hwnd As HandleRef, dwFlags As MONITOR_FLAGS) As IntPtr
        End Function

        <DllImport("user32.dll")>
        Public Shared Function GetSystemMetrics(nIndex As Integer) As Integer
        End Function

        ''' <summary>
        ''' Under the Win32 contract, the structure's size field must be set before the call, and a
        ''' False result leaves it unfilled.
        ''' </summary>
        <DllImport("user32.dll")>
        Public Shared Function GetMonitorInfo(hMonitor As HandleRef, <[In]> <Out> ByRef lpmi As MONITORINFO) As Boolean
        End Function

    End Class
End Namespace
