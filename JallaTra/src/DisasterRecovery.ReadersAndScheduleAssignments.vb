' Rebuilds a panel's Present3, First Person In and schedule-assignment data in the database from
' byte blocks read back from the panel, as part of disaster recovery command 0x00. Each method
' follows the same pattern. It writes an Attempt entry to the system log and pulls one or more
' blocks with Status.PollEpromStatus at fixed addresses. It then turns each byte, or each bit of a
' byte, into rows or column values keyed by Panel_ID and a 1-based item Number, and logs Finished
' or Failed depending on the polls. Timezone numbers map to IDs through SiteTimeZones for the
' site, and group numbers map through SiteGroups and Group. The methods share no state, and their
' UPDATE statements only change rows that already exist for the panel.
#Region " Imports "

Imports System.Data.Common

#End Region

Partial Friend Class DisasterRecovery

#Region "Isolated Operations - Disaster Recovery"

#Region "Disaster Recovery - 0x00"

    ''' <summary>
    ''' This recovers the Present3 modes, timezones and groups of each reader using the 
    ''' ‘Input-to-Eprom’ command. It converts any non-zero values to the Group or Timezone ID 
    ''' via a database lookup.
    ''' </summary>
    ''' <param name="Panel_ID">The Panel's ID. Used in database update</param>
    ''' <param name="SerialNumber">Panel’s Serial Number.</param>
    ''' <param name="Readers">The number of readers available.</param>
    ''' <param name="Site_ID">The Site_ID affected by the disaster message.</param>
    ''' <remarks>This message is sent as a result of disaster recovery command 0x00</remarks>
    Private Shared Sub DRP3(ByVal Panel_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Site_ID As Guid)
        ' Receives the single byte polled from 1077; its binary digits decide, per reader, whether
        ' the Present3 mode and links are restored or the mode is reset to 0.
        Dim StartofDay_Addr As String = Nothing
        Dim PresentValues_Addr As String = Nothing
        Dim P3Mode As String = New String("0"c, 8)
        ' Eight bytes from 1079, one per reader, each translated into a database Mode code by the
        ' Select Case in the loop.
        Dim P3Values As String = New String(Chr(0), 8)
        ' 32 bytes from 848, four per reader, which the loop reads as two group-number ranges
        ' (start byte, end byte) per reader.
        Dim P3TZ As String = New String(Chr(0), 32)
        ' 32 bytes from 880, four per reader, which the loop reads as timezone numbers; a zero
        ' byte marks an unused slot.
        Dim P3Gp As String = New String(Chr(0), 32)
        Dim P3_ID As Guid
        ' Database Mode code for the current reader, set only from the value byte mapping further
        ' down.
        Dim P3Mode_Update As Integer

        Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Present3")

        ' Fills StartofDay_Addr with one byte; calcdec2bin then turns it into binary text, and
        ' reader n reads character 9 - n of that text.
        Dim blnRetrieveP3Mode As Boolean = Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 1077, 1, 0, StartofDay_Addr)
        ' Example: a byte of 5 gives binary text ending in 101. With eight characters, readers 1
        ' and 3 have their flag set and reader 2 does not.
        P3Mode = Utils.calcdec2bin(Utils.AscB(CChar(StartofDay_Addr)))

        ' Retrieve Present3 Values
        blnRetrieveP3Mode = Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 1079, 8, 0, P3Values)

        ' Retrieve Groups and Timezones
        blnRetrieveP3Mode = Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 848, 32, 2, P3TZ)
        ' The success flag tested before the per-reader loop holds only the result of this last
        ' poll, because each earlier result is overwritten.
        blnRetrieveP3Mode = Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 880, 32, 2, P3Gp)

        ' IDs of every Present3 record linked to this panel's readers. They are collected first so
        ' the old links can be cleared before new ones are inserted.
        Dim P3_IDs As New List(Of Guid)()

        Using DBConn As DbConnection = DAL.Common.GetNewConnection
            Using DBcmd As DbCommand = DAL.Common.GetNewCommand("SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID ", DBConn)
                DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DBConn.Open()

                Using DR_Group As DbDataReader = DBcmd.ExecuteReader
                    If DR_Group.HasRows Then
                        While DR_Group.Read
                            ' One ID per Reader row of the panel; a reader sharing a Present3
                            ' record with another adds the same ID twice, and the deletes below
                            ' simply repeat.
                            P3_IDs.Add(DR_Group("Present3_ID"))
                        End While
                    End If
                End Using
                DBConn.Close()
            End Using
        End Using

        ' Clears group, timezone and intrusion-partition links for each collected record over one
        ' connection. This runs whether or not the polls succeeded, and only groups and timezones
        ' are rebuilt below.
        Using DBConn As DbConnection = DAL.Common.GetNewConnection
            DBConn.Open()
            For Each P3 As Guid In P3_IDs
                With DAL.Common.GetNewCommand("DELETE FROM Present3Groups WHERE Present3_ID = @P3_ID", DBConn)
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3))
                    .ExecuteNonQuery()
                End With

                With DAL.Common.GetNewCommand("DELETE FROM Present3TimeZones WHERE Present3_ID = @P3_ID", DBConn)
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3))
                    .ExecuteNonQuery()
                End With

                With DAL.Common.GetNewCommand("DELETE FROM Present3IntrusionPartitions WHERE Present3_ID = @P3_ID", DBConn)
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3))
                    .ExecuteNonQuery()
                End With
            Next
        End Using

        If blnRetrieveP3Mode Then
            ' Reader numbers are 1-based; the polled blocks cover eight readers (eight mode bits,
            ' four bytes per reader in each 32-byte block).
            For ReaderCount As Integer = 1 To Readers
                Using DBConn As DbConnection = DAL.Common.GetNewConnection
                    ' Looks up this reader's Present3 record by panel and reader Number, so the
                    ' later updates and inserts target it through P3_ID.
                    Using DBcmd As DbCommand = DAL.Common.GetNewCommand("SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number ", DBConn)
                        DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, ReaderCount))
                        DBConn.Open()

                        Using DR_Group As DbDataReader = DBcmd.ExecuteReader
                            If DR_Group.HasRows Then
                                DR_Group.Read()
                                P3_ID = DR_Group("Present3_ID")
                            End If
                        End Using
                        DBConn.Close()
                    End Using
                End Using

                ' Reader 1 reads character 8 and reader 8 reads character 1. A '1' restores the
                ' mode, timezones and groups; otherwise the Else branch stores Mode 0 and adds no
                ' links.
                If Mid(P3Mode, If(ReaderCount = 1, 8, 9 - ReaderCount), 1) = "1" Then
                    ' Translates the panel's value byte for this reader into the database Mode:
                    ' 0→1, 1→3, 2→2, 3→4, 4→5. Any other byte leaves P3Mode_Update as it was.
                    Select Case Utils.AscB(CChar(Mid(P3Values, ReaderCount, 1)))
                        Case 0
                            P3Mode_Update = 1
                        Case 1
                            P3Mode_Update = 3
                        Case 2
                            P3Mode_Update = 2
                        Case 3
                            P3Mode_Update = 4
                        Case 4
                            P3Mode_Update = 5
                    End Select

                    ' Stores the translated mode before the links are rebuilt, on its own
                    ' short-lived connection.
                    Using DBConn As DbConnection = DAL.Common.GetNewConnection
                        Using DBcmd As DbCommand = DAL.Common.GetNewCommand("Update Present3 Set Mode = @Mode WHERE ID = @P3_ID ", DBConn)
                            DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Mode", DbDataType.Int, 4, P3Mode_Update))
                            DBConn.Open()

                            DBcmd.ExecuteNonQuery()

                            DBConn.Close()
                        End Using
                    End Using

                    ' Timezone IDs for this reader. The list stays empty when the mode code is 1,
                    ' so no Present3TimeZones rows are added for that mode, though group ranges
                    ' are still processed.
                    Dim TimeZone_IDs As New List(Of Guid)()
                    If P3Mode_Update <> 1 Then
                        Dim Timezones As New List(Of String)
                        For GroupCount As Integer = 1 To 4
                            ' Reader n owns characters 4n-3 to 4n of P3Gp; for example, reader 2
                            ' reads characters 5 to 8. Each byte is kept as its decimal text, so a
                            ' zero byte becomes "0".
                            Timezones.Add(Utils.AscB(CChar(Mid(P3Gp, (ReaderCount * 4) - 4 + GroupCount, 1))))
                        Next

                        For Each TimeZone As String In Timezones
                            ' Zero slots are skipped; each other number is resolved separately, so
                            ' the reader can get up to four timezone links.
                            If TimeZone <> "0" Then
                                Using DBConn As DbConnection = DAL.Common.GetNewConnection
                                    ' Maps the panel's timezone number to a non-deleted TimeZone
                                    ' on the panel's site via SiteTimeZones.TimeZoneNumber. If
                                    ' nothing matches, that slot adds nothing.
                                    Using DBcmd As DbCommand = DAL.Common.GetNewCommand("SELECT [TimeZone].ID FROM [TimeZone] WITH (NOLOCK) INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
                                                                                 " INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID " & _
                                                                                 " WHERE Panel.ID = @Panel_ID AND [TimeZone].Deleted = 0 AND SiteTimeZones.TimeZoneNumber = @TZ_Num ", DBConn)
                                        DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        ' The slot text is converted back to an integer for the
                                        ' lookup, e.g. "12" matches TimeZoneNumber 12.
                                        DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(TimeZone)))
                                        DBConn.Open()

                                        Using DR_TimeZone As DbDataReader = DBcmd.ExecuteReader
                                            If DR_TimeZone.HasRows Then
                                                DR_TimeZone.Read()
                                                TimeZone_IDs.Add(DR_TimeZone("ID"))
                                            End If
                                        End Using
                                        DBConn.Close()
                                    End Using
                                End Using
                            End If
                        Next
                    End If

                    ' One connection carries all inserts for this reader: first the timezone
                    ' links, then up to four group rows.
                    Using DBConn As DbConnection = DAL.Common.GetNewConnection
                        DBConn.Open()
                        ' One command is reused, and only @sch_ID changes per ID, so each
                        ' looked-up timezone produces one row; two slots holding the same number
                        ' produce two rows.
                        Using DBcmd As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Present3TimeZones VALUES (@P3_ID, @sch_ID)", DBConn)
                            DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            DBcmd.Parameters.Add(DAL.Common.CreateParameter("@sch_ID", DbDataType.UniqueIdentifier, 16))
                            For Each TZ_ID As Guid In TimeZone_IDs
                                DBcmd.Parameters("@sch_ID").Value = TZ_ID
                                DBcmd.ExecuteNonQuery()
                            Next
                        End Using

                        ' Bytes 1 and 2 of this reader's four-byte slice of P3TZ form the first
                        ' group range; for example, reader 3 reads characters 9 and 10.
                        Dim Day_Group_Start1 As Integer = Utils.AscB(CChar(Mid(P3TZ, (ReaderCount * 4) - 4 + 1, 1)))
                        Dim Day_Group_End1 As Integer = Utils.AscB(CChar(Mid(P3TZ, (ReaderCount * 4) - 4 + 2, 1)))

                        ' A range is stored only when start <= end and neither is 0, and only its
                        ' two endpoints are inserted. Start 3, end 7 inserts groups 3 and 7; start
                        ' 5, end 5 inserts one row; start 7, end 3 inserts nothing.
                        If Day_Group_Start1 <= Day_Group_End1 Then
                            If Day_Group_Start1 <> 0 AndAlso Day_Group_End1 <> 0 Then
                                ' The group ID is resolved inside the INSERT through SiteGroups
                                ' for the panel's site. The trailing 0 marks rows from the first
                                ' range, and the second range uses 1.
                                With DAL.Common.GetNewCommand("INSERT INTO Present3Groups VALUES (@P3_ID, (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID AND [Group].Number = @Number) ,0)", DBConn)
                                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Day_Group_Start1))
                                    .ExecuteNonQuery()
                                End With

                                ' Equal endpoints would otherwise insert the same group twice for
                                ' one range.
                                If Not Day_Group_Start1 = Day_Group_End1 Then
                                    With DAL.Common.GetNewCommand("INSERT INTO Present3Groups VALUES (@P3_ID, (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID AND [Group].Number = @Number) ,0)", DBConn)
                                        .Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                                        .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Day_Group_End1))
                                        .ExecuteNonQuery()
                                    End With
                                End If
                            End If
                        End If

                        ' Bytes 3 and 4 of the slice form the second range, checked by the same
                        ' start, end and zero rules as the first.
                        Dim Day_Group_Start2 As Integer = Utils.AscB(CChar(Mid(P3TZ, (ReaderCount * 4) - 4 + 3, 1)))
                        Dim Day_Group_End2 As Integer = Utils.AscB(CChar(Mid(P3TZ, (ReaderCount * 4) - 4 + 4, 1)))

                        If Day_Group_Start2 <= Day_Group_End2 Then
                            If Day_Group_Start2 <> 0 AndAlso Day_Group_End2 <> 0 Then
                                ' Same INSERT as the first range except the last column is 1,
                                ' which keeps the two ranges apart in Present3Groups.
                                With DAL.Common.GetNewCommand("INSERT INTO Present3Groups VALUES (@P3_ID, (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID AND [Group].Number = @Number) ,1)", DBConn)
                                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Day_Group_Start2))
                                    .ExecuteNonQuery()
                                End With

                                If Not Day_Group_Start2 = Day_Group_End2 Then
                                    With DAL.Common.GetNewCommand("INSERT INTO Present3Groups VALUES (@P3_ID, (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID AND [Group].Number = @Number) ,1)", DBConn)
                                        .Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                                        .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Day_Group_End2))
                                        .ExecuteNonQuery()
                                    End With
                                End If
                            End If
                        End If

                        DBConn.Close()
                    End Using

                Else
                    ' Flag bit clear: the mode becomes 0, and the links deleted earlier for this
                    ' record stay deleted.
                    Using DBConn As DbConnection = DAL.Common.GetNewConnection
                        Using DBcmd As DbCommand = DAL.Common.GetNewCommand("Update Present3 Set Mode = 0 WHERE ID = @P3_ID", DBConn)
                            DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, P3_ID))
                            DBConn.Open()

                            DBcmd.ExecuteNonQuery()

                            DBConn.Close()
                        End Using
                    End Using
                End If
            Next

            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Present3")
        Else
            ' Failed is logged when the last poll failed, after the link deletes above have
            ' already run.
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Present3")
        End If
    End Sub

    ''' <summary>
    ''' This recovers First Person In readers and timezones using the ‘Input-to-Eprom’ command 
    ''' and uses the selected readers and timezones to insert the records into the database
    ''' </summary>
    ''' <param name="Panel_ID">The Panel's ID. Used in database update</param>
    ''' <param name="Site_ID">The Site_ID affected by the disaster message.</param>
    ''' <param name="SerialNumber">Panel’s Serial Number.</param>
    ''' <remarks>This message is sent as a result of disaster recovery command 0x00</remarks>
    Private Shared Sub DRFPI(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String)
        Dim StartofDay_Addr As String = Nothing
        Dim PresentValues_Addr As String = Nothing

        Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve First Person In")
        ' Reads 255 bytes from 1024: byte i belongs to timezone number i, and its bits mark
        ' readers. If the poll fails, nothing is deleted or inserted.
        If Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 1024, 255, 2, StartofDay_Addr) Then
            Using DBConn As DbConnection = DAL.Common.GetNewConnection
                ' Removes every First Person In row for this panel's readers, so afterwards the
                ' table holds only what the panel reported.
                Using DBcmd As DbCommand = DAL.Common.GetNewCommand("DELETE FROM FirstPersonIn FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID WHERE Reader.Panel_ID = @Panel_ID ", DBConn)
                    DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    DBConn.Open()
                    DBcmd.ExecuteNonQuery()
                    DBConn.Close()
                End Using
            End Using

            Using DBConn As DbConnection = DAL.Common.GetNewConnection
                ' Both IDs are resolved inside the INSERT from the panel's reader Number and the
                ' site's timezone number. The command is prepared once, and only @TZ_Num and
                ' @Counter change per row.
                Using DBcmd As DbCommand = DAL.Common.GetNewCommand("INSERT INTO FirstPersonIn (Reader_ID, TimeZone_ID) VALUES ( " & _
                                                             "(SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Counter), " & _
                                                             "(SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num))", DBConn)

                    DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    DBcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    DBcmd.Parameters.Add(DAL.Common.CreateParameter("@TZ_Num", DbDataType.Int, 4))
                    DBcmd.Parameters.Add(DAL.Common.CreateParameter("@Counter", DbDataType.Int, 4))
                    DBConn.Open()

                    For i As Integer = 1 To 255
                        ' A zero byte means no reader uses timezone number i, so no rows are
                        ' written for it.
                        If Asc(Mid(StartofDay_Addr, i, 1)) <> 0 Then
                            DBcmd.Parameters("@TZ_Num").Value = i
                            Dim c As Integer
                            Dim ReaderBits As String = Utils.calcdec2bin(Asc(Mid(StartofDay_Addr, i, 1)))
                            ' The first character of the binary text maps to reader 8, and each
                            ' later one to the next lower reader. For eight characters, byte 5
                            ' (00000101) inserts rows for readers 3 and 1 with timezone number i.
                            c = 8
                            For Each Bit As Char In ReaderBits
                                If Bit = "1" Then
                                    DBcmd.Parameters("@Counter").Value = c
                                    DBcmd.ExecuteNonQuery()
                                End If
                                c = c - 1
                            Next
                        End If
                    Next
                    DBConn.Close()
                End Using
            End Using

            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve First Person In")
        Else
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve First Person In")
        End If
    End Sub

