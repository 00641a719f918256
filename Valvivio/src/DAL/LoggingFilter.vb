Option Explicit On

Imports System.Data.Common

Namespace DAL
Friend Class LoggingFilter
	''' <summary>
	''' Indicates that a row has been added to the dataset.
	''' </summary>
	Public Shared Event RowAddedEvent(row As DataRow, e As EventArgs)
	''' <summary>
	''' Indicates that a loggingfilter has been deleted from the dataset.
	''' </summary>
	Public Shared Event RowDeletedEvent(id As Guid, e As EventArgs)
	''' <summary>
	''' Indicates that a modified loggingfilter has been deleted from the dataset.
	''' </summary>
	Public Shared Event ModifiedRowDeletedEvent(row As DataRow)

	''' <summary>
	''' Shared fields initialize in declaration order, and the table initializer below uses this
	''' name, so it must stay first.
	''' </summary>
	Private Shared tableName As String = "LoggingFilter"
	Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()
	Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

	''' <summary>
	''' Creates the DataAdapter for this table.
	''' </summary>
	Private Shared Function CreateDataAdapter() As DbDataAdapter
		Dim adapter As DbDataAdapter = Common.GetNewDataAdapter

		Dim commandSelect As DbCommand = Common.GetNewCommand
		Dim commandInsert As DbCommand = Common.GetNewCommand
		Dim commandUpdate As DbCommand = Common.GetNewCommand
		Dim commandDelete As DbCommand = Common.GetNewCommand

		commandSelect.CommandText = "SELECT * FROM LoggingFilter WHERE TransactionSettings_ID = @TransactionSettings_ID"
		commandSelect.Connection = Common.GetNewConnection
		commandSelect.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		adapter.SelectCommand = commandSelect

		commandInsert.CommandText = "InsertLoggingFilter"
		commandInsert.CommandType = CommandType.StoredProcedure
		commandInsert.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
		commandInsert.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		commandInsert.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		commandInsert.Parameters.Add(Common.CreateParameter("@LoggingSettingsOn_ID", Enums.DbDataType.UniqueIdentifier, 16, "LoggingSettingsOn_ID", DataRowVersion.Current, True, ParameterDirection.Input))
		commandInsert.Parameters.Add(Common.CreateParameter("@LoggingSettingsOff_ID", Enums.DbDataType.UniqueIdentifier, 16, "LoggingSettingsOff_ID", DataRowVersion.Current, True, ParameterDirection.Input))
		adapter.InsertCommand = commandInsert

		commandUpdate.CommandText = "UpdateLoggingFilter"
		commandUpdate.CommandType = CommandType.StoredProcedure
		commandUpdate.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		commandUpdate.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		commandUpdate.Parameters.Add(Common.CreateParameter("@LoggingSettingsOn_ID", Enums.DbDataType.UniqueIdentifier, 16, "LoggingSettingsOn_ID", DataRowVersion.Current, True, ParameterDirection.Input))
		commandUpdate.Parameters.Add(Common.CreateParameter("@LoggingSettingsOff_ID", Enums.DbDataType.UniqueIdentifier, 16, "LoggingSettingsOff_ID", DataRowVersion.Current, True, ParameterDirection.Input))
		' The update passes the ID and RowVersion as loaded, not as edited.
		commandUpdate.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
		commandUpdate.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
		adapter.UpdateCommand = commandUpdate

		commandDelete.CommandText = "sp_deleteLoggingFilter"
		commandDelete.CommandType = CommandType.StoredProcedure
		' The delete is keyed on the original TransactionSettings_ID, not on the row ID.
		commandDelete.Parameters.Add(Common.CreateParameter("@transactionSettingsID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		adapter.DeleteCommand = commandDelete
		Return adapter
	End Function

	''' <summary>
	''' Fills the dataset with LoggingFilters from the database.
	''' </summary>
	Public Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
		If Not DbExtensions.DatabaseState.CanConnect Then
			Return
		End If
		' The schema fill at type initialization may have failed, so it is retried here.
		If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
			Return
		End If
		' Clone copies the schema, including the primary key that Rows.Find below relies on.
		Dim tempTable As DataTable = Common.ds.Tables(tableName).Clone
		' The adapter, command and connection are shared by all callers, so setting the parameter
		' and filling must not interleave.
		SyncLock theAdapter.SelectCommand
			theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
			Try
				theAdapter.SelectCommand.Connection.Open()
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString)
				' This marks the database as unreachable, so later calls return at the first
				' check. Returning here also releases the lock.
				DbExtensions.DatabaseState.CanConnect = False
				Return
			End Try
			Try
				theAdapter.Fill(tempTable)
			Finally
				theAdapter.SelectCommand.Connection.Close()
			End Try
		End SyncLock
		' This query is deferred, so each use re-reads the table. After the removals below it no
		' longer yields the removed rows.
		Dim filteredRows As IEnumerable(Of DataRow) = From row As DataRow In Common.ds.Tables(tableName) Where Object.Equals(row("TransactionSettings_ID"), transactionSettingsID) Select row
		If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
			' A modified local row that no longer exists in the database is copied to a detached
			' row first, because the loop below removes the original. Handlers then still receive
			' its values.
			Dim modifiedRows As DataRow() = filteredRows.Where(Function(row As DataRow) modifiedIDs.Contains(CType(row("ID"), Guid))).ToArray
			For Each row As DataRow In modifiedRows
				If tempTable.Rows.Find(row("ID")) Is Nothing Then
					Dim deletedRow As DataRow = Common.ds.Tables(tableName).NewRow
					For Each col As DataColumn In Common.ds.Tables(tableName).Columns
						deletedRow(col) = row(col)
					Next
					RaiseEvent ModifiedRowDeletedEvent(deletedRow)
				End If
			Next
		End If
		' ToArray takes a snapshot, since removing rows while enumerating the table itself would
		' break the loop.
		For Each row As DataRow In filteredRows.ToArray
			' A row missing from the database result is dropped locally, unless it was added here
			' and not yet saved. The event is raised before the row is removed.
			If tempTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
				RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
				SyncLock Common.ds.Tables(tableName)
				Common.ds.Tables(tableName).Rows.Remove(row)
				End SyncLock
			End If
		Next
		' This maximum is computed after the removals. Only database rows with a higher RowVersion
		' count as new or changed. For example, with a local maximum of 500, a fetched row at 480
		' is skipped and one at 520 is merged.
		Dim maxRowVersion As Long = Common.GetMaxRowVersion(filteredRows)
		Dim newRows As New List(Of DataRow)(From row As DataRow In tempTable Where TimestampOperators.Compare(row.Item("RowVersion"), maxRowVersion) > 0)
		Dim unchangedRows As New List(Of DataRow)
		For Each row As DataRow In newRows.ToArray
			Dim id As Guid = CType(row("ID"), Guid)
			Dim unchangedRow As DataRow = filteredRows.FirstOrDefault(Function(x As DataRow) Object.Equals(x("ID"), id))
			If unchangedRow Is Nothing Then
				RaiseEvent RowAddedEvent(row, New EventArgs)
			ElseIf keepChanges AndAlso unchangedRow.RowState = DataRowState.Unchanged Then
				unchangedRows.Add(row)
				newRows.Remove(row)
			End If
		Next
		SyncLock Common.ds.Tables(tableName)
			If unchangedRows.Count > 0 Then
				Common.ds.Merge(unchangedRows.ToArray, False, MissingSchemaAction.Ignore)
			End If
			If newRows.Count > 0 Then
				' The merge keeps local changes only when keepChanges is set.
				Common.ds.Merge(newRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
			End If
		End SyncLock
		LoggingSettings.Populate(transactionSettingsID, keepChanges, Nothing)
		' Logging reasons are loaded only while their table is empty.
		If Common.ds.Tables("LoggingReason").Rows.Count = 0 Then
			LoggingReason.Populate(False, Nothing)
		End If
	End Sub

	''' <summary>
	''' Gets a LoggingFilter object for a transaction setting.
	''' </summary>
	Public Shared Function GetLoggingFilter(transactionSettings As Valvivio.TransactionSettings) As Valvivio.LoggingFilter
		If Not DbExtensions.DatabaseState.CanConnect Then
			Return Nothing
		End If
		Populate(transactionSettings.ID, False, Nothing)
		If table.Columns.Count = 0 Then
			Return Nothing
		End If
		' The table is shared by all transaction settings. If it holds rows only for other
		' settings, a new filter is returned as for an empty table.
		If Common.ds.Tables(tableName).Rows.Count = 0 Then Return New Valvivio.LoggingFilter(transactionSettings)
		Return If((From row As DataRow In Common.ds.Tables(tableName) Where Object.Equals(row("TransactionSettings_ID"), transactionSettings.ID) Select New Valvivio.LoggingFilter(row, transactionSettings)).ElementAtOrDefault(0), New Valvivio.LoggingFilter(transactionSettings))
	End Function

	''' <summary>
	''' Creates and returns an empty DataRow.
	''' </summary>
	Public Shared Function Create() As DataRow
		Return Common.CreateRow(tableName)
	End Function

	''' <summary>
	''' Adds the row to the DataSet.
	''' </summary>
	Public Shared Sub Add(row As DataRow)
		Common.AddRow(row, tableName)
	End Sub

	''' <summary>
	''' Get the row in the DataSet to be deleted and updates it in the database.
	''' </summary>
	Public Shared Sub Delete(row As DataRow)
		Common.DeleteRow(row)
	End Sub

	''' <summary>
	''' Applies the changes to the DataSet for the specified row and updates the database.
	''' </summary>
	Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
		' A row from Create that was never added is attached first, so the adapter sees it as an
		' insert.
		If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
			Common.ds.Tables(tableName).Rows.Add(row)
		End If
		Common.Save(row, theAdapter, transaction)
	End Sub

	''' <summary>
	''' Applies the changes to the DataSet for the specified rows and updates the database.
	''' </summary>
	Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
		For Each row As DataRow In rows
			If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
				Common.ds.Tables(tableName).Rows.Add(row)
			End If
		Next
		Common.Save(rows, theAdapter, transaction)
	End Sub

	''' <summary>
	''' AcceptChanges during certain type of update.
	''' </summary>
	Public Shared Sub AcceptChanges(row As DataRow)
		Common.AcceptChanges(row)
	End Sub

	''' <summary>
	''' AcceptChanges during certain type of update.
	''' </summary>
	Public Shared Sub AcceptChanges(rows As DataRow())
		Common.AcceptChanges(rows)
	End Sub

	''' <summary>
	''' Finds and returns a LoggingFilter DataRow, based on its id.
	''' </summary>
	Public Shared Function Find(id As Guid) As DataRow
		Return Common.ds.Tables(tableName).Rows.Find(id)
	End Function

	''' <summary>
	''' Gets the maximum value of RowVersion for this table.
	''' </summary>
	Public Shared Function GetMaxRowVersion(transactionsettingsID As Guid) As Long
		Return Common.GetMaxRowVersion(tableName, "TransactionSettings_ID", transactionsettingsID)
	End Function

End Class
End Namespace
