' Data access for the BestGroupAccessLevel table, where each row links a door (BestDoor_ID) and a
' group (Group_ID) within a site and carries a time zone and a security level. The shared
' constructor builds one shared adapter and a schema-filled table, and routes that table's add and
' delete events to two shared events. Populate refreshes incrementally: it drops local rows whose
' door no longer has any server rows for the site, fetches only rows above the highest loaded
' RowVersion, reconciles them with pending local edits and merges them into the shared dataset.
' Save pushes pending rows inside the caller's transaction, and the AcceptChanges overloads commit
' local state afterwards. The delete helpers run set-based SQL directly, and the capacity
' functions call stored procedures that report locks pushed over the credential limit.
#Region " Imports "

Imports System.Data.Common
Imports System.Data.SqlClient

#End Region

Namespace DAL
''' <summary>
''' All members are Shared, so every caller shares the same adapter, table and events.
''' </summary>
Class BestGroupAccessLevel


#Region " Fields "

    ''' <summary>
    ''' Used only for Populate's incremental select; its SelectCommand owns a connection and
    ''' parameters shared by all callers, which is why Populate locks it.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter
    Private Shared tableName As String = "BestGroupAccessLevel"
    ''' <summary>
    ''' Built from the table schema in the shared constructor; GetBestGroupAccessLevels reads it and
    ''' its row events drive the public events.
    ''' </summary>
    Private Shared table As DataTable

#End Region


