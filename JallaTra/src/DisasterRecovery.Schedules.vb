Imports System.Data.Common

''' <summary>
''' Disaster recovery of the site's schedules, for this library and the communication services,
''' each reading the panel over its own link (DisasterRecovery.IOCBsFloorsAndGroupAccess's PanelPoll).
''' </summary>
Partial Friend Class DisasterRecovery

    ''' <summary>
    ''' Sixteen blocks of sixteen 42-byte records from 8192 (skipping 18944-19455): ten start/stop
    ''' pairs (Monday to Sunday, Holiday1 to 3) as BCD hour and minute, then the zone number.
    ''' A zone number 0 ends the list.
    ''' </summary>
    Friend Shared Sub DRSchedules(ByVal Site_ID As Guid, ByVal SerialNumber As String, Optional ByVal PollEpromStatus As PanelPoll = Nothing)
        If PollEpromStatus Is Nothing Then PollEpromStatus = AddressOf PollEprom
        Dim days() As String = {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday", "Holiday1", "Holiday2", "Holiday3"}
        Dim location As Long = 8192
        Dim block As String = Nothing
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Schedules")
        For blockIndex As Integer = 1 To 16
            If Not PollEpromStatus(SerialNumber, Nothing, location, 672, 2, 0, block) OrElse Len(block) < 672 Then Exit For
            For r As Integer = 0 To 15
                Dim record As String = Mid(block, r * 42 + 1, 42)
                Dim zoneNumber As Integer = AscB(Mid(record, 41, 1))
                If zoneNumber = 0 Then
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Schedules")
                    Return
                End If
                Dim sql As String = "UPDATE Schedule SET " & String.Join(", ", days.Select(Function(d) $"{d}Start = @{d}Start, {d}Stop = @{d}Stop")) &
                                    " WHERE TimeZone_ID IN (SELECT TimeZone_ID FROM SiteTimeZones WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TimeZoneNumber)"
                Using cn As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand(sql, cn)
                    For t As Integer = 0 To 19
                        Dim hours As Integer = CInt(Val(Hex(AscB(Mid(record, t * 2 + 1, 1)))))
                        Dim minutes As Integer = CInt(Val(Hex(AscB(Mid(record, t * 2 + 2, 1)))))
                        Dim value As Object = If(hours <> 0 OrElse minutes <> 0, New DateTime(1900, 1, 1, hours, minutes, 0), DBNull.Value)
                        cmd.Parameters.Add(CreateParameterWithValue("@" & days(t \ 2) & If(t Mod 2 = 0, "Start", "Stop"), DbDataType.DateTime, 8, value))
                    Next
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@TimeZoneNumber", DbDataType.Int, 4, zoneNumber))
                    cn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            Next
            location += 672
            If location = 18944 Then location += 512
        Next
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Schedules")
    End Sub

End Class
