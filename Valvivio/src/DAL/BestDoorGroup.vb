' Caches door-group rows for one site in a shared dataset table and synchronises them with the
' BestDoorGroup database table through a single shared data adapter. Populate and Refresh download
' rows into a cloned temporary table, drop or report rows that vanished from the server, and merge
' in only rows whose RowVersion is newer than the newest cached one. Local edits can be kept or
' overwritten depending on keepChanges. Save, Delete and AcceptChanges pass rows to shared helpers
' with the adapter built here, and several lookups query the database directly without touching
' the cache.
Imports System.Data.Common

Namespace DAL
Friend Class BestDoorGroup
#Region " Fields "
    ''' <summary>
    ''' Name of both the database table and the dataset table that the cached rows live in.
    ''' </summary>
    Private Shared tableName As String = "BestDoorGroup"
    ''' <summary>
    ''' Built once by the shared constructor and used by every thread; its SelectCommand owns one
    ''' connection that Populate opens and closes around each fill.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter
    ''' <summary>
    ''' Schema-only table created at type initialisation; Populate and Refresh treat a non-empty
    ''' column list here as proof that the schema is available.
    ''' </summary>
    Private Shared table As DataTable
#End Region
#Region " Events "
	''' <summary>
	''' Raised by Populate with the ID of a cached row that the server no longer returns, just
	''' before that row is removed from the cache.
	''' </summary>
	Public Shared Event DoorGroupDeleted(ByVal sender As System.Guid)
	''' <summary>
	''' Raised by Refresh with a detached copy of a cached row that the server no longer returns;
	''' the cached row itself is left in place.
	''' </summary>
	Public Shared Event RemovedFromDatabase(ByVal row As DataRow)
	''' <summary>
	''' Raised by Populate for each server row that has no cached counterpart yet, before it is
	''' merged in.
	''' </summary>
	Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal doorGroupID As System.Guid, ByVal e As System.EventArgs)

	''' <summary>
	''' Forwarded from the table's RowChanged event, filtered by OnRowChanged.
	''' </summary>
	Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)
#End Region
#Region " Constructor "
	''' <summary>
	''' Runs once, before the first use of any member, so the adapter and table always exist when
	''' the public methods run.
	''' </summary>
	Shared Sub New()
		theAdapter = CreateDoorGroupDataAdapter()
		table = Common.CreateTableAndFillSchema(tableName)
		AddHandler table.RowChanged, AddressOf OnRowChanged
	End Sub
#End Region
#Region " Data Adapter Factory "
	''' <summary>
	''' Every command except the select is a stored procedure whose parameters are bound to row
	''' columns, so the adapter fills them per row during an update.
	''' </summary>
	Private Shared Function CreateDoorGroupDataAdapter() As DbDataAdapter
		Dim adapter As DbDataAdapter = GetNewDataAdapter()
		' SELECT command
		Dim selectCommand As DbCommand = GetNewCommand()
		' Insert command
		Dim insertCommand As DbCommand = GetNewCommand()
		' Update command
		Dim updateCommand As DbCommand = GetNewCommand()
		' Delete command
		Dim deleteCommand As DbCommand = GetNewCommand()
		' Select
		selectCommand.CommandText = "SELECT ID, Site_ID, DoorGroupType, Name, Number, '' as [Password], RegionalTimeZone, UseDaylightSavings, Deleted, SecurityLevel, LastUpdate, LastUpdateBy, [RowVersion] FROM BestDoorGroup WHERE Site_ID = @Site_ID AND Deleted = 0"
		' The select returns an empty string for Password, so passwords never enter the cached
		' rows; GetPassword reads them separately. Soft-deleted rows (Deleted = 1) are excluded.
		selectCommand.Connection = GetNewConnection()
		selectCommand.Parameters.Add(CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		adapter.SelectCommand = selectCommand
		' Insert
		insertCommand.CommandText = "InsertBestDoorGroup"
		insertCommand.CommandType = CommandType.StoredProcedure
		insertCommand.Parameters.Add(CreateParameter("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@DoorGroupType", Valvivio.Enums.DbDataType.Int, 4, "DoorGroupType", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Name", Valvivio.Enums.DbDataType.NVarChar, 33, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Password", Valvivio.Enums.DbDataType.NVarChar, 21, "Password", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@RegionalTimeZone", Valvivio.Enums.DbDataType.NVarChar, 50, "RegionalTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@UseDaylightSavings", Valvivio.Enums.DbDataType.Bit, 1, "UseDaylightSavings", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Deleted", Valvivio.Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		adapter.InsertCommand = insertCommand
		' Update
		updateCommand.CommandText = "UpdateBestDoorGroup"
		updateCommand.CommandType = CommandType.StoredProcedure
		updateCommand.Parameters.Add(CreateParameter("@Name", Valvivio.Enums.DbDataType.NVarChar, 33, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Password", Valvivio.Enums.DbDataType.NVarChar, 21, "Password", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@RegionalTimeZone", Valvivio.Enums.DbDataType.NVarChar, 50, "RegionalTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@UseDaylightSavings", Valvivio.Enums.DbDataType.Bit, 1, "UseDaylightSavings", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Deleted", Valvivio.Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		' The key and RowVersion are bound to the Original row version, so they carry the values
		' last read from the server rather than edited ones.
		updateCommand.Parameters.Add(CreateParameter("@Original_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
		adapter.UpdateCommand = updateCommand
		' Delete
		deleteCommand.CommandText = "sp_deleteBestDoorGroup"
		deleteCommand.CommandType = CommandType.StoredProcedure
		' Allows the delete procedure up to 300 seconds before the command times out.
		deleteCommand.CommandTimeout = 300
		' Deleted rows have no Current version, so the key must come from the Original version.
		deleteCommand.Parameters.Add(CreateParameter("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
		' Has no source column, so the adapter never fills it; Delete sets its value on the shared
		' command before each row deletion.
		deleteCommand.Parameters.Add(CreateParameter("@principalID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16))
		adapter.DeleteCommand = deleteCommand
		Return adapter
	End Function
#End Region
#Region " Public Procedures "
#Region " Read "
	''' <summary>
	''' Returns quietly without changes when the database is marked unreachable or no schema can be
	''' obtained. When keepChanges is set, modifiedIDs lists rows edited locally that must survive
	''' even if the server has soft-deleted them.
	''' </summary>
	Public Shared Sub Populate(ByVal siteID As System.Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of System.Guid) = Nothing)
		If DatabaseState.CanConnect Then
			If table.Columns.Count <> 0 OrElse FillSchema(table) Then
				' Clone copies the columns and primary key, which Rows.Find below relies on, and
				' filling a separate table keeps the cached rows' RowState untouched.
				Dim tempTable As DataTable = ds.Tables(tableName).Clone
				Dim deletedRows As IEnumerable(Of DataRow)
				Dim rowsToRefresh As List(Of DataRow)
				' The lock below is needed because @Site_ID is set on the shared select command;
				' without it two sites could be filled with each other's parameter.
				Dim changedRowTable, unchangedRowTable As DataTable
				' Select rows to refresh
				SyncLock theAdapter.SelectCommand
					' Fill Parameters
					theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
					' Fill temporary data table (to preserve RowState)
					Try
						theAdapter.SelectCommand.Connection.Open()
					Catch ex As Exception
						' A failed open marks the database unreachable for all later calls until
						' something resets the flag.
						ErrorManagement.LogError(ex.ToString)
						DatabaseState.CanConnect = False
						Exit Sub
					End Try
					Try
						' Fill accepts changes, so every fetched row arrives with RowState
						' Unchanged, which the refresh query below depends on.
						theAdapter.Fill(tempTable)
					Finally
						theAdapter.SelectCommand.Connection.Close()
					End Try
				End SyncLock
				' Find deleted rows
				deletedRows = From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso _
				Equals(row("Site_ID"), siteID)
				' The main select skips soft-deleted rows, so locally modified rows deleted on the
				' server would look removed; they are fetched again here without the Deleted
				' filter.
				If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
					Dim sbNotDeletedRows As New System.Text.StringBuilder
					For Each id As Guid In modifiedIDs
						If tempTable.Rows.Find(id) Is Nothing Then
							sbNotDeletedRows.Append(String.Format("'{0}',", id.ToString))
						End If
					Next
					If sbNotDeletedRows.Length > 0 Then
						' Drops the trailing comma, so two IDs give "'id1','id2'" for the IN list.
						sbNotDeletedRows.Remove(sbNotDeletedRows.Length - 1, 1)
						Using connection As DbConnection = GetNewConnection()
							Using undeletedDataAdapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Site_ID = @Site_ID AND ID IN ({2})", tableName, siteID, sbNotDeletedRows.ToString), connection)
								Try
									undeletedDataAdapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, siteID))
									connection.Open()
								Catch ex As Exception
									ErrorManagement.LogError(ex.ToString)
									DatabaseState.CanConnect = False
									Exit Sub
								End Try
								' Runs after the main fill, adding the soft-deleted rows to
								' tempTable alongside the live ones.
								undeletedDataAdapter.Fill(tempTable)
							End Using
						End Using
					End If
				End If
				' Find deleted rows from server
				For Each row As DataRow In deletedRows.ToArray
					' Rows in Added state were created locally and never saved, so their absence
					' on the server is expected and they are kept.
					If tempTable.Rows.Find(row("ID")) Is Nothing AndAlso row.RowState <> DataRowState.Added Then
						RaiseEvent DoorGroupDeleted(row("ID"))
						SyncLock ds.Tables(tableName)
						' ToArray above snapshots the rows first, so removing from the table does
						' not disturb the loop.
						ds.Tables(tableName).Rows.Remove(row)
						End SyncLock
					End If
				Next
				' Find the maximum row version
				Dim maximumRowVersion As Long = Common.GetMaxRowVersion(deletedRows)
				' Find and upgrade changed rows
				rowsToRefresh = New List(Of DataRow)((From row In tempTable Where row.RowState = DataRowState.Unchanged AndAlso TimestampOperators.Compare(row("RowVersion"), maximumRowVersion) > 0))
				changedRowTable = ds.Tables(tableName).Clone
				unchangedRowTable = ds.Tables(tableName).Clone
				For Each row As DataRow In rowsToRefresh.ToArray
					Dim id As System.Guid = row("ID")
					' Re-runs the deferred query, finding the cached row with the same ID, if any.
					Dim actualRow As DataRow = deletedRows.FirstOrDefault(Function(x) Equals(x("ID"), id))
					If actualRow Is Nothing Then
						RaiseEvent RowAddedEvent(row, siteID, New EventArgs)
						changedRowTable.ImportRow(row)
						rowsToRefresh.Remove(row)
					Else
						' Without keepChanges every existing row goes to changedRowTable and is
						' merged with preserveChanges False, so server values replace local edits.
						If keepChanges AndAlso actualRow.RowState = DataRowState.Unchanged Then
							' If not changed on the client, use the data from the server
							unchangedRowTable.ImportRow(row)
						Else
							' If changed on the client, don't affect the already changed row
							' but import new data in to the data table
							changedRowTable.ImportRow(row)
						End If
					End If
				Next
				SyncLock ds.Tables(tableName)
					If unchangedRowTable.Rows.Count > 0 Then
						' Merging without preserveChanges overwrites both current and original
						' values, leaving these rows identical to the server.
						ds.Tables(tableName).Merge(unchangedRowTable, False, MissingSchemaAction.Ignore)
					End If
					If changedRowTable.Rows.Count > 0 Then
						' With preserveChanges True, Merge keeps the local current values but
						' takes the server's values as the originals, so the next update sends the
						' latest RowVersion.
						ds.Tables(tableName).Merge(changedRowTable, keepChanges, MissingSchemaAction.Ignore)
					End If
				End SyncLock
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                    ' Rows restored through the extra fetch are still soft-deleted; clearing the
                    ' flag keeps them alive and marks them modified so a later save writes them
                    ' back.
                    For Each modifiedRow As DataRow In (From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso (row("Deleted") = True And modifiedIDs.Contains(row("ID"))))
                        modifiedRow.Item("Deleted") = False
                    Next
                End If
            End If
        End If
	End Sub

    ''' <summary>
    ''' Same reconciliation as Populate for one door group, using its own connection instead of the
    ''' shared adapter, so no lock on the select command is needed.
    ''' </summary>
    Public Shared Sub Refresh(ByVal doorGroup_ID As System.Guid, Optional ByVal keepChanges As Boolean = False)
        If DatabaseState.CanConnect Then
            If table.Columns.Count <> 0 OrElse FillSchema(table) Then
                Dim tempTable As DataTable = ds.Tables(tableName).Clone
                Dim fetchedDataCollection As IEnumerable(Of DataRow)
                Dim rowsToRefresh As List(Of DataRow)
                Dim changedRowTable, unchangedRowTable As DataTable
                ' Select rows to refresh
                Using connection As DbConnection = GetNewConnection()
                    Using adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE ID = '{1}' AND Deleted = 0", tableName, doorGroup_ID.ToString), connection)
                        ' Fill temporary data table (to preserve RowState)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        adapter.Fill(tempTable)
                    End Using
                End Using
                ' Find fetched data
                fetchedDataCollection = From r In ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso _
                Equals(r("ID"), doorGroup_ID)
                ' Find rows removed from the server
                For Each data As DataRow In fetchedDataCollection.ToArray
                    ' tempTable holds at most the one live server row, so a miss means the group
                    ' was removed or soft-deleted on the server.
                    If tempTable.Rows.Find(data("ID")) Is Nothing Then
                        ' Handlers receive a detached copy of the values; the cached row stays in
                        ' the table.
                        Dim deletedData As DataRow = ds.Tables(tableName).NewRow
                        For Each column In ds.Tables(tableName).Columns
                            deletedData.Item(column) = data.Item(column)
                        Next
                        RaiseEvent RemovedFromDatabase(deletedData)
                    End If
                Next
                ' Find the maximum row version
                Dim maximumRowVersion As Long = Common.GetMaxRowVersion(fetchedDataCollection)
                ' Find and upgrade changed rows
                rowsToRefresh = New List(Of DataRow)((From r In tempTable Where r.RowState = DataRowState.Unchanged AndAlso TimestampOperators.Compare(r("RowVersion"), maximumRowVersion) > 0))
                changedRowTable = ds.Tables(tableName).Clone
                unchangedRowTable = ds.Tables(tableName).Clone
                For Each row As DataRow In rowsToRefresh.ToArray
                    Dim id As Object = row.Item("ID")
                    Dim actualRow As DataRow = fetchedDataCollection.FirstOrDefault(Function(x) Equals(x("ID"), id))
                    ' A server row with no cached counterpart is merged in without raising
                    ' RowAddedEvent.
                    If actualRow Is Nothing Then
                        changedRowTable.ImportRow(row)
                        rowsToRefresh.Remove(row)
                    Else
                        ' Unlike Populate, a locally unchanged row is always overwritten;
                        ' keepChanges only decides how locally edited rows are merged.
                        If actualRow.RowState = DataRowState.Unchanged Then
                            ' If not changed on the client, use the data from the server
                            unchangedRowTable.ImportRow(row)
                        Else
                            ' If changed on the client, don't affect the already changed row
                            ' but import new data in to the data table
                            changedRowTable.ImportRow(row)
                        End If
                    End If
                Next
                SyncLock ds.Tables(tableName)
                    If unchangedRowTable.Rows.Count > 0 Then
                        ds.Tables(tableName).Merge(unchangedRowTable, False, MissingSchemaAction.Ignore)
                    End If
                    If changedRowTable.Rows.Count > 0 Then
                        ds.Tables(tableName).Merge(changedRowTable, keepChanges, MissingSchemaAction.Ignore)
                    End If
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the shared helper, which reads the value for the given site from the database
    ''' table.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal siteID As System.Guid) As Long
		Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
	End Function

	''' <summary>
	''' Refreshes the cache first; the returned query is deferred, so a new wrapper is built for
	''' each row every time the result is enumerated.
	''' </summary>
	Public Shared Function GetBestDoorGroups(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.BestDoorGroup)
		' Retrieve latest changes for the site
		Populate(site.ID)
		' Reads the cache at enumeration time, skipping rows marked Deleted in the DataTable.
		Return From row As DataRow In ds.Tables(tableName).Rows
			   Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Site_ID"), Guid) = site.ID
			   Select New Valvivio.BestDoorGroup(row, site)
	End Function
#End Region
#Region " Create "
	''' <summary>
	''' Returns a row from the shared CreateRow helper using this table's schema.
	''' </summary>
	Public Shared Function Create() As DataRow
		Return CreateRow(tableName)
	End Function