#Region " Create Data Adapter "

    ''' <summary>
    ''' The select is filtered by site and row version so only newer rows are fetched; insert and
    ''' update go through stored procedures, and delete uses inline SQL keyed on the pair
    ''' BestDoor_ID and Group_ID.
    ''' </summary>
    Private Shared Function CreateBestGroupAccessLevelDataAdapter() As DbDataAdapter

        Dim sqlAdapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        selectCommand.CommandText = "SELECT * FROM BestGroupAccessLevel WHERE [Site_ID] = @Site_ID AND [RowVersion] > @RowVersion"
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@RowVersion", Enums.DbDataType.Long, 8, "RowVersion", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The select gets its own connection, which Populate opens and closes explicitly around
        ' each Fill.
        selectCommand.Connection = GetNewConnection()

        sqlAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertBestGroupAccessLevel"
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@BestDoor_ID", Enums.DbDataType.UniqueIdentifier, 16, "BestDoor_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        sqlAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateBestGroupAccessLevel"
        updateCommand.CommandType = CommandType.StoredProcedure

        ' Update sends only the time zone, security level and audit columns as new values; the
        ' door and group keys below are bound to the Original version so the row is located by the
        ' key it was loaded with.
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@BestDoor_ID", Enums.DbDataType.UniqueIdentifier, 16, "BestDoor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' The RowVersion as originally loaded is passed, giving the update procedure the version
        ' this client last saw.
        updateCommand.Parameters.Add(CreateParameter("@RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        sqlAdapter.UpdateCommand = updateCommand

        ' No RowVersion is checked here, so a delete removes the row whatever its current server
        ' version.
        deleteCommand.CommandText = "DELETE FROM BestGroupAccessLevel WHERE BestDoor_ID = @BestDoor_ID AND Group_ID = @Group_ID "

        deleteCommand.Parameters.Add(CreateParameter("@BestDoor_ID", Enums.DbDataType.UniqueIdentifier, 16, "BestDoor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))


        sqlAdapter.DeleteCommand = deleteCommand

        Return sqlAdapter

    End Function

#End Region

#Region " Shared Sub New "

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so the adapter, table and event wiring
    ''' exist before Populate or Save run.
    ''' </summary>
    Shared Sub New()

        ' Create a new data adapter based on the specified query.
        theAdapter = CreateBestGroupAccessLevelDataAdapter()
        table = CreateTableAndFillSchema(tableName)

        AddHandler table.RowChanged, AddressOf Row_Changed
        ' Deletions go to the same handler; there e.Action is Delete.
        AddHandler table.RowDeleted, AddressOf Row_Changed

    End Sub

#End Region

#Region " Shared Populate "

    ''' <summary>
    ''' The optional BestDoors argument is not read by this method.
    ''' </summary>
    Public Shared Sub Populate(ByVal site As Valvivio.Site, ByVal preserveChanges As Boolean, Optional ByVal BestDoors As BestDoorList = Nothing)

        If DatabaseState.CanConnect Then
            ' When the table has no schema and it cannot be loaded, the method returns without
            ' touching any data.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

            ' Fills the table with any new data from the server.

            Dim theSite As Valvivio.Site = site
            ' Clone copies the schema and primary key but no rows, so server rows land here first
            ' and Rows.Find on the composite key works below.
            Dim rowsTemp As DataTable = ds.Tables(tableName).Clone()
            Dim BestDoorsTable = New DataTable("BestDoorsToKeep")
            BestDoorsTable.Columns.Add("BestDoor_ID", GetType(Guid))
            ' The primary key lets Rows.Find at the parallel loop do a keyed lookup instead of a
            ' scan.
            BestDoorsTable.PrimaryKey = {BestDoorsTable.Columns("BestDoor_ID")}

            Using cn As DbConnection = GetNewConnection()
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    ' Marking the database unreachable makes later Populate calls skip the server
                    ' until something sets CanConnect back.
                    DatabaseState.CanConnect = False
                    Return
                End Try
                ' Returns each distinct door that still has at least one row for the site on the
                ' server.
                Using command As DbCommand = GetNewCommand("SELECT BestDoor_ID FROM BestGroupAccessLevel WHERE Site_ID = @Site_ID GROUP BY BestDoor_ID", cn)
                    command.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", theSite.ID))
                    Using theDA As DbDataAdapter = GetNewDataAdapter(command)
                        theDA.Fill(BestDoorsTable)
                    End Using
                End Using
            End Using

            ' This query is deferred, so it is evaluated again when GetMaxRowVersion reads it,
            ' after the stale rows below have already been removed.
            Dim filteredRows = From row As DataRow In ds.Tables(tableName) Where Equals(row.Item("Site_ID", Common.LoadedVersion(row)), theSite.ID)
            Dim deletedRows As New List(Of DataRow)

            ' Rows are checked concurrently; only the shared list is locked, since List(Of T) is
            ' not safe for concurrent Add.
            Parallel.ForEach(Of DataRow)(filteredRows, Sub(row)
                                                           If BestDoorsTable.Rows.Find(row.Item("BestDoor_ID", Common.LoadedVersion(row))) Is Nothing Then
                                                               SyncLock deletedRows
                                                                   deletedRows.Add(row)
                                                               End SyncLock
                                                           End If
                                                       End Sub)

            SyncLock ds.Tables(tableName)
            ' Delete followed by AcceptChanges removes the row outright, so Save never sends these
            ' removals to the server; Delete also raises RowDeleted and so
            ' BestGroupAccessLevelRemoved.
            For index = deletedRows.Count() - 1 To 0 Step -1
                deletedRows.Item(index).Delete() 'Remove hidden. This will also fire the delete event
                deletedRows.Item(index).AcceptChanges()
            Next
            End SyncLock
            BestDoorsTable.Dispose()

            ' The result becomes @RowVersion; if it is 42, the select returns only this site's
            ' rows with RowVersion above 42.
            Dim maxRow As Int64 = GetMaxRowVersion(filteredRows)

            ' Locking the shared command keeps two concurrent Populate calls from overwriting each
            ' other's site ID or version before Fill runs.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = theSite.ID
                theAdapter.SelectCommand.Parameters("@RowVersion").Value = maxRow
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return
                End Try
                Try
                    theAdapter.Fill(rowsTemp)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' GetChanges returns Nothing when there are no pending changes, hence the check before
            ' looping.
            Dim changedRows As DataTable = ds.Tables(tableName).GetChanges()
            ' Fixes a subtle problem with deleted actions where the Modified rows need to be "reset" so deleted rows can be added.
            If preserveChanges And Not changedRows Is Nothing Then
                For Each row As DataRow In changedRows.Rows
                                                                             ' Only pending edits and deletes are reconciled;
                                                                             ' Added rows have no server counterpart in rowsTemp
                                                                             ' yet.
                                                                             If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                                                 ' A deleted row has no Current version, so its key
                                                                                 ' is read from the Original version.
                                                                                 Dim keyVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                                                                                 ' Find takes key values in primary key column order,
                                                                                 ' passed here as door then group.
                                                                                 Dim rowFound = rowsTemp.Rows.Find(New Object() {row.Item("BestDoor_ID", keyVersion), row.Item("Group_ID", keyVersion)})

                                                                                 If Not rowFound Is Nothing Then

                                                                                     If row.RowState = DataRowState.Modified Then

                                                                                         For i = 0 To row.ItemArray.Count() - 1
                                                                                             ' Copies every writable column of the local edit
                                                                                             ' onto the fresh server row, so the merge below
                                                                                             ' keeps the user's pending values; read-only columns
                                                                                             ' keep the server's values.
                                                                                             If Not (row.Table.Columns(i).ReadOnly) Then rowFound(i) = row(i)
                                                                                         Next

                                                                                     Else

                                                                                         ' Dropping the incoming copy of a locally deleted
                                                                                         ' row keeps the merge from bringing that row back.
                                                                                         rowsTemp.Rows.Remove(rowFound)

                                                                                     End If
                                                                                 End If

                                                                             End If
                Next
            End If

            ' Add new rows to the table.
            SyncLock ds.Tables(tableName)
                ' Rows with a matching primary key take the incoming values and other rows are
                ' added; with preserveChanges False, local edits survive only through the copying
                ' done above.
                ds.Tables(tableName).Merge(rowsTemp, False)
            End SyncLock

        End If

    End Sub

    ''' <summary>
    ''' Refreshes without preserving changes, then returns a deferred query, so the rows wrapped are
    ''' those present when the caller enumerates it.
    ''' </summary>
    Public Shared Function GetBestGroupAccessLevels(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.BestGroupAccessLevel)

        Dim theSite As Valvivio.Site = site

        Populate(theSite, False)

        ' An empty sequence is returned when the schema could not be loaded, instead of querying a
        ' column-less table.
        Return If(table.Columns.Count = 0, Enumerable.Empty(Of Valvivio.BestGroupAccessLevel)(),
                            From row As DataRow In table.Rows Where row.RowState <> DataRowState.Deleted AndAlso Equals(row.Item("Site_ID"), theSite.ID) Select New Valvivio.BestGroupAccessLevel(row, theSite))

    End Function