#Region "Schedule Assignment"

    ''' <summary>
    ''' This recovers the Schedule Assignments and modes of the inputs of a panel using the 
    ''' ‘Input-to-Eprom’ command and updates table ‘Input’.
    ''' </summary>
    ''' <param name="Panel_ID">The Panel's ID. Used in database update</param>
    ''' <param name="Site_ID">The Site_ID affected by the disaster message.</param>
    ''' <param name="SerialNumber">Panel’s Serial Number.</param>
    ''' <param name="Inputs">Number of Inputs of the corresponding Panel.</param>
    ''' <param name="Default_TimeZone_ID">Timezone used when the timezone number is not found.</param>
    ''' <remarks>This message is sent as a result of disaster recovery command 0x00.</remarks>
    Private Shared Sub DRScheduleAssignmentInputs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Inputs As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim InputBankrt_Addr As String = Nothing
        Dim StartofDay_Addr As String = Nothing
        Dim PresentValues_Addr As String = Nothing
        Dim Mode As Integer
        Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Input Schedule Assignment")
        ' Reads one byte per input from 1056 (timezone numbers) and from 1184 (modes). Because And
        ' does not short-circuit, both polls always run, and both must succeed before any update
        ' is made.
        If Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 1056, Inputs, 0, InputBankrt_Addr) = True And Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 1184, Inputs, 0, StartofDay_Addr) = True Then
            ' A single open connection carries every UPDATE of the loop.
            Dim tmpDBConnection As DbConnection = DAL.Common.GetNewConnection
            tmpDBConnection.Open()
            For i As Integer = 1 To Inputs
                ' Mode byte 2 stores Mode 1; byte 1 and every other value store 0.
                Select Case Utils.AscB(CChar(Mid(StartofDay_Addr, i, 1)))
                    Case 2
                        Mode = 1
                    Case 1
                        Mode = 0
                    Case Else
                        Mode = 0
                End Select

                ' A timezone byte of 0 or 255 writes one of two fixed literal IDs. Any other
                ' number goes through the CASE: if the site has that TimeZoneNumber its
                ' TimeZone_ID is used, otherwise @Default_TimeZone_ID. Example: byte 12 with no
                ' site timezone 12 stores the default.
                With DAL.Common.GetNewCommand("UPDATE Input SET TimeZone_ID = " & _
                                       If(Utils.AscB(CChar(Mid(InputBankrt_Addr, i, 1))) = 0, "'846E966E-0000-0000-0000-0000846E966E'", _
                                       If(Utils.AscB(CChar(Mid(InputBankrt_Addr, i, 1))) = 255, "'846E966E-2400-2400-2400-2400846E966E'", _
                                       "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                       " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " & _
                                       "ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                                       ", Mode = @Mode WHERE Panel_ID = @Panel_ID AND Number = @Number", tmpDBConnection)
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                    ' @TZ_Num and @Default_TimeZone_ID are added in every case, though only the
                    ' CASE branch refers to them.
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(Utils.AscB(CChar(Mid(InputBankrt_Addr, i, 1))))))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Mode", DbDataType.Int, 4, Mode))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                    .ExecuteNonQuery()
                End With
            Next
            tmpDBConnection.Close()
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Input Schedule Assignment")
        Else
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Input Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' This recovers the Schedule Assignments of the auxiliary outputs of a panel using the 
    ''' ‘Input-to-Eprom’ command and updates table ‘AuxiliaryOutput’.
    ''' </summary>
    ''' <param name="Panel_ID">The Panel's ID. Used in database update</param>
    ''' <param name="Site_ID">The Site_ID affected by the disaster message.</param>
    ''' <param name="SerialNumber">Panel’s Serial Number.</param>
    ''' <param name="AuxOutputs">Number of Auxiliary Outputs of the corresponding Panel.</param>
    ''' <param name="Default_TimeZone_ID">Timezone used when the timezone number is not found.</param>
    ''' <remarks>This message is sent as a result of disaster recovery command 0x00.</remarks>
    Private Shared Sub DRScheduleAssignmentAuxOutputs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal AuxOutputs As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim AuxOutputBankrt_Addr As String = Nothing
        Dim PresentValues_Addr As String = Nothing
        Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        ' Reads a fixed 16 bytes from 1361, one timezone number per output, whatever AuxOutputs
        ' is; the loop uses bytes 1 to AuxOutputs. Unlike inputs, no mode is restored here.
        If Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 1361, 16, 0, AuxOutputBankrt_Addr) = True Then
            Dim tmpDBConnection As DbConnection = DAL.Common.GetNewConnection
            tmpDBConnection.Open()
            For i As Integer = 1 To AuxOutputs
                ' Same 0 / 255 / CASE resolution as the input update. Output i uses byte i, and an
                ' output with no row for its Number is left untouched.
                With DAL.Common.GetNewCommand("UPDATE AuxiliaryOutput SET TimeZone_ID = " & _
                                  If(Utils.AscB(CChar(Mid(AuxOutputBankrt_Addr, i, 1))) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", _
                                  If(Utils.AscB(CChar(Mid(AuxOutputBankrt_Addr, i, 1))) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", _
                                  "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                  " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " & _
                                  "ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                                  "WHERE Panel_ID = @Panel_ID AND Number = @Number", tmpDBConnection)
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(Utils.AscB(CChar(Mid(AuxOutputBankrt_Addr, i, 1))))))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                    .ExecuteNonQuery()
                End With
            Next
            tmpDBConnection.Close()
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        Else
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' This recovers the Schedule Assignments and shunt settings of the doors of a panel using the 
    ''' ‘Input-to-Eprom’ command and updates table ‘Door’.
    ''' </summary>
    ''' <param name="Panel_ID">The Panel's ID. Used in database update</param>
    ''' <param name="Site_ID">The Site_ID affected by the disaster message.</param>
    ''' <param name="SerialNumber">Panel’s Serial Number.</param>
    ''' <param name="Doors">Number of Doors of the corresponding Panel.</param>
    ''' <param name="Default_TimeZone_ID">Timezone used when the timezone number is not found.</param>
    ''' <remarks>This message is sent as a result of disaster recovery command 0x00.</remarks>
    Private Shared Sub DRScheduleAssignmentDoors(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Doors As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim DoorBankrt_Addr As String = Nothing
        Dim PresentValues_Addr As String = Nothing
        ' Reads nine bytes from 912: byte 1 is a shunt bitmask, and bytes 2 to 9 hold the door
        ' timezone numbers. Here the poll runs before the Attempt entry is logged.
        Dim blnRetrieveDoors As Boolean = Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 912, 9, 0, DoorBankrt_Addr)
        Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Schedule Assignment")
        If blnRetrieveDoors Then
            Dim ShuntModes As String
            Dim tmpDBConnection As DbConnection
            Dim ShuntBit As Integer
            ' The bitmask byte becomes binary text, from which each door takes one character as
            ' its ShuntOnly value.
            ShuntModes = Utils.calcdec2bin(Utils.AscB(CChar(Mid(DoorBankrt_Addr, 1, 1))))
            tmpDBConnection = DAL.Common.GetNewConnection
            tmpDBConnection.Open()
            ' Door 1 reads the last character, door 2 the one before it, and so on. For example,
            ' 00000010 sets ShuntOnly to 1 for door 2 only.
            ShuntBit = 8
            For i As Integer = 1 To Doors
                ' Door i's timezone number sits at byte i + 1 because byte 1 is the bitmask, and
                ' it is resolved with the same 0 / 255 / CASE rule as inputs.
                With DAL.Common.GetNewCommand("UPDATE Door SET TimeZone_ID = " & _
                                  If(Utils.AscB(CChar(Mid(DoorBankrt_Addr, i + 1, 1))) = 0, "'846E966E-0000-0000-0000-0000846E966E'", _
                                  If(Utils.AscB(CChar(Mid(DoorBankrt_Addr, i + 1, 1))) = 255, "'846E966E-2400-2400-2400-2400846E966E'", _
                                  "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                  " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " & _
                                  "ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                                  ", ShuntOnly = @ShuntOnly WHERE Panel_ID = @Panel_ID AND Number = @Number", tmpDBConnection)
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(Utils.AscB(CChar(Mid(DoorBankrt_Addr, i + 1, 1))))))
                    ' The bit character is converted to the integer 0 or 1 for the ShuntOnly
                    ' column.
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@ShuntOnly", DbDataType.Int, 4, CInt(Mid(ShuntModes, ShuntBit, 1))))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                    .ExecuteNonQuery()
                End With
                ' Moves to the next bit to the left for the next door, in step with i.
                ShuntBit = ShuntBit - 1
            Next
            tmpDBConnection.Close()
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Schedule Assignment")
        Else
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' This recovers the Schedule Assignments and timezone on/off modes of the readers of a panel 
    ''' using the ‘Input-to-Eprom’ command and updates table ‘Reader’.
    ''' </summary>
    ''' <param name="Panel_ID">The Panel's ID. Used in database update</param>
    ''' <param name="Site_ID">The Site_ID affected by the disaster message.</param>
    ''' <param name="SerialNumber">Panel’s Serial Number.</param>
    ''' <param name="Readers">Number of Readers of the corresponding Panel </param>
    ''' <param name="Default_TimeZone_ID">Timezone used when the timezone number is not found.</param>
    ''' <remarks>This message is sent as a result of disaster recovery command 0x00.</remarks>
    Private Shared Sub DRScheduleAssignmentReaders(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Default_TimeZone_ID As Guid)
        Dim ReaderBankrt_Addr As String = Nothing
        Dim StartofDay_Addr As String = Nothing
        Dim PresentValues_Addr As String = Nothing

        Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        ' Reads eight timezone bytes from 4656 and sixteen mode bytes from 4608. Bytes 1 to 8 of
        ' the mode block are the on-modes and bytes 9 to 16 the off-modes for readers 1 to 8, and
        ' both polls must succeed.
        If Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 4656, 8, 0, ReaderBankrt_Addr) = True And Status.PollEpromStatus(SerialNumber, PresentValues_Addr, 4608, 16, 0, StartofDay_Addr) = True Then
            Dim tmpDBConnection As DbConnection = DAL.Common.GetNewConnection
            tmpDBConnection.Open()
            For i As Integer = 1 To Readers
                ' Reader i's timezone byte is resolved with the same 0 / 255 / CASE rule, and both
                ' modes are written in the same statement.
                With DAL.Common.GetNewCommand("UPDATE Reader SET TimeZone_ID = " & _
                                  If(Utils.AscB(CChar(Mid(ReaderBankrt_Addr, i, 1))) = 0, "'846E966E-0000-0000-0000-0000846E966E'", _
                                  If(Utils.AscB(CChar(Mid(ReaderBankrt_Addr, i, 1))) = 255, "'846E966E-2400-2400-2400-2400846E966E'", _
                                  "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                  " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " & _
                                  "ELSE  @Default_TimeZone_ID END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) & _
                                  ", TimeZoneOnMode = @OnMode, TimeZoneOffMode = @OffMode WHERE Panel_ID = @Panel_ID AND Number = @Number", tmpDBConnection)
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(Utils.AscB(CChar(Mid(ReaderBankrt_Addr, i, 1))))))
                    ' Stored modes are the panel byte minus 1: byte 1 stores 0 and byte 3 stores
                    ' 2; a zero byte stores -1.
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@OnMode", DbDataType.Int, 4, Utils.AscB(CChar(Mid(StartofDay_Addr, i, 1))) - 1))
                    ' Reader i's off-mode byte is at i + 8, e.g. reader 2 at byte 10, and is
                    ' stored with the same minus-one rule.
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@OffMode", DbDataType.Int, 4, Utils.AscB(CChar(Mid(StartofDay_Addr, i + 8, 1))) - 1))
                    .Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                    .ExecuteNonQuery()
                End With
            Next
            tmpDBConnection.Close()
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        Else
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        End If
    End Sub

#End Region

#End Region

#End Region

End Class
