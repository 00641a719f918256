' Keeps the ElevatorGroupAccessLevel table of the shared dataset Common.ds in step with the
' database, keyed by floor and group and scoped by site. A shared adapter, built once by the
' shared constructor, reads a site's rows for active groups only. Populate merges those rows into
' Common.ds after pruning cached rows whose floor has no access level left in the database, and
' can keep pending local edits and deletions on top of the rows just read. Save writes pending
' rows through stored procedures and a RowVersion-checked delete, while AddFloors, RemoveFloors
' and the DeleteBy routines run direct SQL inside the caller's transaction. Change notifications
' from the table field surface as two shared events.
Namespace DAL
''' <summary>
''' Every member is Shared, so all callers share one adapter, one table reference and one pair of
''' events.
''' </summary>
Friend Class ElevatorGroupAccessLevel

    Private Shared theAdapter As System.Data.Common.DbDataAdapter
    Private Shared tableName As String = "ElevatorGroupAccessLevel"
    ''' <summary>
    ''' Created with its schema at type initialisation; GetElevatorGroupAccessLevels reads rows from
    ''' it, and its change notifications drive the two events below.
    ''' </summary>
    Private Shared table As DataTable

    ''' <summary>
    ''' Removed is raised for every Delete action seen by Row_Changed, while Added is raised only
    ''' for Add actions on rows that already carry an Original version.
    ''' </summary>
    Public Shared Event ElevatorGroupAccessLevelRemoved(row As DataRow)
    Public Shared Event ElevatorGroupAccessLevelAdded(row As DataRow)

    ''' <summary>
    ''' Runs once before first use of the class. RowDeleted is routed to the same handler as
    ''' RowChanged, so both notifications go through the single Action switch in Row_Changed.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateElevatorGroupAccessLevelDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
    End Sub

    ''' <summary>
    ''' Builds a complete adapter; Save creates a new one on each call so it never shares commands
    ''' with the fill adapter. Every parameter is bound to a column of the same name, so the adapter
    ''' fills values from each row it processes.
    ''' </summary>
    Private Shared Function CreateElevatorGroupAccessLevelDataAdapter() As System.Data.Common.DbDataAdapter

        Dim adapter As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter
        Dim selectCommand As System.Data.Common.DbCommand = Common.GetNewCommand
        Dim insertCommand As System.Data.Common.DbCommand = Common.GetNewCommand
        Dim updateCommand As System.Data.Common.DbCommand = Common.GetNewCommand
        Dim deleteCommand As System.Data.Common.DbCommand = Common.GetNewCommand

        ' The join on Active = 1 means rows for inactive groups are never read into the cache,
        ' even though they still exist in the table.
        selectCommand.CommandText = "SELECT egal.* " &
                                    "FROM   [ElevatorGroupAccessLevel] egal " &
                                    "       JOIN [Group] eg ON egal.[Group_ID] = eg.[ID] AND eg.[Active] = 1 " &
                                    "WHERE  egal.[Site_ID] = @Site_ID"
        selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        ' Only the select command is given a connection here; the insert, update and delete
        ' commands are left without one.
        selectCommand.Connection = Common.GetNewConnection
        adapter.SelectCommand = selectCommand

        ' Insert sends every writable column from the Current version, including LastUpdate and
        ' LastUpdateBy, so the caller must set them on the row first.
        insertCommand.CommandText = "InsertElevatorGroupAccessLevel"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Floor_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Group_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Destination_Front", Valvivio.Enums.DbDataType.Bit, 1, "Destination_Front", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Destination_Rear", Valvivio.Enums.DbDataType.Bit, 1, "Destination_Rear", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateElevatorGroupAccessLevel"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Destination_Front", Valvivio.Enums.DbDataType.Bit, 1, "Destination_Front", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Destination_Rear", Valvivio.Enums.DbDataType.Bit, 1, "Destination_Rear", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Floor_ID and Group_ID come from the Original version, together with the Original
        ' RowVersion, so they identify the stored record; TimeZone, destinations, security level
        ' and last-update columns from Current are the values written.
        updateCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Floor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Group_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' Matching on the Original RowVersion as well as both key columns means a row changed by
        ' another writer since it was read matches no record and is not deleted.
        deleteCommand.CommandText = "DELETE FROM ElevatorGroupAccessLevel WHERE Floor_ID = @Floor_ID AND Group_ID = @Group_ID AND [RowVersion] = @RowVersion"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Floor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Group_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter

    End Function

    ''' <summary>
    ''' Populate opens two connections in sequence: the first finds which floors still have access
    ''' levels, the second reads the full rows. Either open failure logs, sets CanConnect to False
    ''' so later calls return at once, and leaves Common.ds unmerged.
    ''' </summary>
    Public Shared Sub Populate(site As Valvivio.Site, preserveChanges As Boolean, Optional floors As FloorList = Nothing)

        If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

        ' A table still without columns gets one more schema attempt, and if that fails Populate
        ' does nothing.
        If Not table.Columns.Count > 0 AndAlso Not Common.FillSchema(table) Then Exit Sub

        ' Clone copies only the structure, including the primary key, which the two-value
        ' Rows.Find further down relies on.
        Dim dtEGAL As DataTable = Common.ds.Tables(tableName).Clone
        ' One Floor_ID per floor that still has at least one access level for an active group in
        ' this site; the primary key makes the Find in the pruning loop a key lookup.
        Dim dtFloors As New DataTable("FloorsToKeep")
        dtFloors.Columns.Add("Floor_ID", GetType(System.Guid))
        dtFloors.PrimaryKey = {dtFloors.Columns("Floor_ID")}

        Using conn As System.Data.Common.DbConnection = Common.GetNewConnection
            Try
                conn.Open()
            Catch ex As Exception
                ' If the server is down, turn off further calls
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' GROUP BY yields each floor once, which the primary key on dtFloors requires.
            Using command As System.Data.Common.DbCommand = Common.GetNewCommand("SELECT egal.[Floor_ID] " &
                                                                      "FROM   [ElevatorGroupAccessLevel] egal " &
                                                                      "       JOIN [Group] eg ON egal.[Group_ID] = eg.[ID] AND eg.[Active] = 1 " &
                                                                      "WHERE  egal.[Site_ID] = @Site_ID " &
                                                                      "GROUP BY egal.[Floor_ID]", conn)

                command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", site.ID))
                Using adapter As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(command)
                    adapter.Fill(dtFloors)
                End Using
            End Using
        End Using

        ' Pruning runs under a lock on the dataset table. Cached, non-deleted rows for this site
        ' are checked in parallel, and the shared list is locked because List is not thread-safe.
        ' Example: the cache holds rows for floors F1 and F2, but the database now has rows only
        ' for F1, so every F2 row is collected.
        SyncLock Common.ds.Tables("ElevatorGroupAccessLevel")
            Dim floorsToRemove As EnumerableRowCollection(Of DataRow) = Common.ds.Tables("ElevatorGroupAccessLevel").AsEnumerable().Where(Function(egalRow As DataRow) egalRow.RowState <> DataRowState.Deleted AndAlso Object.Equals(egalRow("Site_ID"), site.ID))
            Dim orphanedFloors As New List(Of DataRow)
            Parallel.ForEach(floorsToRemove, Sub(row As DataRow)
                                                 If dtFloors.Rows.Find(row("Floor_ID")) Is Nothing Then
                                                     SyncLock orphanedFloors
                                                         orphanedFloors.Add(row)
                                                     End SyncLock
                                                 End If
                                             End Sub)
            ' Delete followed by AcceptChanges removes each collected row from the table outright,
            ' so Save finds no pending deletion to send for it.
            For r As Integer = orphanedFloors.Count - 1 To 0 Step -1
                orphanedFloors(r).Delete()
                orphanedFloors(r).AcceptChanges()
            Next
        End SyncLock

        dtFloors.Dispose()

        ' The lock serialises all use of the shared adapter. The connection is opened explicitly
        ' and closed in Finally, so it is released even when Fill throws. By the time an open
        ' fails here, the pruning above has already been applied.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = site.ID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ' If the server is down, turn off further calls
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(dtEGAL)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' GetChanges returns a separate table of copies of every pending row, or Nothing when
        ' there are none.
        Dim modifiedEGALs As DataTable = Common.ds.Tables("ElevatorGroupAccessLevel").GetChanges

        ' Added rows are skipped because they exist only locally. Deleted rows can only be read
        ' through their Original version, so that version supplies the key. Example: the local row
        ' F1/G1 has its TimeZone changed to TZ2 while the database still holds TZ1, so the fresh
        ' F1/G1 row receives TZ2 before the merge.
        If preserveChanges And modifiedEGALs IsNot Nothing Then
            Parallel.ForEach(modifiedEGALs.AsEnumerable, Sub(row As DataRow)
                                                             If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                                 Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                                                                 SyncLock dtEGAL
                                                                 Dim egalRow As DataRow = dtEGAL.Rows.Find(New Object() {row("Floor_ID", version), row("Group_ID", version)})
                                                                 If egalRow IsNot Nothing Then
                                                                     If row.RowState = DataRowState.Modified Then
                                                                         For c = 0 To row.ItemArray.Count - 1
                                                                             ' Columns are copied by position, which works
                                                                             ' because both tables come from the same schema;
                                                                             ' read-only columns keep the values just read from
                                                                             ' the database.
                                                                             If Not row.Table.Columns(c).ReadOnly Then egalRow(c) = row(c)
                                                                         Next
                                                                     Else
                                                                         ' The row was deleted, remove it
                                                                         dtEGAL.Rows.Remove(egalRow)
                                                                     End If
                                                                 End If
                                                                 End SyncLock
                                                             End If
                                                         End Sub)
        End If

        ' Merge matches rows on the primary key. With preserveChanges False, the values read from
        ' the database replace those of the matching cached rows, which is why local edits are
        ' carried onto dtEGAL beforehand. A locally deleted row whose match was removed from
        ' dtEGAL is left untouched.
        SyncLock Common.ds.Tables("ElevatorGroupAccessLevel")
            Common.ds.Tables("ElevatorGroupAccessLevel").Merge(dtEGAL, False)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Always repopulates with preserveChanges False, so unsaved edits on rows the database still
    ''' returns are overwritten. The result is a deferred query over the table field: each
    ''' enumeration filters again and builds new wrapper objects.
    ''' </summary>
    Public Shared Function GetElevatorGroupAccessLevels(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.ElevatorGroupAccessLevel)

        Populate(site, False)

        ' Returns an empty sequence when the table still has no schema after Populate, for example
        ' when the database could not be reached.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.ElevatorGroupAccessLevel)()

        Return table.Rows.Cast(Of Object)().[Select](Function(egalRow As Object) DirectCast(egalRow, DataRow)).Where(Function(egalRow As DataRow) egalRow.RowState <> DataRowState.Deleted AndAlso Object.Equals(egalRow("Site_ID"), site.ID)).[Select](Function(egalRow As DataRow) New Valvivio.ElevatorGroupAccessLevel(egalRow, site))

    End Function

    ''' <summary>
    ''' Actions other than Delete and Add, such as Change or Commit, raise nothing. A row just put
    ''' into the table with Rows.Add has no Original version yet, so it raises no Added event.
    ''' </summary>
    Private Shared Sub Row_Changed(sender As Object, e As System.Data.DataRowChangeEventArgs)

        Select Case e.Action
            Case DataRowAction.Delete
                RaiseEvent ElevatorGroupAccessLevelRemoved(e.Row)

            Case DataRowAction.Add
                If e.Row.HasVersion(DataRowVersion.Original) Then
                    RaiseEvent ElevatorGroupAccessLevelAdded(e.Row)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Returns a detached row with the dataset table's schema; Save or Add attaches it.
    ''' </summary>
    Public Shared Function Create() As DataRow

        Return Common.ds.Tables(tableName).NewRow

    End Function

    ''' <summary>
    ''' Only rows that are detached and have never been accepted are added to the dataset table, so
    ''' the adapter sees them as Added and sends them through the insert procedure. The adapter is
    ''' disposed after the call.
    ''' </summary>
    Public Shared Sub Save(rows() As DataRow, transaction As System.Data.Common.DbTransaction)

        For Each r As DataRow In rows
            If r.RowState = DataRowState.Detached AndAlso Not r.HasVersion(DataRowVersion.Original) Then Common.ds.Tables(tableName).Rows.Add(r)
        Next
        Using adapter As System.Data.Common.DataAdapter = CreateElevatorGroupAccessLevelDataAdapter()
            Common.Save(rows, adapter, transaction)
        End Using

    End Sub

    ''' <summary>
    ''' Inserts a row for every pairing of a floor in the bank with a group of the bank's site,
    ''' taking DefaultTimeZone_ID from the joined tables. The NOT EXISTS check skips pairs already
    ''' present, so repeating the call adds nothing new. Example: 3 floors and 2 groups with one
    ''' pair already stored give 5 inserts. Only the database changes, not Common.ds.
    ''' </summary>
    Friend Shared Sub AddFloors(transaction As System.Data.Common.DbTransaction, bankID As Guid, updatedByID As Guid)

        Using command As System.Data.Common.DbCommand = Common.GetNewCommand("INSERT INTO ElevatorGroupAccessLevel " &
                                                                  "(Site_ID, Floor_ID, Group_ID, TimeZone_ID, LastUpdate, LastUpdateBy) " &
                                                                  "SELECT b.Site_ID, Floor_ID, Group_ID, DefaultTimeZone_ID, GETDATE(), @LastUpdateBy FROM   Bank b " &
                                                                  "       JOIN SiteGroups sg ON b.Site_ID = sg.Site_ID " &
                                                                  "       JOIN [Site] s ON b.Site_ID = s.ID " &
                                                                  "       JOIN BankFloors bf ON b.ID = bf.Bank_ID " &
                                                                  "WHERE  b.ID = @ID " &
                                                                  "       AND NOT EXISTS (SELECT * FROM ElevatorGroupAccessLevel WHERE Floor_ID = bf.Floor_ID AND Group_ID = sg.Group_ID)", transaction.Connection)
            command.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", updatedByID))
            command.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", bankID))
            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' The inner query pairs each row with itself and tests whether its floor appears in
    ''' BankFloors. Every row of the site whose floor belongs to no bank is therefore deleted,
    ''' whatever its group. Only the database changes.
    ''' </summary>
    Friend Shared Sub RemoveFloors(transaction As System.Data.Common.DbTransaction, siteID As Guid)

        Using command As System.Data.Common.DbCommand = Common.GetNewCommand("DELETE FROM ElevatorGroupAccessLevel " &
                                                                  "FROM   ElevatorGroupAccessLevel egal " &
                                                                  "WHERE  Site_ID = @ID " &
                                                                  "       AND NOT EXISTS ( " &
                                                                  "           SELECT  * " &
                                                                  "           FROM    ElevatorGroupAccessLevel egal2 " &
                                                                  "                   JOIN BankFloors bf ON egal2.Floor_ID = bf.Floor_ID " &
                                                                  "                   WHERE   egal.Floor_ID = egal2.Floor_ID AND egal.Group_ID = egal2.Group_ID " &
                                                                  "       )", transaction.Connection)
            command.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Deleted rows can only be read through their Original version, so that version supplies their
    ''' Site_ID. Unchanged rows are left out, so only pending additions, edits and deletions for the
    ''' site reach the adapter.
    ''' </summary>
    Public Shared Sub Save(siteID As Guid, transaction As System.Data.Common.DbTransaction)

        Save((From r As DataRow In Common.ds.Tables(tableName) Where Object.Equals(If(r.RowState = DataRowState.Deleted, r("Site_ID", DataRowVersion.Original), r("Site_ID")), siteID) And Not r.RowState = DataRowState.Unchanged).ToArray, transaction)

    End Sub

    Public Shared Sub Add(row As DataRow)

        Common.AddRow(row, tableName)

    End Sub

    ''' <summary>
    ''' Turns rows on the given floors back into pending inserts, so the next Save sends them
    ''' through the insert procedure again. SetAdded requires an Unchanged row, so Modified rows are
    ''' accepted first. Deleted and Added rows are left as they are, and Return ends the lambda only
    ''' for that row. The lock serialises row-state changes, which the DataTable does not
    ''' synchronise by itself.
    ''' </summary>
    Public Shared Sub ResetModifiedRowsThatWereDeleted(floors As FloorList)

        Parallel.ForEach((From row In Common.ds.Tables(tableName).AsEnumerable
                          Join floor In floors On If(row.RowState = DataRowState.Deleted, row("Floor_ID", DataRowVersion.Original), row("Floor_ID")) Equals floor.ID
                          Select row).ToArray,
                         Sub(row As DataRow)
                             SyncLock Common.ds.Tables(tableName)
                             Select Case row.RowState
                                 Case DataRowState.Unchanged
                                     ' The row was deleted but the parent bank was changed back
                                     row.SetAdded()
                                 Case DataRowState.Modified
                                     ' The row was deleted but some group or floor setting changed - Probably not possible, but handle this contingency
                                     row.AcceptChanges()
                                     row.SetAdded()
                                 Case Else
                                     Return
                             End Select
                             End SyncLock
                         End Sub)

    End Sub

    ''' <summary>
    ''' Deleted rows are matched on their Original Floor_ID, so pending deletions on these floors
    ''' are accepted along with every other pending row state.
    ''' </summary>
    Public Shared Sub AcceptChanges(floors As FloorList)

        Common.AcceptChanges((From row In Common.ds.Tables(tableName).AsEnumerable
                              Join floor In floors On If(row.RowState = DataRowState.Deleted, row("Floor_ID", DataRowVersion.Original), row("Floor_ID")) Equals floor.ID
                              Select row).ToArray)

    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow)

        Common.AcceptChanges(rows)

    End Sub

    ''' <summary>
    ''' Covers every row of the site, including Unchanged ones, with Deleted rows matched on their
    ''' Original Site_ID.
    ''' </summary>
    Public Shared Sub AcceptChanges(siteID As Guid)

        Common.AcceptChanges((From r As DataRow In Common.ds.Tables(tableName) Where Object.Equals(If(r.RowState = DataRowState.Deleted, r("Site_ID", DataRowVersion.Original), r("Site_ID")), siteID)).ToArray)

    End Sub

    Public Shared Sub Delete(row As DataRow)

        Common.DeleteRow(row)

    End Sub

    ''' <summary>
    ''' Deletes by floor membership in the bank, across every site and group, and only in the
    ''' database inside the caller's transaction.
    ''' </summary>
    Public Shared Sub DeleteByBank(bankID As Guid, transaction As System.Data.Common.DbTransaction)

        Using command As System.Data.Common.DbCommand = Common.GetNewCommand("DELETE FROM ElevatorGroupAccessLevel " &
                                                                  "FROM   ElevatorGroupAccessLevel " &
                                                                  "       JOIN BankFloors ON ElevatorGroupAccessLevel.Floor_ID = BankFloors.Floor_ID " &
                                                                  "WHERE  BankFloors.Bank_ID = @Bank_ID", transaction.Connection)
            command.Parameters.Add(Common.CreateParameterWithValue("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", bankID))
            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Removes every access level of the site in the database only; cached rows in Common.ds are
    ''' left as they are.
    ''' </summary>
    Public Shared Sub DeleteBySite(siteID As Guid, transaction As System.Data.Common.DbTransaction)

        Using command As System.Data.Common.DbCommand = Common.GetNewCommand("DELETE FROM ElevatorGroupAccessLevel WHERE Site_ID = @Site_ID", transaction.Connection)
            command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Joins cached access-level rows to cached BankFloors rows, using the Original Floor_ID for
    ''' deleted rows. Rows whose floor has no BankFloors row for this bank in the cache do not count
    ''' toward the maximum.
    ''' </summary>
    Friend Shared Function GetMaxRowVersionByBank(bankID As Guid) As Long

        Dim maxRowVersion As Long

        maxRowVersion = Common.GetMaxRowVersion((From row In Common.ds.Tables(tableName).AsEnumerable
                                                 Join jRow In Common.ds.Tables("BankFloors").AsEnumerable On If(row.RowState = DataRowState.Deleted, row("Floor_ID", DataRowVersion.Original), row("Floor_ID")) Equals jRow("Floor_ID")
                                                 Where Object.Equals(jRow("Bank_ID"), bankID)
                                                 Select row))
        Return maxRowVersion

    End Function

    ''' <summary>
    ''' Unlike the bank variant, this passes only the column name and value, leaving Common to
    ''' select the rows for the site.
    ''' </summary>
    Friend Shared Function GetMaxRowVersionBySite(siteID As Guid) As Long

        Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)

    End Function

End Class

End Namespace
