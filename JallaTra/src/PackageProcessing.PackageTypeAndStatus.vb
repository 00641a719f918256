' Turns a numeric requested action, refined by a memory location, into a readable package
' description. It also writes a package's new status through a stored procedure, and works out the
' calendar date on which a time zone transition rule takes effect in a given year. The three
' shared members work independently: none calls another and they hold no shared state. The status
' update opens and disposes its own connection on each call, so callers need no setup and no
' particular call order.
Imports System.IO.Ports
Imports System.Net.Sockets
Imports Valvivio.DAL
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports JallaTra.Aurora
Imports System.Data.Common
Imports System.Globalization

Partial Class PackageProcessing


    ''' <summary>
    ''' Get Package type by RequestedAction
    ''' </summary>
    ''' <returns>Return Package Type</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetPackageType(ByVal RequestedAction As Long, ByVal MemoryLocation As String) As Object
        ' MemoryLocation is a String, yet most inner cases compare it against numbers, so Visual
        ' Basic converts it to a number for those comparisons. A text that is not numeric raises a
        ' conversion error there rather than falling through.
        Select Case RequestedAction
            Case 0
                Return "Door Lock"
            Case 1
                'lock out - 1536 - 1616
                Select Case MemoryLocation
                    ' The range is inclusive at both ends, so a location of "1536" or "1616" gives
                    ' "Floor Timed Unlock" and "1617" gives "Door Unlock".
                    Case 1536 To 1616
                        Return "Floor Timed Unlock"
                    Case Else
                        Return "Door Unlock"
                End Select
            Case 2
                Return "Door Pulse"
            Case 3
                Return "Door Lock All"
            Case 4
                Return "Door Unlock All"
            Case 5
                Return "Door Status"
            Case 6
                ' Here and in the other nested selects, an unmatched location leaves the inner
                ' select without returning. Control then drops to the final fallback, so action 6
                ' with location "100" yields "6".
                Select Case MemoryLocation
                    Case 918
                        Return "Floor Status"
                    Case 1712
                        Return "Aux Output Status"
                End Select
            Case 7
                Select Case MemoryLocation
                    Case 512
                        Return "Time Zone Toggle"
                    Case 162
                        Return "Input Toggle"
                    Case 1728, 1736
                        Return "Aux Output Toggle"
                    Case 9552
                        Return "IOCB Input Toggle"
                    Case 9632
                        Return "IOCB Output Toggle"
                End Select
            Case 9
                Return "Panel Clock Sync"
            Case 10
                Return "Panel Name"
            Case 12
                ' This test compares text, not numbers, so only the exact string "785" selects the
                ' hold timer; "0785" would give "Door Name".
                If (MemoryLocation = "785") Then
                    Return "Floor Hold Timer"
                Else
                    Return "Door Name"
                End If
            Case 13
                Return "Input Names"
            Case 15
                Select Case MemoryLocation
                    Case 2545
                        Return "RTE"
                End Select
            Case 19
                Return "Door Timer Unlock"
            Case 18
                Return "Aux Output Name "
            Case 20
                Return "DoorHeldOpen"
            Case 21
                Return "Door Mode"
            Case 22
                Return "Holiday"
            Case 23
                Return "Inputs Assigned Outputs"
            Case 24
                Select Case MemoryLocation
                    Case 2496, 11008
                        Return "IO Rule"
                    Case 6912
                        Return "IOCB Timer"
                    Case 8448, 9296
                        Return "IOCB Rule"
                    Case 9488
                        Return "Assign Time Zone to IOCB Input"
                    Case 9728
                        Return "Assign Time Zone to IOCB Output"
                End Select
            Case 25
                Return "DoorAlarms"
            Case 26
                Select Case MemoryLocation
                    Case 366, 400, 2315 'A1/A3
                        Return "Anti-Passback"
                    Case 880, 848, 1077, 1079 'A3000
                        Return "P3"
                    Case 929
                        Return "Reader Info"
                    Case 2545 'WEBXML
                        Return "RTE"
                    Case 11712
                        Return "Dual Custody"
                End Select
            Case 31
                Select Case MemoryLocation
                    Case 1168
                        Return "power fail output"
                    Case 1169
                        Return "duress output"
                    Case 1170
                        Return "invalid code output"
                    Case 1171
                        Return "power fail time"
                End Select
            Case 33
                Return "Change Reader Mode"
            Case 34
                Select Case MemoryLocation
                    Case 1288
                        Return "Password"
                    Case 246
                        Return "Update All Users"
                End Select
            Case 36
                Return "Input Status "
            Case 38
                Return "Schedule Status "
            Case 39
                Return "Group Access Levels "
            Case 40
                Return "Schedule "
            Case 41
                Return "Assign Schedule To Input"
            Case 42
                Return "Assign Schedule To Aux Output "
            Case 43
                Return "Assign Schedule To Door "
            Case 45
                Return "Assign Schedule To Reader "
            Case 46
                Return "Schedule"
            Case 47
                Return "Assign Schedule To Floor "
            Case 48
                Return "All Credentials"
            Case 49
                Return "Credential"
            Case 55
                Return "Rest Anti Passback"
            Case 56
                Return "Schedule"
            Case 57
                Return "Schedule"
            Case 58
                Return "Handicap Door Time Unlock"
            Case 59
                Return "Handicap Door Held Open Timer "
            Case 61
                Return "Reader Mode Status "
            Case 62
                Return "Disaster Recovery"
            Case 64
                Return "Reader Diag "
            Case 68
                Return "IOCBOutput Status "
            Case 69
                Return "IOCBInput tatus "
            Case 71
                Return "Lockdown Status "
            Case 73
                Return "IOCB Pulse "
            Case 84
                Return "Secure Floor "
            Case 85
                Return "Unsecure Floor "
            Case 86
                Return "Card Count "
            Case 87
                Return "Watch Dog"
            Case 88
                Return "Retrieve Jumpers"
            Case 89
                Return "Memory Viewer"
            Case 90
                Return "Lockdown On"
            Case 91
                Return "Lockdown Off"
            Case 100
                Return "Firmware Verson"
            Case 300
                Return "KONE Specific Mask"
        End Select
        ' Reached for any action with no case, such as 8 or 11, and for nested cases whose
        ' location did not match. The caller then gets the action number as text.
        Return RequestedAction.ToString
    End Function
    Friend Shared Sub UpdateServerPackageStatus(ByVal Package_ID As Guid, ByVal Status As Integer)
        ' The Using block disposes both the command and the connection even when Open or
        ' ExecuteNonQuery throws. The exception still propagates to the caller.
        Using clsConnection As DbConnection = Common.GetNewConnection,
            cmdStatusUpdate As DbCommand = Common.GetNewCommand("[sp_UpdateServerPackageStatus]", clsConnection)

            cmdStatusUpdate.CommandType = CommandType.StoredProcedure

            'This is used to hold the package ID that need its status updating.
            cmdStatusUpdate.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16,
                    Package_ID))
            'This is used to hold the status value
            cmdStatusUpdate.Parameters.Add(Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, Status))

            'Then open the connection
            clsConnection.Open()

            'Then finally execute the command.
            cmdStatusUpdate.ExecuteNonQuery()

            'Clean up the connection anyway.
            clsConnection.Close()

        End Using
    End Sub

    ''' <summary>
    ''' A fixed-date rule names its day directly. A floating rule names a week number (1 to 5) and a
    ''' weekday, and the day is found by counting from the first of the month.
    ''' </summary>
    Friend Shared Function GetAdjustmentDate(transitionTime As TimeZoneInfo.TransitionTime, year As Integer) As DateTime

        If (transitionTime.IsFixedDateRule) Then
            Return New DateTime(year, transitionTime.Month, transitionTime.Day)
        End If
        ' For non-fixed date rules, get local calendar
        Dim cal As Calendar = CultureInfo.CurrentCulture.Calendar

        ' Get first day of week for transition

        ' For example, the 3rd week starts no earlier than the 15th of the month
        Dim startOfWeek As Integer = transitionTime.Week*7 - 6

        ' The first possible day of week N is 7N-6, which gives 1, 8, 15, 22 and 29. The enum
        ' numbering starts at Sunday as 0, and the rule's DayOfWeek uses the same numbering, so
        ' the two can be subtracted directly.
        Dim firstDayOfWeek As Integer = Cal.GetDayOfWeek(New DateTime(year, transitionTime.Month, 1))

        Dim adjustmentDate As Integer
        ' Figure out which day since start of week
        If (firstDayOfWeek <= _
        transitionTime.DayOfWeek) Then
            ' If the month starts on or before the wanted weekday, the offset is their plain
            ' difference. For example, a month starting Sunday with week 1 Sunday gives 1 + 0,
            ' which is the 1st.
            adjustmentDate = startOfWeek + _
                             (transitionTime.DayOfWeek - firstDayOfWeek)
        Else
            ' If the month starts after the wanted weekday, the count wraps into the next week.
            ' For a month starting Friday (5) with week 2 Sunday (0), the result is 8 + (7 - 5 +
            ' 0) = 10, the second Sunday.
            adjustmentDate = startOfWeek + _
                             (7 - firstDayOfWeek + transitionTime.DayOfWeek)
        End If

        ' Adjust for months with no fifth week

        If (adjustmentDate > _
        Cal.GetDaysInMonth(year, transitionTime.Month) _
        ) Then
            ' Week 5 means the last such weekday. For a 30-day month starting Friday, week 5
            ' Sunday gives 29 + 2 = 31, which exceeds 30. Stepping back one week gives 24, the
            ' month's last Sunday.
            adjustmentDate -= 7
        End If

        ' Only the hour, minute and second of the rule's TimeOfDay are carried over, so any
        ' milliseconds are dropped.
        Return New DateTime(year, transitionTime.Month, adjustmentDate, _
        transitionTime.TimeOfDay.Hour, transitionTime.TimeOfDay.Minute, _
        transitionTime.TimeOfDay.Second)

    End Function

End Class
