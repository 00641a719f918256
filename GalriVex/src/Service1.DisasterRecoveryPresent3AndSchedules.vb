' Restores a panel's settings into the database during disaster recovery by reading raw blocks
' from the panel's EPROM through PollEpromStatus and turning each byte into table rows. Each
' public method covers one area: Present3 reader modes with their time zones and groups,
' first-person-in time zones, and time-zone assignment for inputs, auxiliary outputs, doors and
' readers. Each method logs an attempt, polls its blocks, and rewrites rows only when the poll
' result it tests is True, logging Finished or Failed. Byte positions inside a block stand for
' device numbers, so block offsets, lengths and the index arithmetic must stay in step with each
' other.
Imports GalriVex.DAL

Partial Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Panel Methods "

    'DISASTER RECOVERY

#Region "DISASTER RECOVERY"

    ''' <summary>
    ''' Rebuilds the Present3 configuration of every reader on a panel. It clears the existing
    ''' Present3 group, time zone and intrusion partition rows, then uses a per-reader bit to choose
    ''' between setting Mode 0 and decoding that reader's mode, time zones and group pairs from
    ''' three EPROM blocks.
    ''' </summary>
    Public Sub DRP3(Panel_ID As Guid, SerialNumber As String, Readers As Integer, Site_ID As Guid)
        Dim WorkingBank As String = Nothing
        Dim SecondaryBank As String = Nothing

        ' These initial strings are replaced by the poll and conversion results below; only the
        ' buffer variables passed to PollEpromStatus receive data.
        Dim WorkingBlock As String = New String("0", 8)
        Dim Block90 As String = New String(ChrW("0"), 8)
        Dim Block200 As String = New String(ChrW("0"), 32)
        Dim Block208 As String = New String(ChrW("0"), 32)

        Dim P3_ID As Guid
        Dim Mode As Integer
        Dim Retval As Boolean

        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Present3")


        ' Reads one byte at &H435. Its bits decide, reader by reader, whether the Present3
        ' settings are decoded or Mode is reset to 0.
        Retval = PollEpromStatus(SerialNumber, SecondaryBank, &H435, &H1, 0, 0, WorkingBank)
        ' The byte value is expanded into a string of "0"/"1" characters, which is later indexed
        ' from its end by reader number.
        WorkingBlock = calcdec2bin(AscB(WorkingBank))

        ' Eight bytes, one per reader, each holding a mode code that the Select Case below maps to
        ' a Mode value.
        Retval = PollEpromStatus(SerialNumber, SecondaryBank, &H437, &H8, 0, 0, Block90)
        ' Thirty-two bytes, four per reader: bytes 1-2 and bytes 3-4 of each reader's slice are
        ' two from/to group number pairs.
        Retval = PollEpromStatus(SerialNumber, SecondaryBank, &H350, &H20, 2, 0, Block200)
        ' Thirty-two bytes, four per reader, each a time zone number where 0 means empty. Retval
        ' as left by this call is what the later success test reads.
        Retval = PollEpromStatus(SerialNumber, SecondaryBank, &H370, &H20, 2, 0, Block208)

        'delete P3 timezones and groups
        Dim P3IDs As New List(Of Guid)
        ' All Present3 IDs are gathered first and the reader is closed, so the deletes below can
        ' run on their own connection.
        Using DbConnection = GetNewConnection()
            Using DbCommand As System.Data.Common.DbCommand = GetNewCommand("SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID ", DbConnection)
                DbCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DbConnection.Open()
                Using DbDataReader As System.Data.Common.DbDataReader = DbCommand.ExecuteReader()
                    If DbDataReader.HasRows = True Then
                        While DbDataReader.Read = True
                            P3IDs.Add(DbDataReader("Present3_ID"))
                        End While
                    End If
                End Using
                DbConnection.Close()
            End Using
        End Using

        ' Existing group, time zone and intrusion partition rows are cleared before rebuilding.
        ' This runs whether or not the polls succeeded.
        Using DbConnection = GetNewConnection()
            DbConnection.Open()
            For Each P3ID In P3IDs
                With GetNewCommand("DELETE FROM Present3Groups WHERE Present3_ID = @P3_ID", DbConnection)
                    .Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3ID))
                    .ExecuteNonQuery()
                End With
                With GetNewCommand("DELETE FROM Present3TimeZones WHERE Present3_ID = @P3_ID", DbConnection)
                    .Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3ID))
                    .ExecuteNonQuery()
                End With
                'Intrusion Partitions
                With GetNewCommand("DELETE FROM Present3IntrusionPartitions WHERE Present3_ID = @P3_ID", DbConnection)
                    .Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3ID))
                    .ExecuteNonQuery()
                End With
            Next
            DbConnection.Close()
        End Using


        If Retval Then
            For Counter As Integer = 1 To Readers
                Using DbConnection = GetNewConnection()
                    ' Looks up the Present3 row for reader number Counter. If no row matches,
                    ' P3_ID keeps the value from the previous reader.
                    Using DbCommand As System.Data.Common.DbCommand = GetNewCommand("SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number ", DbConnection)
                        DbCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        DbCommand.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, Counter))
                        DbConnection.Open()
                        Using DbDataReader As System.Data.Common.DbDataReader = DbCommand.ExecuteReader()
                            If DbDataReader.HasRows = True Then
                                DbDataReader.Read()
                                P3_ID = DbDataReader("Present3_ID")
                            End If
                        End Using
                        DbConnection.Close()
                    End Using
                End Using

                ' Reader n tests character 9-n of WorkingBlock: reader 1 uses character 8, reader
                ' 2 uses character 7, and so on. For Counter = 1 both branches of the If give 8.
                If Mid(WorkingBlock, If(Counter = 1, 8, 9 - Counter), 1) = "1" Then
                    ' AscB yields the byte value, and each string case compares as that number.
                    ' Byte 0 gives Mode 1, 1 gives 3, 2 gives 2, 3 gives 4 and 4 gives 5. Any
                    ' other byte leaves Mode at its value from the previous reader, or 0 for the
                    ' first.
                    Select Case AscB(Mid(Block90, Counter, 1))
                        Case "0"  'Not Used
                            Mode = 1
                        Case "1"  'TimeZone 
                            Mode = 3
                        Case "2"  'Groups
                            Mode = 2
                        Case "3"  'Intruder Detection
                            Mode = 4
                        Case "4"     'Toggle
                            Mode = 5
                    End Select

                    Using DbConnection = GetNewConnection()
                        ' Saves the decoded mode before the time zone and group rows for this
                        ' Present3 are inserted.
                        Using DbCommand As System.Data.Common.DbCommand = GetNewCommand("Update Present3 Set Mode = @Mode WHERE ID = @P3_ID ", DbConnection)
                            DbCommand.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            DbCommand.Parameters.Add(CreateParameterWithValue("@Mode", DbDataType.Int, 4, Mode))
                            DbConnection.Open()
                            DbCommand.ExecuteNonQuery()
                            DbConnection.Close()
                        End Using
                    End Using

                    Dim Schedules As New List(Of Guid)
                    ' Mode 1 (byte 0) skips time zone decoding, so Schedules stays empty and no
                    ' Present3TimeZones rows are added.
                    If Mode <> 1 Then
                        Dim TimeZones As New List(Of String)
                        For Counter3 As Integer = 1 To 4
                            ' Picks this reader's four bytes from Block208. For reader 2 that is
                            ' positions 5, 6, 7 and 8. Each byte value is stored as its decimal
                            ' text.
                            TimeZones.Add(AscB(Mid(Block208, (Counter * 4) - 4 + Counter3, 1)))
                        Next

                        For Each TimeZone In TimeZones
                            'get timezone scheduleID's
                            If TimeZone <> "0" Then
                                Using DbConnection = GetNewConnection()
                                    ' Resolves the time zone number to a TimeZone ID through the
                                    ' panel's site, ignoring deleted time zones. Only the first
                                    ' row is used, and a number with no match adds nothing.
                                    Using DbCommand As System.Data.Common.DbCommand = GetNewCommand("SELECT [TimeZone].ID FROM [TimeZone] WITH (NOLOCK) INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
                                                                                        " INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID  WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [TimeZone].Deleted = 0 " & _
                                                                                        "AND SiteTimeZones.TimeZoneNumber = '" & TimeZone & "' ", DbConnection)
                                        DbConnection.Open()
                                        Using DbDataReader As System.Data.Common.DbDataReader = DbCommand.ExecuteReader()
                                            If DbDataReader.HasRows = True Then
                                                DbDataReader.Read()
                                                Schedules.Add(DbDataReader("ID"))
                                            End If
                                        End Using
                                        DbConnection.Close()
                                    End Using
                                End Using
                            End If
                        Next
                    End If

                    'add timezones
                    Using DbConnection = GetNewConnection()
                        DbConnection.Open()
                        ' One prepared command is reused for every schedule; only the @sch_ID
                        ' value changes between executions.
                        Using DbCommand = GetNewCommand("INSERT INTO Present3TimeZones VALUES (@P3_ID, @sch_ID)", DbConnection)
                            DbCommand.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            DbCommand.Parameters.Add(CreateParameter("@sch_ID", DbDataType.UniqueIdentifier, 16))
                            For Each Schedule In Schedules
                                DbCommand.Parameters("@sch_ID").Value = Schedule
                                DbCommand.ExecuteNonQuery()
                            Next
                        End Using

                        'add Groups
                        Dim F As Integer = AscB(Mid(Block200, (Counter * 4) - 4 + 1, 1))
                        Dim T As Integer = AscB(Mid(Block200, (Counter * 4) - 4 + 2, 1))

                        ' First group pair, bytes 1-2 of the reader's slice. A pair is used only
                        ' if both numbers are nonzero and from ≤ to. For example, F=3 and T=7
                        ' inserts group 3 and group 7, not the numbers between. F=0 or F=9 with
                        ' T=4 inserts nothing.
                        If F <= T AndAlso F <> 0 AndAlso T <> 0 Then
                            ' The group ID comes from a subquery matching the group number on the
                            ' panel's site. Rows from the first pair carry 0 in the last column.
                            GetNewCommand(String.Format("INSERT INTO Present3Groups VALUES ('{0}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " & _
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = {1}) ,0)", P3_ID, F), _
                                                        DbConnection).ExecuteNonQuery()

                            ' When from equals to, only one row is inserted, which avoids a
                            ' duplicate for the same group.
                            If F <> T Then
                                GetNewCommand(String.Format("INSERT INTO Present3Groups VALUES ('{0}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " & _
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = {1}) ,0)", P3_ID, T), _
                                                        DbConnection).ExecuteNonQuery()
                            End If
                        End If

                        ' Second group pair, bytes 3-4 of the slice, checked by the same rules.
                        ' Its rows carry 1 in the last column instead of 0.
                        F = AscB(Mid(Block200, (Counter * 4) - 4 + 3, 1))
                        T = AscB(Mid(Block200, (Counter * 4) - 4 + 4, 1))

                        If F <= T AndAlso F <> 0 AndAlso T <> 0 Then
                            GetNewCommand(String.Format("INSERT INTO Present3Groups VALUES ('{0}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " & _
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = {1}) ,1)", P3_ID, F), _
                                                        DbConnection).ExecuteNonQuery()

                            If F <> T Then
                                GetNewCommand(String.Format("INSERT INTO Present3Groups VALUES ('{0}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " & _
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = {1}) ,1)", P3_ID, T), _
                                                        DbConnection).ExecuteNonQuery()
                            End If

                        End If

                        DbConnection.Close()
                    End Using


                Else
                    ' When the reader's bit is clear, the Present3 mode is set to 0 and no time
                    ' zones or groups are added for it.
                    Using DbConnection = GetNewConnection()
                        Using DbCommand As System.Data.Common.DbCommand = GetNewCommand("Update Present3 Set Mode = 0 WHERE ID = @P3_ID", DbConnection)
                            DbCommand.Parameters.Add(CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            DbConnection.Open()
                            DbCommand.ExecuteNonQuery()
                            DbConnection.Close()
                        End Using
                    End Using
                End If
            Next

            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Present3")
        Else
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Present3")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds first-person-in assignments from one 255-byte EPROM block. Each byte is a reader
    ''' bitmask for the time zone numbered by its position, and each set bit adds a row.
    ''' </summary>
    Public Sub DRFPI(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String)
        Dim SecondaryBank As String = Nothing
        Dim FPIBlock1 As String = Nothing
        Dim RetVal As Boolean

        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve First Person In")

        ' Byte k of this block holds the readers that use first-person-in for time zone k, for k =
        ' 1 to 255.
        RetVal = PollEpromStatus(SerialNumber, SecondaryBank, &H400, &HFF, 2, 0, FPIBlock1)

        If RetVal Then
            'DELETE ALL FPI ROWS
            Using DbConnection = GetNewConnection()
                ' Removes every first-person-in row for readers on this panel. This happens only
                ' after a successful poll, so the rows below fully replace them.
                Using DbCommand As System.Data.Common.DbCommand = GetNewCommand("DELETE FROM FirstPersonIn FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID WHERE Reader.Panel_ID = @Panel_ID ", DbConnection)
                    DbCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    DbConnection.Open()
                    DbCommand.ExecuteNonQuery()
                    DbConnection.Close()
                End Using
            End Using

            Using DbConnection = GetNewConnection()
                ' Both IDs come from subqueries: the reader by panel and number, and the time zone
                ' by site and time zone number. Only @TZ_Num and @Counter change between
                ' executions.
                Using DbCommand As System.Data.Common.DbCommand = GetNewCommand("INSERT INTO FirstPersonIn (Reader_ID, TimeZone_ID) VALUES ( (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Counter), " & _
                                                                    "(SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num))", DbConnection)
                    DbCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    DbCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    DbCommand.Parameters.Add(CreateParameter("@TZ_Num", DbDataType.Int, 4))
                    DbCommand.Parameters.Add(CreateParameter("@Counter", DbDataType.Int, 4))
                    DbConnection.Open()
                    For TZ_Num As Integer = 1 To 255
                        ' A zero byte means no reader uses this time zone, so it is skipped.
                        If Asc(Mid(FPIBlock1, TZ_Num, 1)) <> 0 Then
                            DbCommand.Parameters("@TZ_Num").Value = TZ_Num
                            ' The first character of the bit string is paired with reader 8 and
                            ' each following one with the next lower number. For example,
                            ' "00000101" for time zone 5 adds rows for readers 3 and 1.
                            Dim Counter As Integer = 8
                            For Each bit As Char In calcdec2bin(Asc(Mid(FPIBlock1, TZ_Num, 1)))
                                If bit = "1" Then
                                    DbCommand.Parameters("@Counter").Value = Counter
                                    DbCommand.ExecuteNonQuery()
                                End If
                                Counter -= 1
                            Next
                        End If
                    Next
                    DbConnection.Close()
                End Using
            End Using

            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve First Person In")
        Else
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve First Person In")
        End If
    End Sub

    ''' <summary>
    ''' Sets each input's time zone and mode from two EPROM blocks of one byte per input. The time
    ''' zone number is resolved against the site's time zones, falling back to Default_TimeZone_ID.
    ''' </summary>
    Public Sub DRScheduleAssignmentInputs(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, Inputs As Integer, Default_TimeZone_ID As Guid)
        Dim WorkingBank As String = Nothing
        Dim DefaultBank As String = Nothing
        Dim SecondaryBank As String = Nothing
        Dim Mode As Integer
        Dim Retval As Boolean

        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Input Schedule Assignment")

        ' Both blocks are Inputs bytes long: time zone numbers at &H420 and mode codes at &H4A0.
        ' Byte n belongs to input n.
        Retval = PollEpromStatus(SerialNumber, SecondaryBank, &H420, Inputs, 0, 0, WorkingBank) 'get all TimeZone_ID's block incase they get stuffed up while we work
        Dim ModeRet As Boolean = PollEpromStatus(SerialNumber, SecondaryBank, &H4A0, Inputs, 0, 0, DefaultBank) 'get all Mode's 
        If Retval And ModeRet Then
            Dim C As System.Data.Common.DbConnection = DAL.Common.GetNewConnection()
            C.Open()
            For Counter As Integer = 1 To Inputs
                ' Only mode byte 2 yields Mode 1; 1 and every other value yield 0.
                Select Case AscB(Mid(DefaultBank, Counter, 1))
                    Case 2
                        Mode = 1
                    Case 1
                        Mode = 0
                    Case Else
                        Mode = 0
                End Select

                ' The If chooses the SQL text before String.Format fills it in. Byte 0 and byte
                ' &HFF each write a fixed GUID literal. Any other byte becomes a subquery that
                ' returns the site's TimeZone_ID for that number if one exists, else the default
                ' ({5}). For example, byte 12 with no site time zone 12 stores
                ' Default_TimeZone_ID.
                GetNewCommand(String.Format("UPDATE Input SET TimeZone_ID = " &
                                        If(AscB(Mid(WorkingBank, Counter, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'",
                                        If(AscB(Mid(WorkingBank, Counter, 1)) = &HFF, "'846E966E-2400-2400-2400-2400846E966E'",
                                            "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE " &
                                            " '{5}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                            ", Mode = {4} WHERE Panel_ID = '{0}' AND Number = {2}",
                                        Panel_ID, Site_ID, Counter, AscB(Mid(WorkingBank, Counter, 1)), Mode, Default_TimeZone_ID.ToString()), C).ExecuteNonQuery()
            Next
            C.Close()

            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Input Schedule Assignment")
        Else
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Input Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Sets each auxiliary output's time zone from one EPROM block, using the same 0, &amp;HFF and
    ''' lookup rules as inputs but with no mode.
    ''' </summary>
    Public Sub DRScheduleAssignmentAuxOutputs(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, AuxOutputs As Integer, Default_TimeZone_ID As Guid)
        Dim WorkingBank As String = Nothing
        Dim SecondaryBank As String = Nothing
        Dim Retval As Boolean


        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")

        ' Always reads 16 bytes, whatever AuxOutputs is; the loop uses the first AuxOutputs of
        ' them.
        Retval = PollEpromStatus(SerialNumber, SecondaryBank, &H551, &H10, 0, 0, WorkingBank) 'get all TimeZone_ID's block incase they get stuffed up while we work 
        If Retval Then
            Dim C As System.Data.Common.DbConnection = DAL.Common.GetNewConnection()
            C.Open()
            For Counter As Integer = 1 To AuxOutputs
                ' Here the default time zone is placeholder {4}, since this statement has no mode
                ' value.
                GetNewCommand(String.Format("UPDATE AuxiliaryOutput SET TimeZone_ID = " &
                                        If(AscB(Mid(WorkingBank, Counter, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ",
                                        If(AscB(Mid(WorkingBank, Counter, 1)) = &HFF, "'846E966E-2400-2400-2400-2400846E966E' ",
                                            "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{4}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                            "WHERE Panel_ID = '{0}' AND Number = {2}",
                                        Panel_ID, Site_ID, Counter, AscB(Mid(WorkingBank, Counter, 1)), Default_TimeZone_ID.ToString()), C).ExecuteNonQuery()
            Next
            C.Close()

            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        Else
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Sets each door's time zone and shunt-only flag from a 9-byte EPROM block. Unlike the other
    ''' methods, the attempt is logged after the poll.
    ''' </summary>
    Public Sub DRScheduleAssignmentDoors(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, Doors As Integer, Default_TimeZone_ID As Guid)
        Dim WorkingBank As String = Nothing
        Dim SecondaryBank As String = Nothing
        Dim Retval As Boolean


        ' Byte 1 is a shunt bitmask and bytes 2-9 are the time zone numbers for doors 1-8.
        Retval = PollEpromStatus(SerialNumber, SecondaryBank, &H390, &H9, 0, 0, WorkingBank) 'get all TimeZone_ID's block incase they get stuffed up while we work 

        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Schedule Assignment")

        If Retval Then
            ' The shunt byte is expanded to "0"/"1" characters. Each character is written directly
            ' as the ShuntOnly value.
            Dim Shunt As String = calcdec2bin(AscB(Mid(WorkingBank, 1, 1)))
            Dim C As System.Data.Common.DbConnection
            C = DAL.Common.GetNewConnection()
            C.Open()
            ' Counter2 walks the shunt string from character 8 down, so door 1 takes the last
            ' character and door 2 the one before it.
            Dim Counter2 As Integer = 8
            For Counter As Integer = 1 To Doors

                ' Door n reads its time zone from byte n+1. For door 3 that is byte 4, and its
                ' shunt flag is character 6 of Shunt. The 0, &HFF and lookup-or-default rules
                ' match the input method, with the default as {5}.
                GetNewCommand(String.Format("UPDATE Door SET TimeZone_ID = " &
                                        If(AscB(Mid(WorkingBank, Counter + 1, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'",
                                        If(AscB(Mid(WorkingBank, Counter + 1, 1)) = &HFF, "'846E966E-2400-2400-2400-2400846E966E'",
                                            "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{5}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                            ", ShuntOnly = {4} WHERE Panel_ID = '{0}' AND Number = {2}",
                                        Panel_ID, Site_ID, Counter, AscB(Mid(WorkingBank, Counter + 1, 1)), Mid(Shunt, Counter2, 1), Default_TimeZone_ID.ToString()), C).ExecuteNonQuery()
                Counter2 -= 1
            Next
            C.Close()
            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Schedule Assignment")
        Else
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Sets each reader's time zone and its on and off modes from two EPROM blocks, resolving time
    ''' zone numbers like the other assignment methods.
    ''' </summary>
    Public Sub DRScheduleAssignmentReaders(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, Readers As Integer, Default_TimeZone_ID As Guid)
        Dim WorkingBank As String = Nothing
        Dim DefaultBank As String = Nothing
        Dim SecondaryBank As String = Nothing

        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader Schedule Assignment")

        ' Eight bytes of time zone numbers, byte n for reader n.
        Dim Retval As Boolean = PollEpromStatus(SerialNumber, SecondaryBank, &H1230, &H8, 0, 0, WorkingBank) 'get all TimeZone_ID's block incase they get stuffed up while we work
        ' Sixteen bytes: bytes 1-8 are on-modes and bytes 9-16 are off-modes for readers 1-8.
        Dim ModeRet As Boolean = PollEpromStatus(SerialNumber, SecondaryBank, &H1200, &H10, 0, 0, DefaultBank) 'get all Mode's 
        If Retval And ModeRet Then
            Dim C As System.Data.Common.DbConnection = DAL.Common.GetNewConnection()
            C.Open()
            For Counter As Integer = 1 To Readers
                ' Each mode byte is stored minus 1. For reader 3, on-mode byte 3 = 2 stores 1, and
                ' off-mode comes from byte 11. The default time zone here is placeholder {6}.
                GetNewCommand(String.Format("UPDATE Reader SET TimeZone_ID = " &
                                        If(AscB(Mid(WorkingBank, Counter, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'",
                                        If(AscB(Mid(WorkingBank, Counter, 1)) = &HFF, "'846E966E-2400-2400-2400-2400846E966E'",
                                            "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE " &
                                            " '{6}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                            ", TimeZoneOnMode = {4}, TimeZoneOffMode = {5} WHERE Panel_ID = '{0}' AND Number = {2}",
                                        Panel_ID, Site_ID, Counter, AscB(Mid(WorkingBank, Counter, 1)), AscB(Mid(DefaultBank, Counter, 1)) - 1, AscB(Mid(DefaultBank, Counter + 8, 1)) - 1, Default_TimeZone_ID.ToString()), C).ExecuteNonQuery()
            Next
            C.Close()

            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        Else
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        End If
    End Sub

#End Region

#End Region


End Class
