Imports System.Data.Common

''' <summary>
''' Disaster recovery of schedules and of the time-zone assignments kept per IOCB, floor and group:
''' each byte read from the panel is a time-zone number (0 never, 255 always), written back to the
''' row it belongs to.
''' </summary>
Partial Friend Class DisasterRecovery

    Private Const NeverTimeZone As String = "846E966E-0000-0000-0000-0000846E966E"
    Private Const AlwaysTimeZone As String = "846E966E-2400-2400-2400-2400846E966E"

    ''' <summary>
    ''' Sixteen blocks of sixteen 42-byte records from 8192 (skipping 18944-19455): ten start/stop
    ''' pairs (Monday to Sunday, Holiday1 to 3) as BCD hour and minute, then the zone number.
    ''' A zone number 0 ends the list.
    ''' </summary>
    Private Shared Sub DRSchedules(ByVal Site_ID As Guid, ByVal SerialNumber As String)
        Dim days() As String = {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday", "Holiday1", "Holiday2", "Holiday3"}
        Dim location As Long = 8192
        Dim block As String = Nothing
        WriteSystemLog(Site_ID.ToString, 12, "Disaster Recovery: Retrieve Schedules")
        For blockIndex As Integer = 1 To 16
            If Not Status.PollEpromStatus(SerialNumber, Nothing, location, 672, 2, block) OrElse Len(block) < 672 Then Exit For
            For r As Integer = 0 To 15
                Dim record As String = Mid(block, r * 42 + 1, 42)
                Dim zoneNumber As Integer = AscB(Mid(record, 41, 1))
                If zoneNumber = 0 Then
                    WriteSystemLog(Site_ID.ToString, 20, "Disaster Recovery: Retrieve Schedules")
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
        WriteSystemLog(Site_ID.ToString, 11, "Disaster Recovery: Retrieve Schedules")
    End Sub

    ''' <summary>
    ''' IOCB inputs (Type 1) from 9488 and outputs (Type 0) from 9728, one byte per IOCB number.
    ''' </summary>
    Private Shared Sub DRScheduleAssignmentIOCBs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Default_TimeZone_ID As Guid)
        For Each part In {New With {.Location = 9488L, .Type = 1, .Name = "Input"}, New With {.Location = 9728L, .Type = 0, .Name = "Output"}}
            RestoreTimeZones(Site_ID, SerialNumber, $"IOCB {part.Name} Schedule Assignment", part.Location, 64, 64, Default_TimeZone_ID,
                             $"UPDATE IOCB SET TimeZone_ID = {{0}} WHERE Panel_ID = @Panel_ID AND Number = @Number AND Type = {part.Type}", Panel_ID, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' One 40-byte block from 924: byte i is the time zone of floor i.
    ''' </summary>
    Private Shared Sub DRScheduleAssignmentFloors(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Floors As Integer, ByVal Default_TimeZone_ID As Guid)
        RestoreTimeZones(Site_ID, SerialNumber, "Floor Schedule Assignment", 924, 40, Math.Min(Floors, 40), Default_TimeZone_ID,
                         "UPDATE Floor SET TimeZone_ID = {0} FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Number", Panel_ID, Nothing)
    End Sub

    ''' <summary>
    ''' Groups 1 to 511, eight bytes each from &amp;H2000: byte i is the group's time zone on reader i.
    ''' </summary>
    Private Shared Sub DRDoorGroupAccess(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Default_TimeZone_ID As Guid)
        For group As Integer = 1 To 511
            RestoreTimeZones(Site_ID, SerialNumber, Nothing, &H2000 + (group - 1) * 8, 8, Readers, Default_TimeZone_ID,
                             "UPDATE DoorGroupAccessLevel SET TimeZone_ID = {0} WHERE Reader_ID = (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number) " &
                             "AND Group_ID = (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE SiteGroups.Site_ID = @Site_ID AND [Group].Number = @Group)", Panel_ID, group)
        Next
        WriteSystemLog(Site_ID.ToString, 20, "Disaster Recovery: Retrieve Door Group Access Levels")
    End Sub

    ''' <summary>
    ''' As the door groups, with 40 bytes (one per floor) for each group.
    ''' </summary>
    Private Shared Sub DRElevatorGroupAccess(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Floors As Integer, ByVal Default_TimeZone_ID As Guid)
        For group As Integer = 1 To 511
            RestoreTimeZones(Site_ID, SerialNumber, Nothing, &H2000 + (group - 1) * 40, 40, Floors, Default_TimeZone_ID,
                             "UPDATE ElevatorGroupAccessLevel SET TimeZone_ID = {0} WHERE Floor_ID = (SELECT Floor.ID FROM Floor WITH (NOLOCK) INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Number) " &
                             "AND Group_ID = (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE SiteGroups.Site_ID = @Site_ID AND [Group].Number = @Group)", Panel_ID, group)
        Next
        WriteSystemLog(Site_ID.ToString, 20, "Disaster Recovery: Retrieve Elevator Group Access Levels")
    End Sub

    ''' <summary>
    ''' Reads amount bytes at location and runs updateSql (its {0} the time zone) for bytes 1 to
    ''' count: @Number the byte's number, @Group the group. A zone number the site does not have
    ''' gives the default time zone. Logs start and result when logName is given.
    ''' </summary>
    Private Shared Sub RestoreTimeZones(ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal logName As String, ByVal location As Long, ByVal amount As Integer, ByVal count As Integer,
                                        ByVal Default_TimeZone_ID As Guid, ByVal updateSql As String, ByVal Panel_ID As Guid, ByVal group As Object)
        If logName IsNot Nothing Then WriteSystemLog(Site_ID.ToString, 12, "Disaster Recovery: Retrieve " & logName)
        Dim values As String = Nothing
        If Not Status.PollEpromStatus(SerialNumber, Nothing, location, amount, If(group Is Nothing, 0, 3), values) Then
            If logName IsNot Nothing Then WriteSystemLog(Site_ID.ToString, 11, "Disaster Recovery: Retrieve " & logName)
            Return
        End If
        Dim zone As String = $"CASE @Zone WHEN 0 THEN '{NeverTimeZone}' WHEN 255 THEN '{AlwaysTimeZone}' ELSE ISNULL((SELECT TOP 1 TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @Zone), @Default) END"
        Using cn As DbConnection = GetNewConnection()
            cn.Open()
            For i As Integer = 1 To count
                Using cmd As DbCommand = GetNewCommand(String.Format(updateSql, zone), cn)
                    cmd.Parameters.Add(CreateParameterWithValue("@Zone", DbDataType.Int, 4, AscB(Mid(values, i, 1))))
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Default", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                    If group IsNot Nothing Then cmd.Parameters.Add(CreateParameterWithValue("@Group", DbDataType.Int, 4, group))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        If logName IsNot Nothing Then WriteSystemLog(Site_ID.ToString, 20, "Disaster Recovery: Retrieve " & logName)
    End Sub

End Class
