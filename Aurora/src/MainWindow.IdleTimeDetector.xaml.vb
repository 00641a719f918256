' Measures how long the machine has gone without user input by comparing the current tick count
' with the tick count of the last input event, which Windows reports. GetIdleTimeInfo fills a
' LASTINPUTINFO, passes it to GetLastInputInfo and returns the result as an IdleTimeInfo.
Imports Telerik.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public Class IdleTimeDetector
        Public Class IdleTimeInfo
            Public Property LastInputTime As DateTime
            Public Property IdleTime As TimeSpan
            Public Property SystemUptimeMilliseconds As Integer

        End Class
        <System.Runtime.InteropServices.DllImport("user32.dll")>
        Public Shared Function GetLastInputInfo(ByRef plii As LASTINPUTINFO) As Boolean
        End Function
        Public Shared Function GetIdleTimeInfo() As IdleTimeInfo
            Dim systemUptime As Integer = Environment.TickCount
            Dim lastInputTicks As Integer = 0
            Dim idleTicks As Integer = 0
            Dim lii As New LASTINPUTINFO
            ' Windows requires cbSize to hold the structure's size before the call.
            lii.cbSize = Runtime.InteropServices.Marshal.SizeOf(lii)
            lii.dwTime = 0
            ' If the call fails, idleTicks stays zero, so the result shows no idle time and the
            ' last input as now.
            If (GetLastInputInfo(lii)) Then
                lastInputTicks = lii.dwTime
                ' Tick counts wrap, so this maps their difference into signed 32-bit range; uptime
                ' -2147483640 and last input 2147483640 give 16.
                idleTicks = CInt(((CLng(systemUptime) - lastInputTicks + &H80000000L) And &HFFFFFFFFL) - &H80000000L)
            End If
            Dim idleTimeInfo As New IdleTimeInfo
            idleTimeInfo.LastInputTime = DateTime.Now.AddMilliseconds(-1 * idleTicks)
            idleTimeInfo.IdleTime = New TimeSpan(0, 0, 0, 0, idleTicks)
            idleTimeInfo.SystemUptimeMilliseconds = systemUptime

            Return idleTimeInfo
        End Function

        ''' <summary>
        ''' The layout must match the native structure: two unsigned 32-bit fields, in this order.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Public Structure LASTINPUTINFO
            <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
            Public cbSize As Integer
            <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
            Public dwTime As Integer
        End Structure

    End Class
    Private Delegate Sub ClosePopupDelegate()
    Private Delegate Sub DatabaseStateChangedHandlerDelegate(ByVal sender As Object, ByVal e As DAL.DatabaseStateChangedEventArgs)
    Private Delegate Sub LanguageSwitchDel()

End Class
