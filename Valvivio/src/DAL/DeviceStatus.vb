' Loads, caches and saves device status rows, and flags devices for resync. A shared data adapter,
' built once in the shared constructor, has a parameterised select, stored-procedure insert and
' update, and a delete keyed on the original Device_ID; Save passes it to Common.Save inside the
' caller's transaction. Populate reads one device into a cloned scratch table and merges it into
' ds.Tables("DeviceStatus") under a lock, and GetStatus calls Populate before searching that
' table. The Mark... methods skip the cache and run UPDATE statements on the caller's transaction,
' setting Dirty = 1 for devices reached through doors, door groups, sites, credentials, people,
' groups, person types or holidays.
Imports Valvivio.Enums

Namespace DAL
    Class DeviceStatus
        ''' <summary>
        ''' Shared by every caller for the life of the process; only Save uses it, so its commands
        ''' must match the columns of the DeviceStatus table.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "DeviceStatus"
        ''' <summary>
        ''' Schema-only table created in the shared constructor; Populate checks its column count
        ''' and retries FillSchema when it is empty.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' The shared constructor runs once, before the first use of any shared member, so the
        ''' adapter and table exist before Populate, GetStatus or Save run.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateDeviceStatusDataAdapter()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateDeviceStatusDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()

            Dim CmdSelect As DbCommand = GetNewCommand()
            Dim CmdInsert As DbCommand = GetNewCommand()
            Dim CmdUpdate As DbCommand = GetNewCommand()
            Dim CmdDelete As DbCommand = GetNewCommand()

            ' CmdSelect
            CmdSelect.CommandText = "SELECT * FROM DeviceStatus WHERE Device_ID = @Device_ID"
            ' The select filters on a single device; its parameter is bound to the current version
            ' of the Device_ID column.
            CmdSelect.Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.SelectCommand = CmdSelect

            ' CmdInsert
            CmdInsert.CommandText = "InsertDeviceStatus"
            ' Insert runs the InsertDeviceStatus stored procedure on its own connection from
            ' GetNewConnection, with one parameter per column, each bound to the row's current
            ' values.
            CmdInsert.CommandType = CommandType.StoredProcedure
            CmdInsert.Connection = GetNewConnection()
            CmdInsert.Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@TroubleStatus", DbDataType.Int, 4, "TroubleStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@ArmedStatus", DbDataType.Int, 4, "ArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@ArmedStatusReason", DbDataType.Int, 4, "ArmedStatusReason", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@DefaultArmedStatus", DbDataType.Int, 4, "DefaultArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, "ArmedStatusUpdateOn", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@ArmedStatusUpdateBy", DbDataType.UniqueIdentifier, 16, "ArmedStatusUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@BatteryStatus", DbDataType.Int, 4, "BatteryStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@BatteryVoltage", DbDataType.Int, 4, "BatteryVoltage", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@SignalStrength", DbDataType.Int, 4, "SignalStrength", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@LockDownStatus", DbDataType.Int, 4, "LockDownStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@NetworkStatus", DbDataType.Int, 4, "NetworkStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@CommsErrorCount", DbDataType.Int, 4, "CommsErrorCount", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@LastPolled", DbDataType.DateTime, 8, "LastPolled", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@TimedUnlock", DbDataType.DateTime, 8, "TimedUnlock", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@Dirty", DbDataType.Bit, 1, "Dirty", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@InService", DbDataType.Bit, 1, "InService", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@MUExpectedSyncTime", DbDataType.DateTime, 8, "MUExpectedSyncTime", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdInsert.Parameters.Add(CreateParameter("@SignalStrengthDecibels", DbDataType.Int, 4, "SignalStrengthDecibels", DataRowVersion.Current, False, ParameterDirection.Input))
            da.InsertCommand = CmdInsert

            ' CmdUpdate
            CmdUpdate.CommandText = "UpdateDeviceStatus"
            ' Update runs the UpdateDeviceStatus stored procedure. Unlike the insert, it binds no
            ' InService or MUExpectedSyncTime parameter, so those columns are not sent on update.
            CmdUpdate.CommandType = CommandType.StoredProcedure
            CmdUpdate.Connection = GetNewConnection()
            CmdUpdate.Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@TroubleStatus", DbDataType.Int, 4, "TroubleStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@ArmedStatus", DbDataType.Int, 4, "ArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@ArmedStatusReason", DbDataType.Int, 4, "ArmedStatusReason", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@DefaultArmedStatus", DbDataType.Int, 4, "DefaultArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, "ArmedStatusUpdateOn", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@ArmedStatusUpdateBy", DbDataType.UniqueIdentifier, 16, "ArmedStatusUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@BatteryStatus", DbDataType.Int, 4, "BatteryStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@BatteryVoltage", DbDataType.Int, 4, "BatteryVoltage", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@SignalStrength", DbDataType.Int, 4, "SignalStrength", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@LockDownStatus", DbDataType.Int, 4, "LockDownStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@NetworkStatus", DbDataType.Int, 4, "NetworkStatus", DataRowVersion.Current, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@CommsErrorCount", DbDataType.Int, 4, "CommsErrorCount", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@LastPolled", DbDataType.DateTime, 8, "LastPolled", DataRowVersion.Current, True, ParameterDirection.Input))
            ' Bound to the Original row version so the procedure can find the stored row even if
            ' Device_ID changed in memory. Example: a row loaded with ID A and edited to B sends
            ' @Device_ID = B and @Original_Device_ID = A.
            CmdUpdate.Parameters.Add(CreateParameter("@Original_Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@TimedUnlock", DbDataType.DateTime, 8, "TimedUnlock", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@Dirty", DbDataType.Bit, 1, "Dirty", DataRowVersion.Current, True, ParameterDirection.Input))
            CmdUpdate.Parameters.Add(CreateParameter("@SignalStrengthDecibels", DbDataType.Int, 4, "SignalStrengthDecibels", DataRowVersion.Current, False, ParameterDirection.Input))
            da.UpdateCommand = CmdUpdate

            ' CmdDelete
            CmdDelete.CommandText = "DELETE FROM DeviceStatus WHERE Device_ID = @Original_Device_ID"
            CmdDelete.Connection = GetNewConnection()
            ' Deleted DataRows have no Current version, so the key must be read from the Original
            ' version or the delete could not bind its parameter.
            CmdDelete.Parameters.Add(CreateParameter("@Original_Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            da.DeleteCommand = CmdDelete

            Return da
        End Function

        Public Shared Sub Populate(ByVal deviceID As Guid)
            ' CanConnect is a process-wide flag. Once a failure has set it to False, Populate
            ' returns at once, and GetStatus then searches only the rows already cached.
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return 'if we have already tried and cannot connect then don't bother trying to populate the table because it's extremely slow to fail
            Else

                ' An empty column collection means the schema was never loaded. If FillSchema
                ' reports failure, nothing is fetched, so Fill never runs against a table with no
                ' columns.
                If table.Columns.Count = 0 Then
                    If Not FillSchema(table) Then Return
                End If

                ' The clone has the shared table's schema but no rows, so the query fills it
                ' outside the lock and the shared table is touched only during the merge.
                Dim tmpTable As DataTable = ds.Tables(tableName).Clone()

                Using connection As DbConnection = GetNewConnection()
                    Using command As DbCommand = GetNewCommand("SELECT * FROM DeviceStatus WHERE Device_ID = @Device_ID", connection)
                        command.Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                        command.Parameters("@Device_ID").Value = deviceID

                        Using da As DbDataAdapter = GetNewDataAdapter(command)
                            Try
                                ' The connection is opened inside the Try so that open failures
                                ' are logged and turn off later attempts, the same as fill
                                ' failures.
                                connection.Open()
                                da.Fill(tmpTable)
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                ' Any failure marks the database unreachable for all later
                                ' Populate calls. The method then returns without merging, leaving
                                ' the cached rows unchanged.
                                DbExtensions.DatabaseState.CanConnect = False
                                Return 'Ignore
                            End Try
                        End Using
                    End Using 'command
                End Using 'connection

                ' GetStatus locks on the same table object, so a search never runs while a merge
                ' is changing the rows.
                SyncLock ds.Tables(tableName)
                    ' With preserveChanges False, incoming values replace the current values of
                    ' matching rows, which drops unsaved local edits to this device's row. Rows
                    ' without a match are added.
                    ds.Tables(tableName).Merge(tmpTable, False)
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Get the status of an device
        ''' </summary>
        ''' <returns>DataRow or Nothing if not found</returns>
        Public Shared Function GetStatus(ByVal deviceID As Guid) As DataRow
            ' Refreshes the device from the database on every call, so a found row reflects the
            ' stored values unless connecting has already failed.
            Populate(deviceID)

            SyncLock ds.Tables(tableName)
                ' The RowState test must come before the Device_ID read: reading a field of a
                ' deleted row throws, and AndAlso skips the read for those rows.
                Dim rows = From dr As DataRow In ds.Tables(tableName) Where dr.RowState <> DataRowState.Deleted AndAlso DirectCast(dr("Device_ID"), Guid) = deviceID
                ' The row returned belongs to the shared table itself, not a copy, so callers edit
                ' cached data after the lock is released.
                If rows.Count > 0 Then
                    'Found
                    Return rows(0)
                End If
            End SyncLock
            'Not Found
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets the non-nullable columns to defaults: the status integers to 0, NetworkStatus to
        ''' NotAvailable and MUExpectedSyncTime to a fixed DateTime. BatteryVoltage,
        ''' SignalStrengthDecibels, CommsErrorCount, LastPolled, TimedUnlock and the
        ''' ArmedStatusUpdate columns are left for the caller to set.
        ''' </summary>
        Public Shared Function Create(ByVal deviceID As Guid) As DataRow
            Dim row As DataRow = CreateRow(tableName, "Device_ID", deviceID)  'Only setting the Device GUID
            row.Item("Status") = 0
            row.Item("TroubleStatus") = 0
            row.Item("ArmedStatus") = 0
            row.Item("ArmedStatusReason") = 0
            row.Item("DefaultArmedStatus") = 0
            row.Item("BatteryStatus") = 0
            row.Item("SignalStrength") = 0
            row.Item("LockDownStatus") = 0
            row.Item("NetworkStatus") = NetworkStatus.NotAvailable
            row.Item("Dirty") = 0
            row.Item("InService") = 0
            row.Item("MUExpectedSyncTime") = New DateTime(2000, 1, 1)
            Return row
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            ' Only detached rows are attached. Rows.Add throws for a row that already belongs to a
            ' table, so this check makes repeat calls harmless.
            If row.RowState = DataRowState.Detached Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' The shared adapter turns the row's state into the matching insert, update or delete. The
        ''' transaction lets this write commit or roll back with the caller's other work.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        ''' <summary>
        ''' Marks every non-deleted door in the group. The command runs on the transaction's own
        ''' connection, and Transaction is set because a command on a connection with an open local
        ''' transaction must be enlisted in it.
        ''' </summary>
        Public Shared Sub MarkDoorGroupDoorsDirty(ByVal DG As Global.Valvivio.DoorGroup, transaction As DbTransaction)
            Using comm As DbCommand = transaction.Connection.CreateCommand
                comm.Transaction = transaction
                comm.CommandText = "UPDATE DeviceStatus SET Dirty = 1 FROM DeviceStatus INNER JOIN EPlexDoor ON EPlexDoor.ID = DeviceStatus.Device_ID WHERE EPlexDoor.DoorGroup_ID = @DoorGroup_ID AND EPlexDoor.Deleted = 0 "
                comm.Parameters.Add(CreateParameterWithValue("@DoorGroup_ID", Enums.DbDataType.UniqueIdentifier, 16, DG.ID))

                comm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Marks one door by its ID. Unlike the group and site variants, this query has no Deleted
        ''' filter.
        ''' </summary>
        Public Shared Sub MarkEPlexDoorDirty(ByVal EPD As Global.Valvivio.EPlexDoor, transaction As DbTransaction)
            Using comm As DbCommand = transaction.Connection.CreateCommand
                comm.Transaction = transaction
                comm.CommandText = "UPDATE DeviceStatus SET Dirty = 1 WHERE Device_ID = @EPlexDoor_ID"
                comm.Parameters.Add(CreateParameterWithValue("@EPlexDoor_ID", Enums.DbDataType.UniqueIdentifier, 16, EPD.ID))

                comm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Covers the whole site by going from door to door group, then filtering on the group's
        ''' Site_ID. Deleted doors are skipped.
        ''' </summary>
        Public Shared Sub MarkEPlexDoorsDirty(ByVal site As Global.Valvivio.Site, transaction As DbTransaction)
            Using comm As DbCommand = transaction.Connection.CreateCommand
                comm.Transaction = transaction
                comm.CommandText = "UPDATE DeviceStatus SET Dirty = 1 FROM DeviceStatus INNER JOIN EPlexDoor ON EPlexDoor.ID = DeviceStatus.Device_ID INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID WHERE DoorGroup.Site_ID = @Site_ID AND EPlexDoor.Deleted = 0 "
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, site.ID))

                comm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Builds one batch: create a temp table, insert each ID, run the update, drop the table.
        ''' Two IDs give CREATE, two INSERTs, UPDATE and DROP. An empty list returns before any SQL
        ''' runs. A temp table lasts only for its session, so all steps must share this connection.
        ''' </summary>
        Public Shared Sub MarkEPlexDoorDirty(ByVal transaction As DbTransaction, ByVal credentialIDs As List(Of Guid))
            If credentialIDs.Count = 0 Then Exit Sub
            Dim sql As String = "CREATE TABLE #credentialIDs([ID] [uniqueidentifier] NOT NULL); "

            'Add each ID to the temp table
            For Each id As Guid In credentialIDs
                ' Guid.ToString gives the hyphenated form, and the quoted literal is converted to
                ' uniqueidentifier when the insert runs.
                sql &= String.Format("INSERT INTO #credentialIDs (id) VALUES('{0}'); ", id.ToString)
            Next

            'Get all credentials, which have an EPLex group in their Group Set, then check if the time zone is different. If yes, mark the row as dirty.
            sql &= "UPDATE DeviceStatus " & _
            "SET Dirty = 1 " & _
            "FROM #credentialIDs " & _
            "INNER JOIN CredentialSiteGroups ON #credentialIDs.ID = CredentialSiteGroups.Credential_ID " & _
            "INNER JOIN EPlexGroupAccessLevel ON CredentialSiteGroups.Group_ID = EPlexGroupAccessLevel.Group_ID " & _
            "INNER JOIN DeviceStatus ON EPlexGroupAccessLevel.EPlexDoor_ID = DeviceStatus.Device_ID  " & _
            "INNER JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID " & _
            "INNER JOIN PersonCredentials ON CredentialSiteGroups.Credential_ID = PersonCredentials.Credential_ID " & _
            "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " & _
            "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID " & _
            "WHERE [Group].IsEPlex = 1 " & _
            "AND PersonType.EPlexPersonType > -1 " & _
            "AND EPlexGroupAccessLevel.TimeZone_ID != @TimeZone_ID; "

            ' Dropping the temp table lets a later call on the same connection run CREATE TABLE
            ' #credentialIDs again without a name clash.
            sql &= "DROP TABLE #credentialIDs; "

            Using comm As DbCommand = GetNewCommand(sql, transaction.Connection, 0)
                ' The time zone value comes from TimeZone.NATimeZoneID; it is the only real
                ' parameter, since the IDs are written into the SQL text.
                comm.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))
                comm.Transaction = transaction
                comm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Same temp-table batch as the credential version, but keyed on person IDs. The join
        ''' starts from CredentialSettingsBySite and matches site groups on both credential and
        ''' site, so only credentials with settings at that site count.
        ''' </summary>
        Public Shared Sub MarkEPlexDoorDirtyByPeople(ByVal transaction As DbTransaction, ByVal person_IDs As List(Of Guid))
            If person_IDs.Count = 0 Then Exit Sub
            Dim sql As String = "CREATE TABLE #personIDs([ID] [uniqueidentifier] NOT NULL); "

            For Each p_id As Guid In person_IDs
                sql &= String.Format("INSERT INTO #personIDs (id) VALUES('{0}'); ", p_id.ToString)
            Next


            Using comm As DbCommand = transaction.Connection.CreateCommand

                comm.Transaction = transaction
                sql &= "UPDATE DeviceStatus " & _
                    "SET Dirty = 1 " & _
                    "FROM CredentialSettingsBySite CSBS " & _
                    "INNER JOIN CredentialSiteGroups csg ON csg.Credential_ID = CSBS.Credential_ID AND csg.Site_ID = CSBS.Site_ID " & _
                    "INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                    "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
                    "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                    "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = csg.Credential_ID " & _
                    "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                    "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                    "INNER JOIN #personIDs ON #personIDs.ID = p.ID " & _
                    "WHERE grp.IsEPlex = 1 " & _
                    "AND pt.EPlexPersonType > -1; "

                sql &= "DROP TABLE #personIDs; "

                comm.CommandText = sql

                ' Access levels whose TimeZone_ID equals this fixed GUID are excluded from the
                ' update.
                comm.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))

                ' A CommandTimeout of 0 lets the command run without a time limit, so the batch is
                ' not cut off on large ID lists.
                comm.CommandTimeout = 0
                comm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Marks devices for the listed groups at one site. There is no empty-list guard; with no
        ''' IDs the temp table stays empty and the update matches no rows. The site must not be
        ''' Nothing, because site.ID is read.
        ''' </summary>
        Public Shared Sub MarkEPlexDoorDirty(ByVal transaction As DbTransaction, ByVal GroupIDs As List(Of Guid), ByVal site As Global.Valvivio.Site)
            Using comm As DbCommand = transaction.Connection.CreateCommand()

                comm.Transaction = transaction
                comm.CommandTimeout = 0
                Dim sql As String = "CREATE TABLE #groupIDs([ID] [uniqueidentifier] NOT NULL); "

                For Each g_id As Guid In GroupIDs
                    sql &= String.Format("INSERT INTO #groupIDs (id) VALUES('{0}'); ", g_id.ToString)
                Next

                ' Only access levels at @Site_ID, for groups flagged IsEPlex and with a time zone
                ' other than the fixed excluded GUID, mark their door.
                sql &= "UPDATE DeviceStatus " & _
                        "SET Dirty = 1 " & _
                        "FROM EPlexGroupAccessLevel EGAL " & _
                        "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
                        "INNER JOIN #groupIDs grps ON grps.ID = EGAL.Group_ID " & _
                        "INNER JOIN [Group] grp ON grp.ID = grps.ID " & _
                        "WHERE EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                        "AND grp.IsEPlex = 1 " & _
                        "AND EGAL.Site_ID = @Site_ID; "

                sql &= "DROP TABLE #groupIDs; "

                comm.CommandText = sql
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, site.ID))
                comm.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
                comm.ExecuteNonQuery()

            End Using
        End Sub

        Public Shared Sub MarkEPlexDoorDirty(ByVal transaction As DbTransaction, ByVal grps As List(Of Global.Valvivio.Group), Optional ByVal site As Global.Valvivio.Site = Nothing)
            If grps.Count = 0 Then Exit Sub

            Using comm As DbCommand = transaction.Connection.CreateCommand()
                comm.Transaction = transaction

                'Update only if the timezone has changed
                Dim sql As String = "UPDATE DeviceStatus " & _
                        "SET Dirty = 1 " & _
                        "FROM EPlexGroupAccessLevel EGAL " & _
                        "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
                        "INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID " & _
                        "WHERE EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                        "AND grp.IsEPlex = 1 " & _
                        "AND EGAL.Group_ID IN ({0}) "

                Dim sTemp As String = String.Empty
                Dim idx As Integer = 0
                For Each grp As Global.Valvivio.Group In grps
                    idx = idx + 1
                    comm.Parameters.Add(CreateParameterWithValue(String.Format("@Group_ID{0}", idx), Enums.DbDataType.UniqueIdentifier, 16, grp.ID))
                    sTemp &= String.Format(" @Group_ID{0},", idx)
                Next
                sTemp = sTemp.Remove(sTemp.Length - 1, 1)
                ' The site filter is optional. When it is given, the clause is appended after the
                ' IN ({0}) placeholder and before formatting, so the placeholder still resolves.
                If site IsNot Nothing Then
                    sql &= " AND EGAL.Site_ID = @Site_ID "
                    comm.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, site.ID))
                End If

                ' The sql string holds only the {0} placeholder, so formatting inserts the
                ' parameter list and leaves everything else unchanged.
                comm.CommandText = String.Format(sql, sTemp)
                comm.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
                comm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Finds doors whose user list in the vMUENTDoorUserList view holds a user type mapped to
        ''' one of the given person types, joining door Number to DoorID. The GROUP BY gives one row
        ''' per door.
        ''' </summary>
        Public Shared Sub MarkEPlexDoorsDirty(ByVal transaction As DbTransaction, ByVal pTypes As List(Of Global.Valvivio.PersonType))
            If pTypes.Count = 0 Then Exit Sub

            Using comm As DbCommand = transaction.Connection.CreateCommand()
                comm.Transaction = transaction

                Dim sql As String = "UPDATE DeviceStatus " & _
                        "SET Dirty = 1 " & _
                        "WHERE Device_ID IN ( " & _
                            "Select ED.ID " & _
                            "FROM EPlexDoor ED " & _
                            "INNER JOIN vMUENTDoorUserList VUsers ON VUsers.DoorID = ED.Number " & _
                            "INNER JOIN PersonType PT ON PT.EPlexPersonType = VUsers.UserTypeID " & _
                            "WHERE ED.Deleted = 0 " & _
                            "AND PT.ID IN ({0}) " & _
                            "GROUP BY ED.ID " & _
                        ")"

                Dim sTemp As String = String.Empty
                Dim idx As Integer = 0
                For Each pt As Global.Valvivio.PersonType In pTypes
                    idx = idx + 1
                    comm.Parameters.Add(CreateParameterWithValue(String.Format("@Person_Type{0}", idx), Enums.DbDataType.UniqueIdentifier, 16, pt.ID))
                    sTemp &= String.Format(" @Person_Type{0},", idx)
                Next
                ' Drops the trailing comma from the parameter list; the Count guard above ensures
                ' the string is not empty here.
                sTemp = sTemp.Remove(sTemp.Length - 1, 1)

                comm.CommandText = String.Format(sql, sTemp)

                comm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Marks non-deleted doors at every site whose holiday settings include a listed holiday
        ''' with IncludeInEPlex = 1, going from door to door group to site holidays.
        ''' </summary>
        Public Shared Sub MarkEPlexDoorsDirty(ByVal transaction As DbTransaction, ByVal MHs As List(Of MasterHoliday))
            If MHs.Count = 0 Then Exit Sub

            Using comm As DbCommand = transaction.Connection.CreateCommand()
                comm.Transaction = transaction

                Dim sql As String = "UPDATE DeviceStatus " & _
                        "SET Dirty = 1 " & _
                        "FROM DeviceStatus " & _
                        "INNER JOIN EPlexDoor ON EPlexDoor.ID = DeviceStatus.Device_ID " & _
                        "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                        "INNER JOIN SiteHolidays SH ON SH.Site_ID = DoorGroup.Site_ID " & _
                        "WHERE EPlexDoor.Deleted = 0 " & _
                        "AND SH.IncludeInEPlex = 1 " & _
                        "AND SH.Holiday_ID IN ({0}) "

                Dim sTemp As String = String.Empty
                Dim idx As Integer = 0
                For Each mh As MasterHoliday In MHs
                    idx = idx + 1
                    comm.Parameters.Add(CreateParameterWithValue(String.Format("@Holiday_ID{0}", idx), Enums.DbDataType.UniqueIdentifier, 16, mh.ID))
                    sTemp &= String.Format(" @Holiday_ID{0},", idx)
                Next
                ' Same trailing-comma trim as the other IN-list builders; it relies on the
                ' empty-list guard at the top of the method.
                sTemp = sTemp.Remove(sTemp.Length - 1, 1)

                comm.CommandText = String.Format(sql, sTemp)

                comm.ExecuteNonQuery()
            End Using
        End Sub

    End Class
End Namespace
