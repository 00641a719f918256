' Keeps an in-memory table of door-group schedule rows in step with the database, one door group
' at a time, and raises a shared event when rows for a group appear or disappear. A shared
' adapter, built once when the class is first used, holds a select filtered by door group, insert
' and update stored procedures, and a delete batch; Save hands that adapter to the common save
' code. Populate fills a schema-only copy of the table from the database, reconciles it with the
' rows already held for the group (optionally keeping local edits for time zones listed in
' modifiedIDs), merges it in, and raises Delete and Add events for rows that left or arrived.
' GetDoorGroupSchedules calls Populate before reading, while Create, Add, Delete, Find and
' AcceptChanges work on the held rows through common helpers.
Option Explicit On
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
Friend Class DoorGroupSchedule
	Public Shared Event DoorGroupScheduleChanged(ByVal e As DataRowChangeEventArgs, ByVal keepChanges As Boolean)
	Private Shared theAdapter As DbDataAdapter = CreateGatewayDataAdapter()
	Private Shared tableName As String = "DoorGroupSchedules"
	''' <summary>
	''' Shared field initializers run in declaration order, so this must stay below tableName;
	''' placed above it, the call would receive Nothing.
	''' </summary>
	Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

	Shared Sub New()
		AddHandler table.RowChanged, AddressOf Row_Changed
	End Sub

	Private Shared Function CreateGatewayDataAdapter() As DbDataAdapter
		Dim gatewayDataAdapter As DbDataAdapter = GetNewDataAdapter()

		Dim selectCommand As DbCommand = GetNewCommand()
		' Each select loads a single door group, so a Populate call refreshes only that group's
		' rows.
		selectCommand.CommandText = "SELECT * FROM DoorGroupSchedules WHERE DoorGroup_ID = @DoorGroup_ID"
		selectCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		selectCommand.Connection = GetNewConnection()

		gatewayDataAdapter.SelectCommand = selectCommand

		Dim insertCommand As DbCommand = GetNewCommand()
		insertCommand.CommandText = "InsertDoorGroupSchedule"
		insertCommand.CommandType = CommandType.StoredProcedure
		insertCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@TimeZoneOnMode", DbDataType.Int, 4, "TimeZoneOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@PassageMode", DbDataType.Int, 4, "PassageMode", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

		gatewayDataAdapter.InsertCommand = insertCommand

		Dim updateCommand As DbCommand = GetNewCommand()
		updateCommand.CommandText = "UpdateDoorGroupSchedule"
		updateCommand.CommandType = CommandType.StoredProcedure
		' The key parameters take the Original version, so the procedure receives the key the row
		' was loaded with; current key values are not passed.
		updateCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@TimeZoneOnMode", DbDataType.Int, 4, "TimeZoneOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@PassageMode", DbDataType.Int, 4, "PassageMode", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

		gatewayDataAdapter.UpdateCommand = updateCommand

		Dim deleteCommand As DbCommand = GetNewCommand()
		' A deleted row matches only if its RowVersion is unchanged since load. In the same batch,
		' access levels of this door group's doors that used this time zone are set to the fixed ID
		' passed as @NA_TimeZone.
		deleteCommand.CommandText = "DELETE FROM DoorGroupSchedules WHERE DoorGroup_ID = @DoorGroup_ID AND TimeZone_ID = @TimeZone_ID AND [RowVersion] = @Original_RowVersion; " +
		                            "UPDATE EPlexGroupAccessLevel SET TimeZone_ID = @NA_TimeZone " +
		                            "FROM DoorGroup INNER JOIN EPlexDoor ON EPlexDoor.DoorGroup_ID = DoorGroup.ID " +
		                            "WHERE EPlexGroupAccessLevel.EPlexDoor_ID = EPlexDoor.ID AND EPlexDoor.DoorGroup_ID = @DoorGroup_ID AND EPlexGroupAccessLevel.TimeZone_ID = @TimeZone_ID;"

		deleteCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		deleteCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
		' This parameter carries a fixed value instead of a column binding, so every deleted row
		' sends the same ID.
		deleteCommand.Parameters.Add(CreateParameterWithValue("@NA_TimeZone", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))

		gatewayDataAdapter.DeleteCommand = deleteCommand

		Return gatewayDataAdapter
	End Function

	Public Shared Sub Populate(ByVal doorGroup_ID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
		If Not DatabaseState.CanConnect Then Exit Sub

		' The schema is loaded lazily; if it still cannot be read, Populate does nothing.
		If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

		' Clone copies columns and the primary key but no rows, which gives Rows.Find below a
		' keyed table to search.
		Dim tempTable As DataTable = ds.Tables(tableName).Clone()
		' The select command and its connection are shared, so setting @DoorGroup_ID, opening and
		' filling must happen under one lock or another thread could swap the parameter mid-fill.
		SyncLock theAdapter.SelectCommand
			theAdapter.SelectCommand.Parameters("@DoorGroup_ID").Value = doorGroup_ID
			Try
				theAdapter.SelectCommand.Connection.Open()
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString())
				DatabaseState.CanConnect = False
				' When the connection fails to open, no fill happens and later calls stop early
				' until CanConnect is set again.
				Exit Sub
			End Try

			Try
				theAdapter.Fill(tempTable)
			Finally
				theAdapter.SelectCommand.Connection.Close()
			End Try
		End SyncLock

		'Remove rows from the dataset table.
		Dim staleRows As New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID), Nothing, DataViewRowState.CurrentRows))
		' CurrentRows excludes deleted rows, so those are gathered separately; both sets are
		' compared against the fresh data below.
		staleRows.AddRange(ds.Tables(tableName).Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID), Nothing, DataViewRowState.Deleted))

		If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
			Dim keepRows As New List(Of DataRow)
			' GetChanges returns copies, so the rows in keepRows are not the held rows; matching
			' held rows are found again by key or picked from staleRows.
			Dim changes As DataTable = ds.Tables(tableName).GetChanges()
			If changes IsNot Nothing Then
				keepRows.AddRange(changes.Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID)))
				keepRows.AddRange(changes.Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID), Nothing, DataViewRowState.Deleted))
			End If

			For Each keepRow As DataRow In keepRows
				' Deleted rows have no current version and modified rows may have changed keys, so
				' both are matched on their original key.
				Dim version As DataRowVersion = If((keepRow.RowState = DataRowState.Deleted) Or (keepRow.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Current)
				Dim row As DataRow = tempTable.Rows.Find(New Object() {keepRow("DoorGroup_ID", version), keepRow("TimeZone_ID", version)})

				If row Is Nothing Then
					' A row edited locally but gone from the database is turned into an Added row
					' so a later save inserts it instead of updating a missing row.
					If Not (keepRow.RowState = DataRowState.Added) And Not (keepRow.RowState = DataRowState.Deleted) Then
						Dim hiddenRow As DataRow = ds.Tables(tableName).Rows.Find(New Object() {keepRow("DoorGroup_ID", version), keepRow("TimeZone_ID", version)})
						If hiddenRow IsNot Nothing Then
							Dim newRow As DataRow = ds.Tables(tableName).NewRow()
							For Each column As DataColumn In ds.Tables(tableName).Columns
								If Not column.ReadOnly Then newRow(column.ColumnName) = hiddenRow(column.ColumnName)
							Next
							' SetAdded works only on Unchanged rows, so the edits are first saved
							' in newRow, RejectChanges resets the state, and the values are copied
							' back afterwards; read-only columns are skipped because they cannot
							' be assigned.
							hiddenRow.RejectChanges()
							hiddenRow.SetAdded()
							For Each column As DataColumn In ds.Tables(tableName).Columns
								If Not column.ReadOnly Then hiddenRow(column.ColumnName) = newRow(column.ColumnName)
							Next
						End If
					ElseIf keepRow.RowState = DataRowState.Deleted Then
						' A local delete of a row the database no longer has is dropped from the
						' table, after the event, so no delete is sent for it.
						Dim deletedRow As DataRow = staleRows.FirstOrDefault(Function(x) x.RowState = DataRowState.Deleted AndAlso Equals(x("DoorGroup_ID", DataRowVersion.Original), keepRow("DoorGroup_ID", version)) AndAlso Equals(x("TimeZone_ID", DataRowVersion.Original), keepRow("TimeZone_ID", version)))
						If deletedRow IsNot Nothing Then
							RaiseEvent DoorGroupScheduleChanged(New DataRowChangeEventArgs(deletedRow, DataRowAction.Delete), keepChanges)
							SyncLock ds.Tables(tableName)
							ds.Tables(tableName).Rows.Remove(deletedRow)
							End SyncLock
						End If
					End If 'else don't care about added rows
				Else
					For Each column As DataColumn In ds.Tables(tableName).Columns
						' When the row still exists in the database, local values are written over
						' the fresh ones so they survive the merge.
						If Not column.ReadOnly AndAlso keepRow.RowState <> DataRowState.Deleted Then row(column.ColumnName) = keepRow(column.ColumnName)
					Next
				End If
			Next
		End If

		For Each staleRow As DataRow In staleRows.ToArray()
			' Rows removed in the pass above are now Detached and are skipped.
			If staleRow.RowState = DataRowState.Detached Then Continue For
			Dim version As DataRowVersion = If((staleRow.RowState = DataRowState.Deleted) Or (staleRow.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Current)
			Dim freshRow As DataRow = tempTable.Rows.Find(New Object() {staleRow("DoorGroup_ID", version), staleRow("TimeZone_ID", version)})
			' Example: held rows for time zones A and B (B deleted locally), database returns A
			' and C: B is removed with a Delete event, A is left to the merge, and C is reported
			' as added below.
			If freshRow Is Nothing And Not (staleRow.RowState = DataRowState.Added) Then
				' An unchanged row whose time zone is in modifiedIDs but which is missing from the
				' database is marked Added so it is inserted on the next save.
				If keepChanges AndAlso modifiedIDs.Contains(DirectCast(staleRow("TimeZone_ID", version), Guid)) And staleRow.RowState = DataRowState.Unchanged Then
					Dim updatedRow As DataRow = ds.Tables(tableName).Rows.Find(New Object() {staleRow("DoorGroup_ID", version), staleRow("TimeZone_ID", version)})
					If updatedRow IsNot Nothing Then
						updatedRow.SetAdded()
					End If
				Else
					RaiseEvent DoorGroupScheduleChanged(New DataRowChangeEventArgs(staleRow, DataRowAction.Delete), keepChanges)
					SyncLock ds.Tables(tableName)
					ds.Tables(tableName).Rows.Remove(staleRow)
					End SyncLock
				End If
			ElseIf freshRow IsNot Nothing Then
				' Only rows whose time zone is in modifiedIDs, while keepChanges is set, carry
				' their edited columns onto the fresh row; all others take the database values.
				If staleRow.RowState = DataRowState.Deleted OrElse Not keepChanges OrElse Not modifiedIDs.Contains(DirectCast(staleRow("TimeZone_ID", version), Guid)) Then Continue For
				For Each column As DataColumn In ds.Tables(tableName).Columns
					If Not column.ReadOnly AndAlso ColumnWasChanged(staleRow, column) Then
						freshRow(column.ColumnName) = staleRow(column.ColumnName)
					End If
				Next
			End If
		Next

		' Holds time zone IDs found in the database but not among the held rows; their Add events
		' wait until after the merge so Find returns the merged row.
		Dim addedRows As New List(Of Guid)
		For Each freshRow As Object In tempTable.Rows
			Dim freshDoorGroup_ID = freshRow("DoorGroup_ID")
			Dim TimeZone_ID = freshRow("TimeZone_ID")
			If staleRows.FirstOrDefault(Function(x)
											Dim version As DataRowVersion = If((x.RowState = DataRowState.Deleted) Or (x.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Current)
											Return x.RowState <> DataRowState.Detached AndAlso
													Equals(x("DoorGroup_ID", version), freshDoorGroup_ID) And
													Equals(x("TimeZone_ID", version), TimeZone_ID)
										End Function) Is Nothing Then
				addedRows.Add(DirectCast(TimeZone_ID, Guid))
			End If
		Next

		SyncLock ds.Tables(tableName)
			' With preserveChanges False the fresh values replace the held ones, and columns the
			' target lacks are ignored.
			ds.Tables(tableName).Merge(tempTable, False, MissingSchemaAction.Ignore)
		End SyncLock

		For Each TimeZone_ID As Guid In addedRows
			' The key is built from the doorGroup_ID parameter and each new time zone ID.
			RaiseEvent DoorGroupScheduleChanged(New DataRowChangeEventArgs(ds.Tables(tableName).Rows.Find(New Object() {doorGroup_ID, TimeZone_ID}), DataRowAction.Add), keepChanges)
		Next
	End Sub

	Public Shared Function GetDoorGroupSchedules(ByVal dg As Valvivio.DoorGroup) As IEnumerable(Of Valvivio.DoorGroupSchedule)
		Populate(dg.ID)
		' An empty result is returned when the schema could not be loaded.
		If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.DoorGroupSchedule)()

		' The query runs lazily, so wrappers are built and sorted by time zone name only when the
		' caller enumerates it.
		Return From row As DataRow In ds.Tables(tableName)
				Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("DoorGroup_ID"), dg.ID)
				Select x = New Valvivio.DoorGroupSchedule(row, dg)
				Order By x.TimeZone.Name
	End Function

	Public Shared Function Create(ByVal DoorGroup_ID As Guid, ByVal TimeZone_ID As Guid) As DataRow
		Dim row As DataRow = CreateRow(tableName, "DoorGroup_ID", DoorGroup_ID, "TimeZone_ID", TimeZone_ID)
		' CreateRow may return Nothing, in which case no defaults are set and Nothing is returned.
		If Not row Is Nothing Then
			row("TimeZoneOnMode") = EPlexTimeZoneMode.CardOnly
			row("PassageMode") = PassageMode.[None]
			row("SecurityLevel") = 0
			' The cast throws if the thread's principal is not a ValvivioPrincipal.
			row("LastUpdateBy") = DirectCast(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
			row("LastUpdate") = Utils.ConvertDateToUTCDate(Now)
		End If
		Return row
	End Function

	Public Shared Sub Delete(ByVal row As DataRow)
		DeleteRow(row)
	End Sub

	Public Shared Sub Add(ByVal row As DataRow)
		AddRow(row, tableName)
	End Sub

	''' <summary>
	''' Hands the row, the adapter built above and the caller's transaction to DAL.Common.Save.
	''' </summary>
	Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
		DAL.Common.Save(row, theAdapter, transaction)
	End Sub

	Public Shared Sub AcceptChanges(ByVal row As DataRow)
		DAL.Common.AcceptChanges(row)
	End Sub

	Public Shared Function GetMaxRowVersion() As Long
		Return DAL.Common.GetMaxRowVersion(tableName)
	End Function

	Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
		Dim addRow As Boolean = (e.Action = DataRowAction.Add) And (e.Row.RowState = DataRowState.Unchanged)
	End Sub

	Public Shared Function Find(ByVal DoorGroup_ID As Guid, ByVal TimeZone_ID As Guid) As DataRow
		' Rows.Find returns Nothing when no held row has this key; values are given in the same
		' order Populate uses.
		Return ds.Tables(tableName).Rows.Find(New Object() {DoorGroup_ID, TimeZone_ID})
	End Function
End Class
End Namespace