#End Region
#Region " Delete "
    Public Shared Sub Delete(ByVal row As DataRow)
        ' The cast throws if the thread principal is not a ValvivioPrincipal, and in that case no
        ' delete is attempted.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
        ' The principal ID stays on the shared command until the next call to Delete.
        DeleteRow(row)
    End Sub
#End Region
#Region " Add "
    ''' <summary>
    ''' Delegates to AddRow with this table's name.
    ''' </summary>
    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub
#End Region
#Region " Saves "
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' A detached row without an Original version has never been stored, so it is added first
        ' and the adapter sees it as Added and runs the insert procedure.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            AddRow(row, tableName, True)
        End If
        ' Runs inside the caller's transaction using the commands built in
        ' CreateDoorGroupDataAdapter.
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Batch form; unlike the single-row overload it does not add detached rows first.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub
#End Region
#Region " AcceptChanges "
    ''' <summary>
    ''' Delegates to the shared helper, which accepts the pending changes once a save has succeeded.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub
#End Region
#Region " Other Useful Functions "
	''' <summary>
	''' Reads straight from the database, not the cache; returns Nothing when offline and an empty
	''' string when the connection fails or no row matches.
	''' </summary>
	Public Shared Function GetName(ByVal id As System.Guid) As String
		If Not DatabaseState.CanConnect Then Return Nothing
		Using con As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand("SELECT Name FROM BestDoorGroup WHERE ID = @ID", con)
			cmd.Parameters.Add(CreateParameterWithValue("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, id))
			If Not OpenConnection(con) Then Return String.Empty
			Using reader As DbDataReader = cmd.ExecuteReader()
				If reader.Read Then
					Return CStr(reader("Name"))
				End If
			End Using
		End Using
		Return String.Empty
	End Function

	''' <summary>
	''' Uses the caller's connection, which must already be open, and leaves it open; returns an
	''' empty string when no row matches.
	''' </summary>
	Public Shared Function GetName(ByVal id As System.Guid, ByVal connection As DbConnection) As String
		Dim name As String = String.Empty
		Using cmd As DbCommand = GetNewCommand("SELECT Name FROM BestDoorGroup WHERE ID = @ID", connection)
			cmd.Parameters.Add(CreateParameterWithValue("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, id))
			Using reader As DbDataReader = cmd.ExecuteReader()
				If reader.Read Then name = CStr(reader("Name"))
			End Using
		End Using
		Return name
	End Function

	''' <summary>
	''' The password is read from the database each time because the cached rows never hold it;
	''' returns Nothing when offline, when the connection fails or when no row matches.
	''' </summary>
	Public Shared Function GetPassword(ByVal id As System.Guid) As Security.SecureString
		If Not DatabaseState.CanConnect Then Return Nothing
		Using con As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand("SELECT Password FROM BestDoorGroup WHERE ID = @ID", con)
			cmd.Parameters.Add(CreateParameterWithValue("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, id))
			If Not OpenConnection(con) Then Return Nothing
			Using reader As DbDataReader = cmd.ExecuteReader()
				If reader.Read Then
					Return CStr(reader("Password")).ToSecureString
				End If
			End Using
		End Using
		Return Nothing
	End Function

	Public Shared Function HasBestDoorGroups() As Boolean
		' In a Boolean function Nothing converts to False, so an unreachable database reads as
		' having no door groups.
		If Not DatabaseState.CanConnect Then Return Nothing
		Using con As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand("SELECT TOP 1 * FROM BestDoorGroup WHERE Deleted = 0", con)
			If Not OpenConnection(con) Then Return False
			Using reader As DbDataReader = cmd.ExecuteReader
				Return reader.HasRows
			End Using
		End Using
	End Function

	Public Shared Function HasBestGSeriesDoorGroups() As Boolean
		If Not DatabaseState.CanConnect Then Return Nothing
		' Same existence check as HasBestDoorGroups, restricted to DoorGroupType 300.
		Using con As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand(String.Format("SELECT TOP 1 * FROM BestDoorGroup WHERE Deleted = 0 AND DoorGroupType = {0}", 300), con)
			If Not OpenConnection(con) Then Return False
			Using reader As DbDataReader = cmd.ExecuteReader
				Return reader.HasRows
			End Using
		End Using
	End Function
#End Region
#End Region
#Region " Event Handlers "
	''' <summary>
	''' Handles the table's RowChanged event, passing selected additions on through the RowChanged
	''' event.
	''' </summary>
	Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
		' Rows added in Added state have no Original version, so only rows that arrive already
		' accepted are forwarded, such as those brought in by Merge or Fill.
		If e.Action = DataRowAction.Add AndAlso e.Row.HasVersion(DataRowVersion.Original) Then
			RaiseEvent RowChanged(sender, e)
		End If
	End Sub
#End Region
End Class
End Namespace