#End Region

#Region " Event Handlers "

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Add
                ' Rows added locally in the Added state have no Original version and are skipped;
                ' rows that arrive already carrying an original version, such as merged server
                ' rows, raise the event.
                If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent BestGroupAccessLevelAdded(e.Row)
            Case DataRowAction.Delete
                RaiseEvent BestGroupAccessLevelRemoved(e.Row)

        End Select
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' For a deleted row only the Original version can be read; reading Current values throws.
    ''' </summary>
    Public Shared Event BestGroupAccessLevelRemoved(ByVal row As DataRow)

    Public Shared Event BestGroupAccessLevelAdded(ByVal row As DataRow)

#End Region

#Region " Shared CreateBestGroupAccessLevel "

    Public Shared Function Create() As DataRow

        ' The new row is detached with the table's schema; it joins the table only when Save or
        ' Add is called.
        Return ds.Tables(tableName).NewRow()

    End Function

#End Region

#Region " Shared Save "

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)

        ' Add all detached rows to the table.
        For Each row As DataRow In rows

            ' A detached row with no Original version has never been in the table, so it is added
            ' here and then saved as an insert.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        ' A fresh adapter per call keeps the transaction given to Common.Save off the shared
        ' adapter used by Populate.
        Using adapter As DataAdapter = CreateBestGroupAccessLevelDataAdapter()
            Common.Save(rows, adapter, transaction)
        End Using

    End Sub

    Public Shared Sub Save(ByVal siteID As Guid, ByVal transaction As DbTransaction)

        Dim theSiteID As Guid = siteID
        ' Picks every pending row of the site, reading Site_ID from the Original version for
        ' deleted rows because they have no Current version.
        Save((From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Unchanged AndAlso Equals(row.Item("Site_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), theSiteID)).ToArray(), transaction)

    End Sub

    ''' <summary>
    ''' Marks the rows of the given doors as Added so a following Save sends them through the insert
    ''' procedure instead of update; Deleted and Added rows are left as they are.
    ''' </summary>
    Public Shared Sub ResetModifiedRowsThatWereDeleted(ByVal BestDoors As BestDoorList)
        Dim results = From row In ds.Tables(tableName) Join BestDoor In BestDoors On row("BestDoor_ID", Common.LoadedVersion(row)) Equals BestDoor.ID Select row
        For Each row As DataRow In results
                                      Select Case row.RowState
                                          Case DataRowState.Unchanged
                                              row.SetAdded()
                                          Case DataRowState.Modified
                                              ' SetAdded only works on an Unchanged row, so a
                                              ' Modified row is accepted first, keeping its edited
                                              ' values.
                                              row.AcceptChanges()
                                              row.SetAdded()
                                      End Select
        Next
    End Sub
#End Region

#Region " Shared AcceptChanges "
    Public Shared Sub AcceptChanges(ByVal BestDoors As BestDoorList)
        ' Commits only the rows whose door is in the given list.
        Common.AcceptChanges(
                        (From dataRow In ds.Tables(tableName) Join BestDoor In BestDoors On dataRow("BestDoor_ID", Common.LoadedVersion(dataRow)) Equals BestDoor.ID Select dataRow).ToArray())

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Sub AcceptChanges(ByVal siteID As Guid)
        Dim theSiteID As Guid = siteID
        ' Commits every row of the site, including pending deletes, which AcceptChanges then
        ' removes from the table.
        Common.AcceptChanges((From r In ds.Tables(tableName) Where Equals(r.Item("Site_ID", Common.LoadedVersion(r)), theSiteID)).ToArray())
    End Sub

#End Region

#Region " Shared Delete "

    Public Shared Sub Delete(ByVal row As DataRow)

        ' Delegates to Common.DeleteRow, which receives the row directly without a transaction.
        Common.DeleteRow(row)

    End Sub

    ''' <summary>
    ''' Deletes on the server every row whose door belongs to the door group; the local table is not
    ''' changed, so callers must update it themselves.
    ''' </summary>
    Public Shared Sub DeleteByBestDoorGroup(ByVal BestDoorGroupID As Guid, ByVal transaction As DbTransaction)

        Using command As DbCommand = GetNewCommand("DELETE FROM BestGroupAccessLevel FROM BestGroupAccessLevel " &
                              "JOIN BestDoor ON BestGroupAccessLevel.BestDoor_ID = BestDoor.ID WHERE BestDoor.BestDoorGroup_ID = @BestDoorGroup_ID", transaction.Connection)

            command.Parameters.Add(CreateParameterWithValue("@BestDoorGroup_ID", Enums.DbDataType.UniqueIdentifier, 16, "BestDoorGroup_ID", BestDoorGroupID))
            ' SqlClient rejects a command on a connection with a pending transaction unless the
            ' command is enlisted in it.
            command.Transaction = transaction

            command.ExecuteNonQuery()

        End Using

    End Sub

    Public Shared Sub DeleteBySite(ByVal siteID As Guid, ByVal transaction As DbTransaction)

        ' Deletes all of the site's rows on the server inside the caller's transaction; local rows
        ' are untouched.
        Using command As DbCommand = GetNewCommand("DELETE FROM BestGroupAccessLevel WHERE Site_ID = @Site_ID", transaction.Connection)

            command.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
            command.Transaction = transaction

            command.ExecuteNonQuery()

        End Using

    End Sub

#End Region

#Region " Shared Add Row "

    Private Shared Sub Add(ByVal row As DataRow)

        ' Forwards to the shared AddRow helper with this table's name.
        AddRow(row, tableName)

    End Sub

#End Region

#Region " Shared MaxRowVersion "

    Friend Shared Function GetMaxRowVersionByBestDoorGroup(ByVal BestDoorGroupID As Guid) As Int64

        Dim theBestDoorGroupID As Guid = BestDoorGroupID

        ' Joins with the BestDoor table in the same dataset to select only rows whose door belongs
        ' to the group.
        Return GetMaxRowVersion(From row In ds.Tables(tableName) Join jRow In ds.Tables("BestDoor")
                                On row.Item("BestDoor_ID") Equals jRow.Item("ID") Where Equals(jRow.Item("BestDoorGroup_ID"), theBestDoorGroupID) Select row)

    End Function

    Friend Shared Function GetMaxRowVersionBySite(ByVal siteID As Guid) As Int64

        Return GetMaxRowVersion(tableName, "Site_ID", siteID)

    End Function

#End Region

#Region " Shared Friend Functions "
    'this returns the list from LockName & number of credentials currently loaded match tables
    Friend Shared Function NumCredentialsAccessToGroups(ByVal Site As Valvivio.Site, ByVal grps As List(Of Valvivio.Group)) As List(Of String)
        ' Each result row is formatted as "(DoorGroupName) LockName: CredentialsInLock", for
        ' example "(G) L: 5"; an empty group list returns an empty list without touching the
        ' database.
        Dim counts As New List(Of String)
        Dim doorIDTable As DataTable

        If grps.Count > 0 Then
            doorIDTable = BestDoor.GetGroupIDsTable(grps)
            Using command As DbCommand = GetNewCommand()
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, Site.ID))
                command.Parameters.Add(CreateParameterWithValue("@MaxNumOfCreds", Enums.DbDataType.Int, 4, Global.Valvivio.BestDoor.MaxCredentialsPerLock))
                ' The group IDs travel as a table-valued parameter built by
                ' BestDoor.GetGroupIDsTable.
                command.Parameters.Add(CreateParameterWithValue("@GroupIDs", Enums.DbDataType.Table, doorIDTable))
                command.CommandText = "PushingBestDoorOverCapGroupAccess"
                command.CommandType = CommandType.StoredProcedure
                command.Connection = GetNewConnection()
                Try
                command.Connection.Open()
                Using reader As DbDataReader = command.ExecuteReader()
                    If reader.HasRows Then
                        Do While reader.Read()
                            counts.Add(String.Format("({0}) {1}: {2}", reader("DoorGroupName"), reader("LockName"), reader("CredentialsInLock")))
                        Loop
                    End If
                End Using
                Finally
                    ' The command's own connection is closed and disposed even if the reader
                    ' throws.
                    command.Connection.Close()
                    command.Connection.Dispose()
                End Try
            End Using
        End If
        Return counts
    End Function

    ''' <summary>
    ''' Builds the two-column table-valued parameter of group and door pairs; SQL Server matches
    ''' such parameters by column position, so ID_1 must stay the group and ID_2 the door.
    ''' </summary>
    Friend Shared Function GetDualIDsTable(ByVal changedBGALS As List(Of Valvivio.BestGroupAccessLevel)) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_1", GetType(Guid))
        dt.Columns.Add("ID_2", GetType(Guid))
        For Each bgals As Valvivio.BestGroupAccessLevel In changedBGALS
            Dim dr As DataRow = dt.NewRow()
            dr("ID_1") = bgals.Group.ID
            dr("ID_2") = bgals.BestDoorID
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    Friend Shared Function NumCredentialsAccessToGroupsDT(ByVal Site As Valvivio.Site, ByVal changedBGALS As List(Of Valvivio.BestGroupAccessLevel)) As DataTable
        Dim dt As New DataTable
        Dim doorIDTable As DataTable

        ' The columns exist before any query, so callers get the same schema even when the list is
        ' empty and no database call is made.
        dt.Columns.Add("BestDoor_ID", GetType(Guid))
        dt.Columns.Add("DoorGroupName", GetType(String))
        dt.Columns.Add("LockName", GetType(String))
        dt.Columns.Add("CredentialsInLock", GetType(Integer))

        If changedBGALS.Count > 0 Then
            doorIDTable = GetDualIDsTable(changedBGALS)
            Using command As DbCommand = GetNewCommand()
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, Site.ID))
                command.Parameters.Add(CreateParameterWithValue("@MaxNumOfCreds", Enums.DbDataType.Int, 4, Global.Valvivio.BestDoor.MaxCredentialsPerLock))
                command.Parameters.Add(CreateParameterWithValue("@GroupIDs", Enums.DbDataType.Table, doorIDTable))
                command.CommandText = "CheckPushingBestDoorOverCapGroupAccess"
                command.CommandType = CommandType.StoredProcedure
                command.Connection = GetNewConnection()
                Try
                command.Connection.Open()
                Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                    ' Fill maps result columns onto the predefined columns by name and adds one
                    ' row per lock reported by the procedure.
                    adapter.Fill(dt)
                End Using
                Finally
                    command.Connection.Close()
                    command.Connection.Dispose()
                End Try
            End Using
        End If
        Return dt
    End Function

#End Region

End Class
End Namespace
