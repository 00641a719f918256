' Keeps an in-memory copy of the EPlexGroupAccessLevel table, one row per door and group pair with
' a time zone and security level, and keeps it in step with the database. Populate first drops
' local rows for doors the database no longer lists for a site. It then fetches only rows whose
' RowVersion is above the highest one still held, optionally carries unsaved local edits over the
' fetched rows, and merges the result into the shared dataset. Save pushes inserts, updates and
' deletes through an adapter built by CreateEPlexGroupAccessLevelDataAdapter. Row events are
' passed on as the shared Added and Removed events.
Imports System.Data.Common
Imports Valvivio.DAL.DbExtensions


Namespace DAL

    Friend Class EPlexGroupAccessLevel

        ''' <summary>
        ''' Name of both the database table and the table in Common.ds, used for every lookup in
        ''' this class.
        ''' </summary>
        Private Shared tableName As String = "EPlexGroupAccessLevel"

        ''' <summary>
        ''' Table built with its schema in the shared constructor; GetEPlexGroupAccessLevels reads
        ''' from it and Populate checks its column count.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' Shared adapter used only for Populate's incremental select, so its select command is
        ''' locked while parameters are set and Fill runs; Save builds its own adapter instead.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateEPlexGroupAccessLevelDataAdapter()

        ''' <summary>
        ''' Raised from Row_Changed for each DataRowAction.Delete seen on the table.
        ''' </summary>
        Public Shared Event EPlexGroupAccessLevelRemoved(row As DataRow)
        ''' <summary>
        ''' Raised from Row_Changed only for added rows that already carry an Original version.
        ''' </summary>
        Public Shared Event EPlexGroupAccessLevelAdded(row As DataRow)

        ''' <summary>
        ''' Runs once before first use; shared field initializers such as theAdapter run before this
        ''' body.
        ''' </summary>
        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)

            ' RowChanged and RowDeleted share one handler, which tells them apart by e.Action.
            AddHandler table.RowChanged, AddressOf Row_Changed
            AddHandler table.RowDeleted, AddressOf Row_Changed
        End Sub

        ''' <summary>
        ''' Builds an adapter whose select fetches a site's rows newer than a given RowVersion,
        ''' inserts and updates through stored procedures, and deletes by the original key plus
        ''' RowVersion.
        ''' </summary>
        Private Shared Function CreateEPlexGroupAccessLevelDataAdapter() As DbDataAdapter

            'create the adapter and it's commands
            Dim theAdapter As DbDataAdapter = Common.GetNewDataAdapter
            ' Each command is a separate instance, so changing one command's parameters does not
            ' affect another.
            Dim selectCommand As DbCommand = Common.GetNewCommand
            Dim insertCommand As DbCommand = Common.GetNewCommand
            Dim updateCommand As DbCommand = Common.GetNewCommand
            Dim deleteCommand As DbCommand = Common.GetNewCommand

            'set the select prams
            selectCommand.CommandText = "SELECT * FROM EPlexGroupAccessLevel WHERE" & _
             " [Site_ID] = @Site_ID AND" & _
             " [RowVersion] > @RowVersion"
            ' Site_ID narrows the incremental select to one site; its value is set in Populate
            ' before each Fill.
            selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID",
                                                                Valvivio.Enums.DbDataType.UniqueIdentifier,
                                                                16,
                                                                "Site_ID",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            ' Lower bound for the select; because the SQL uses >, a value of 15 returns rows whose
            ' RowVersion is 16 or higher.
            selectCommand.Parameters.Add(Common.CreateParameter("@RowVersion",
                                                                Valvivio.Enums.DbDataType.Long,
                                                                8,
                                                                "RowVersion",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            ' Only the select command gets a connection here; Populate opens and closes it around
            ' each Fill.
            selectCommand.Connection = Common.GetNewConnection
            'give the select command to the adapter
            theAdapter.SelectCommand = selectCommand

            'insert command text
            insertCommand.CommandText = "InsertEPlexGroupAccessLevel"
            ' Insert goes through a stored procedure and sends every data column from the row's
            ' Current version.
            insertCommand.CommandType = CommandType.StoredProcedure
            'set the insert prams
            insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The key pair EPlexDoor_ID plus Group_ID is sent as given in the new row.
            insertCommand.Parameters.Add(Common.CreateParameter("@EPlexDoor_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "EPlexDoor_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Group_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            'give the insert command to the adapter
            theAdapter.InsertCommand = insertCommand

            ' Update finds the stored row by the original key and RowVersion, so a key edited
            ' locally still matches the database row it came from.
            updateCommand.CommandText = "UpdateEPlexGroupAccessLevel"
            ' The procedure receives the editable fields below; key columns are sent only as their
            ' Original values.
            updateCommand.CommandType = CommandType.StoredProcedure
            'set the update prams
            updateCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Original key values locate the row even after the key columns were changed locally.
            updateCommand.Parameters.Add(Common.CreateParameter("@EPlexDoor_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "EPlexDoor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Group_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' The original RowVersion is sent as 8 binary bytes, unlike the Long used in the
            ' select, for comparison with the stored row version.
            updateCommand.Parameters.Add(Common.CreateParameter("@RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            'give the update command to the adapter
            theAdapter.UpdateCommand = updateCommand

            'delete command text
            deleteCommand.CommandText = "DELETE FROM EPlexGroupAccessLevel WHERE" & _
                                          " EPlexDoor_ID = @EPlexDoor_ID AND" & _
                                          " Group_ID = @Group_ID AND" & _
                                          " [RowVersion] = @RowVersion"
            'set the delete prams
            deleteCommand.Parameters.Add(Common.CreateParameter("@EPlexDoor_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "EPlexDoor_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' Delete matches on the original key and RowVersion, so a row changed in the database
            ' since it was loaded is not removed.
            deleteCommand.Parameters.Add(Common.CreateParameter("@Group_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            'give the delete command to the adapter
            theAdapter.DeleteCommand = deleteCommand

            ' The caller owns the returned adapter; Save disposes its copy after use.
            Return theAdapter

        End Function

        ''' <summary>
        ''' Refreshes data from the database into the DataSet for the given site.
        ''' </summary>
        ''' <param name="site">The site for which data should be refreshed.</param>
        ''' <param name="preserveChanges">Indicates whether changes that have not yet been saved should be preserved.</param>
        ''' <param name="EPlexDoors">The list of eplex doors.  Specify nothing if it is not available.</param>
        ''' <remarks></remarks>
        Public Shared Sub Populate(site As Global.Valvivio.Site, preserveChanges As Boolean, Optional EPlexDoors As EPlexDoorList = Nothing)

            ' Skips the whole refresh when the database is flagged unreachable; the open failures
            ' below set this flag to False.
            If DbExtensions.DatabaseState.CanConnect Then

                ' Loads the schema lazily if the shared constructor could not; leaves without
                ' refreshing when that also fails.
                If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
                    Exit Sub
                End If

                ' get new empty table to fill - this avoids the need to lock anything until a complete dataset has been obtained

                Dim newDataTable As DataTable = Common.ds.Tables(tableName).Clone

                ' get the list of eplex doors that still have access levels for this site


                Dim theDatasetRowsToKeep As IEnumerable(Of DataRow)


                ' Holds the distinct door IDs that still have access levels for the site in the
                ' database.
                Dim doorsToKeep As New DataTable("EPlexDoorsToKeep")
                doorsToKeep.Columns.Add("EPlexDoor_ID", GetType(Guid))
                ' The primary key lets Rows.Find look up a door ID in the loop below instead of
                ' scanning rows.
                doorsToKeep.PrimaryKey = {doorsToKeep.Columns("EPlexDoor_ID")}

                ' Separate short-lived connection for the door query, closed by Using when the
                ' block ends.
                Using connection = Common.GetNewConnection()
                    Try
                        ' An open failure is logged and marks the database unreachable, so later
                        ' Populate calls skip at the CanConnect check.
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    ' GROUP BY yields each door ID once, matching the single-column primary key of
                    ' doorsToKeep.
                    Using selectCommand As DbCommand = Common.GetNewCommand("SELECT EPlexDoor_ID FROM EPlexGroupAccessLevel WHERE Site_ID = @Site_ID GROUP BY EPlexDoor_ID",
                                                                               connection)

                        ' The value is bound directly from site.ID, unlike the shared adapter,
                        ' whose parameter values are set before each Fill.
                        selectCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID",
                                                                                     Enums.DbDataType.UniqueIdentifier,
                                                                                     16,
                                                                                     "Site_ID",
                                                                                     site.ID))

                        Using adapter = Common.GetNewDataAdapter(selectCommand)
                            ' Fill opens and closes the connection only if it is not already open;
                            ' here it is open.
                            adapter.Fill(doorsToKeep)
                        End Using
                    End Using
                End Using

                ' get all rows that are in this site
                theDatasetRowsToKeep = (From row In Common.ds.Tables(tableName)
                                  Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), site.ID))


                ' Filled from several threads at once, so each Add is guarded by SyncLock on the
                ' list.
                Dim rowsToRemove As New List(Of DataRow)

                ' Runs the lookups in parallel; the loop only reads doorsToKeep and writes only to
                ' the locked list.
                Parallel.ForEach(theDatasetRowsToKeep,
                                 Sub(row)
                                     ' A local row whose door is absent from the database result
                                     ' is treated as already gone there, so it is queued for local
                                     ' removal.
                                     If doorsToKeep.Rows.Find(row("EPlexDoor_ID")) Is Nothing Then
                                         SyncLock rowsToRemove : rowsToRemove.Add(row) : End SyncLock
                                     End If
                                 End Sub)

                'remove only loaded deleted rows
                SyncLock Common.ds.Tables(tableName)
                ' Delete followed by AcceptChanges takes the row out of the table without leaving
                ' a pending delete, so a later Save sends no DELETE for it.
                For i As Integer = rowsToRemove.Count - 1 To 0 Step -1
                    rowsToRemove.Item(i).Delete()
                    ' Runs under the table lock so no Merge from another caller interleaves with
                    ' these removals.
                    rowsToRemove.Item(i).AcceptChanges()
                Next
                End SyncLock

                ' now that the rows I want have been deleted, clean-up
                doorsToKeep.Dispose()

                ' theDatasetRowsToKeep is a deferred query, so it is enumerated again here and
                ' sees only the rows left after the removals above.
                Dim maxRowVersion As Long = Common.GetMaxRowVersion(theDatasetRowsToKeep)

                ' The shared select command, its parameters and its connection are used by every
                ' caller, so setting values and filling happen under one lock.
                SyncLock theAdapter.SelectCommand
                    'set the values of the prams
                    theAdapter.SelectCommand.Parameters("@Site_ID").Value = site.ID
                    theAdapter.SelectCommand.Parameters("@RowVersion").Value = maxRowVersion

                    Try
                        ' Same failure handling as the door query: log, mark the database
                        ' unreachable and skip the merge.
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    'fill the dataTable
                    Try
                        ' Fills the empty clone rather than the live table, so the shared dataset
                        ' is touched only once, at the Merge below.
                        theAdapter.Fill(newDataTable)
                    Finally
                        'close the connection
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' GetChanges returns Nothing when the live table has no pending changes, which the
                ' test below handles.
                Dim changes As DataTable = Common.ds.Tables(tableName).GetChanges()

                ' Only with preserveChanges are local edits and deletions carried over the freshly
                ' fetched rows.
                If preserveChanges And changes IsNot Nothing Then
                    ' MaxDegreeOfParallelism 1 makes the loop run one row at a time, so
                    ' newDataTable is never written from two threads.
                    Parallel.ForEach(changes.AsEnumerable, New ParallelOptions With {.MaxDegreeOfParallelism = 1},
                           Sub(row As DataRow)

                               ' Added rows are skipped; they have no database counterpart among
                               ' the fetched rows.
                               If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then

                                   'deleted rows only hold their original values
                                   Dim keyVersion As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                                   'get the matching row from the new table
                                   Dim newRow As DataRow = newDataTable.Rows.Find(New Object() {row("EPlexDoor_ID", keyVersion), row("Group_ID", keyVersion)})
                                   ' Nothing to reconcile when the database returned no newer
                                   ' version of this row.
                                   If newRow IsNot Nothing Then
                                       ' A locally modified row whose database copy changed
                                       ' meanwhile keeps the local values, so the Merge does not
                                       ' overwrite the pending edit.
                                       If row.RowState = DataRowState.Modified Then
                                           'copy changed Data
                                           For i As Integer = 0 To row.ItemArray.Count - 1
                                               ' Read-only columns keep the fetched database value,
                                               ' and assigning to them would throw.
                                               If Not row.Table.Columns(i).ReadOnly Then
                                                   ' Copies by column index, which relies on the clone
                                                   ' having the same column order as the live table.
                                                   newRow(i) = row(i)
                                               End If
                                           Next
                                       Else
                                           'this row has been deleted so lets toast it from the new table so the merge doesn't bring it back in!
                                           newDataTable.Rows.Remove(newRow)
                                       End If
                                   End If

                               End If
                           End Sub)
                End If

                ' The lock stops other callers from changing the live table during the merge.
                SyncLock Common.ds.Tables(tableName)
                    ' With preserveChanges False the fetched values overwrite matching rows by
                    ' primary key and new rows are appended.
                    Common.ds.Tables(tableName).Merge(newDataTable, False)
                End SyncLock
            End If
        End Sub


        ''' <summary>
        ''' Refreshes the site first without keeping local edits, then wraps each non-deleted row of
        ''' the site in a business object.
        ''' </summary>
        Public Shared Function GetEPlexGroupAccessLevels(site As Global.Valvivio.Site) As IEnumerable(Of Valvivio.EPlexGroupAccessLevel)
            ' preserveChanges False means newer database values win over unsaved local edits to
            ' the same rows.
            Populate(site, False)
            ' No columns means the schema never loaded, so an empty sequence is returned instead
            ' of querying the table.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Valvivio.EPlexGroupAccessLevel)
            Else
                ' The query is deferred: rows are read and new wrapper objects are built each time
                ' the caller enumerates the result.
                Return (From row As DataRow In table.Rows
                       Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), site.ID)
                       Select New Valvivio.EPlexGroupAccessLevel(row, site))
            End If
        End Function


        ''' <summary>
        ''' Passes table events on as the class's shared events.
        ''' </summary>
        Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    ' Rows added through Fill or Merge are accepted and so carry an Original
                    ' version; a brand-new row added by code has none and raises nothing.
                    If e.Row.HasVersion(DataRowVersion.Original) Then
                        RaiseEvent EPlexGroupAccessLevelAdded(e.Row)
                    End If
                Case DataRowAction.Delete
                    ' The Delete action is reported for rows deleted in the table, whether or not
                    ' they were ever saved.
                    RaiseEvent EPlexGroupAccessLevelRemoved(e.Row)
            End Select

        End Sub

        ''' <summary>
        ''' Returns a detached row with the table's schema; it joins the table only when passed to
        ''' Save or added elsewhere.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Return Common.ds.Tables(tableName).NewRow
        End Function

        ''' <summary>
        ''' Attaches any new rows, then writes all given rows in the caller's transaction.
        ''' </summary>
        Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
            'ensure rows are added
            For Each Row As DataRow In rows
                ' A Detached row without an Original version has never been in the table, so it is
                ' added as a new row before saving.
                If Row.RowState = DataRowState.Detached AndAlso Not Row.HasVersion(DataRowVersion.Original) Then
                    Common.ds.Tables(tableName).Rows.Add(Row)
                End If
            Next
            ' A fresh adapter per save avoids the shared select lock; the local name hides the
            ' shared field, and Using disposes it afterwards.
            Using theAdapter = CreateEPlexGroupAccessLevelDataAdapter()
                Common.Save(rows, theAdapter, transaction)
            End Using
        End Sub

        ''' <summary>
        ''' Collects every pending change for one site and saves it with the overload above.
        ''' </summary>
        Public Shared Sub Save(siteID As Guid, transaction As DbTransaction)
            ' Deleted rows keep only Original values, so Site_ID is read from the Original version
            ' for them; reading Current would throw.
            Dim rowsToSave = (From row In Common.ds.Tables(tableName)
                          Where Equals(row("Site_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), siteID) _
                              And row.RowState <> DataRowState.Unchanged).ToArray

            ' Rows already detached are not re-added because they are skipped by this table query.
            Save(rowsToSave, transaction)
        End Sub

        ''' <summary>
        ''' For the given doors, turns rows back into pending inserts so a save after their database
        ''' rows are removed writes them again.
        ''' </summary>
        Public Shared Sub ResetModifiedRowsThatWereDeleted(EPlexDoors As EPlexDoorList)

            ' This accounts for singular delete/add operations, which would leave the changes in the changes table
            Parallel.ForEach(
                (From row In Common.ds.Tables(tableName)
                Join doors In EPlexDoors On row("EPlexDoor_ID") Equals doors.ID
                Select row),
                New ParallelOptions With {.MaxDegreeOfParallelism = 1},
            Sub(row)
                ' SetAdded works only on Unchanged rows, hence AcceptChanges first for Modified
                ' ones; Added and Deleted rows are left as they are.
                Select Case row.RowState
                    Case DataRowState.Modified
                        row.AcceptChanges()
                        row.SetAdded()
                    Case DataRowState.Unchanged
                        row.SetAdded()
                End Select
            End Sub)

        End Sub

        ''' <summary>
        ''' Accepts changes made for the given set of eplex doors.
        ''' </summary>
        ''' <param name="EPlexDoors">the eplex doors in context</param>
        ''' <remarks>should be called immediately before saving, as it prevents unneeded modified rows from being saved and preserves changes to other rows.</remarks>
        Public Shared Sub AcceptChanges(EPlexDoors As EPlexDoorList)

            'Get the rows of the given doors
            Dim rowsToSave = (From row In Common.ds.Tables(tableName)
                             Join door In EPlexDoors On row("EPlexDoor_ID") Equals door.ID
                             Select row).ToArray
            ' The join keeps only rows whose door is in EPlexDoors, so pending changes on other
            ' doors stay pending.
            Common.AcceptChanges(rowsToSave)
        End Sub
        Public Shared Sub AcceptChanges(rows As DataRow())

            ' Passes the given rows straight to Common.AcceptChanges.
            Common.AcceptChanges(rows)
        End Sub
        ''' <summary>
        ''' Accepts the changes of every row of one site, picked by its Site_ID value.
        ''' </summary>
        Public Shared Sub AcceptChanges(siteID As Guid)

            'Get the rows of the site
            Dim AcceptRows = (From r In Common.ds.Tables(tableName)
                              Where Equals(r("Site_ID"), siteID)).ToArray
            ' The array is built before the call, so accepting changes does not alter a query
            ' still being enumerated.
            Common.AcceptChanges(AcceptRows)
        End Sub

        ''' <summary>
        ''' Removal goes through Common.DeleteRow rather than calling row.Delete directly.
        ''' </summary>
        Public Shared Sub Delete(row As DataRow)
            Common.DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Deletes in the database, inside the caller's transaction, every access level whose door
        ''' belongs to the door group; the local table is not changed, so the caller must bring it
        ''' in line.
        ''' </summary>
        Public Shared Sub DeleteByDoorGroup(DoorGroupID As Guid, transaction As DbTransaction)
            ' The DELETE … FROM … JOIN form removes only rows of EPlexGroupAccessLevel, filtered
            ' through EPlexDoor.DoorGroup_ID.
            Using DeleteCommand As DbCommand = Common.GetNewCommand("DELETE FROM EPlexGroupAccessLevel FROM EPlexGroupAccessLevel JOIN EPlexDoor ON EPlexGroupAccessLevel.EPlexDoor_ID = EPlexDoor.ID WHERE EPlexDoor.DoorGroup_ID = @DoorGroup_ID", transaction.Connection)
                DeleteCommand.Parameters.Add(Common.CreateParameterWithValue("@DoorGroup_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DoorGroupID))
                ' The command must join the transaction explicitly even though it already uses the
                ' transaction's connection.
                DeleteCommand.Transaction = transaction
                DeleteCommand.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Deletes every access level of the site in the database within the caller's transaction;
        ''' local rows are left untouched.
        ''' </summary>
        Public Shared Sub DeleteBySite(siteID As Guid, transaction As DbTransaction)
            Using DeleteCommand As DbCommand = Common.GetNewCommand("DELETE FROM EPlexGroupAccessLevel WHERE Site_ID = @Site_ID", transaction.Connection)
                DeleteCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
                DeleteCommand.Transaction = transaction
                DeleteCommand.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Adds a row to the table through Common.AddRow.
        ''' </summary>
        Private Shared Sub Add(row As DataRow)
            Common.AddRow(row, tableName)
        End Sub

        ''' <summary>
        ''' Joins local access-level rows to the local EPlexDoor rows, so only doors already loaded
        ''' into the dataset are counted.
        ''' </summary>
        Friend Shared Function GetMaxRowVersionByDoorGroup(DoorGroupID As Guid) As Long
            Dim doorsOfGroup = From row In Common.ds.Tables(tableName)
                        Join jRow In Common.ds.Tables("EPlexDoor") _
                            On row("EPlexDoor_ID") Equals jRow("ID")
                        Where Equals(jRow("DoorGroup_ID"), DoorGroupID)

            ' The join yields pairs, so each row is projected back to its access-level row before
            ' the version is taken.
            Return Common.GetMaxRowVersion(From row In doorsOfGroup
                                    Select row.row)
        End Function


        ''' <summary>
        ''' Works only on rows already held in the dataset, filtered by Site_ID.
        ''' </summary>
        Friend Shared Function GetMaxRowVersionBySite(siteID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
        End Function

        ''' <summary>
        ''' To check how many credential have eplex group access level 
        ''' </summary>
        ''' <param name="Site">The site for which credentials are counted.</param>
        ''' <param name="Grps">Group List of eplex list.  </param>
        ''' <remarks></remarks>
        Friend Shared Function CredentialsWithEPlexGroupAccess(Site As Global.Valvivio.Site, Grps As List(Of Global.Valvivio.Group)) As Integer
            ' Stays 0 when the group list is empty or the query returns no row.
            Dim result As Integer = 0
            ' An empty list would leave an empty IN (), so the query is skipped and 0 returned.
            If Grps.Count > 0 Then
                Using count As DbCommand = Common.GetNewCommand()
                    count.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, Site.ID))
                    ' Counts joined rows, so a credential matched through several listed groups or
                    ' several person links is counted once per match.
                    count.CommandText = "SELECT COUNT(csg.Credential_ID) AS TotalCount " & _
                                        "FROM CredentialSiteGroups csg " & _
                                        "INNER JOIN [Credential] cred ON cred.ID = csg.Credential_ID  " & _
                                        "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                                        "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = csg.Credential_ID " & _
                                        "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                                        "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                                        "WHERE cred.Deleted = 0 AND grp.IsEPlex = 1 AND pt.EPlexPersonType > -1 AND csg.Site_ID = @Site_ID AND csg.Group_ID In ("
                    ' Each group adds a parameter named by its Number; groups 3 and 7 give "
                    ' @Group3, @Group7," before the trailing comma is cut.
                    For Each grp As Valvivio.Group In Grps
                        count.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Group{0}", grp.Number), Valvivio.Enums.DbDataType.UniqueIdentifier, 16, grp.ID))
                        count.CommandText += (String.Format(" @Group{0},", grp.Number))
                    Next
                    ' Drops the trailing comma left by the loop so the closing parenthesis
                    ' completes the IN list.
                    count.CommandText = count.CommandText.Remove(count.CommandText.Length - 1, 1)
                    count.CommandText += ")"
                    ' Uses its own connection, closed and disposed in the Finally block even if
                    ' the reader throws.
                    count.Connection = Common.GetNewConnection
                    count.Connection.Open()

                    Try
                        Using reader As DbDataReader = count.ExecuteReader
                            ' COUNT returns one row; HasRows guards the read so result keeps 0
                            ' when nothing comes back.
                            If reader.HasRows Then
                                reader.Read()
                                result = CInt(reader("TotalCount"))
                            End If
                        End Using
                    Finally
                        count.Connection.Close()
                        count.Connection.Dispose()
                    End Try
                End Using
            End If
            ' Returns the count for the listed groups only, or 0 when no group was given.
            Return result
        End Function


    End Class

End Namespace
