Imports System.Data.Common
Imports System.Collections.Generic
Imports Valvivio.Enums
Imports System.Data.SqlClient

Namespace DAL
	Friend Class CommandAction

		Private Shared tableName As String = "CommandAction"
		Private Shared table As DataTable
		Private Shared theAdapter As DbDataAdapter = CreateDataAdapter() ' adapter is initialized when class is shared and thread safe

		''' <summary>
		''' The shared constructor runs once, so the handler stays attached for as long as the class
		''' is loaded.
		''' </summary>
		Shared Sub New()
			' create empty table and schema if it does not exist
			table = CreateTableAndFillSchema(tableName)
			' check for events in other libraries
			AddHandler JoinTransactionSettingsCommandActions.RowDeletedEvent, AddressOf CommandActionJoinRowDeletedHandler
		End Sub

		Private Shared Function CreateDataAdapter() As DbDataAdapter

			Dim adapter As DbDataAdapter = GetNewDataAdapter()
			' each adapter has 4 commands associated with it
			Dim selectCommand As DbCommand = GetNewCommand()
			Dim insertCommand As DbCommand = GetNewCommand()
			Dim updateCommand As DbCommand = GetNewCommand()
			Dim deleteCommand As DbCommand = GetNewCommand()

			' The SELECT comand Text
			selectCommand.CommandText = "SELECT CommandAction.* FROM CommandAction INNER JOIN TransactionSettingsCommandActions ON CommandAction.ID = TransactionSettingsCommandActions.CommandAction_ID WHERE TransactionSettingsCommandActions.TransactionSettings_ID = @TransactionSettings_ID ORDER BY Command"
			selectCommand.Connection = GetNewConnection()
			selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			adapter.SelectCommand = selectCommand

			' The INSERT statement
			insertCommand.CommandText = "InsertCommandAction"
			insertCommand.CommandType = CommandType.StoredProcedure
			insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			insertCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			insertCommand.Parameters.Add(CreateParameter("@Command", DbDataType.NVarChar, 255, "Command", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			adapter.InsertCommand = insertCommand

			' The UPDATE command
			updateCommand.CommandText = "UpdateCommandAction"
			updateCommand.CommandType = CommandType.StoredProcedure
			updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			updateCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			updateCommand.Parameters.Add(CreateParameter("@Command", DbDataType.NVarChar, 255, "Command", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
			' The Original version sends the key and row version as they were loaded, not any
			' edited values.
			updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
			updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
			adapter.UpdateCommand = updateCommand

			'The DELETE Command
			deleteCommand.CommandText = "DELETE FROM CommandAction WHERE ID = @Original_ID"
			' The row is matched by ID alone, with no row version check.
			deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
			adapter.DeleteCommand = deleteCommand

			Return adapter

		End Function


		' populate brings table up to date with database
		Public Shared Sub Populate(ByVal transactionSettingsID As Guid, _
			Optional ByVal keepChanges As Boolean = False, _
			Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

			Dim joinedRows As IEnumerable(Of DataRow)

			If DbExtensions.DatabaseState.CanConnect Then

				' make sure schema is up-to-date and in-sync with database
				If table.Columns.Count = 0 Then
					' try to fill schema
					If FillSchema(table) = False Then
						' not able to fill schema because table doesn't exist on server
						Return
					End If
				End If

				' Clone copies the schema and primary key but no rows, so Rows.Find works on the
				' fill result.
				Dim serverTable As DataTable = ds.Tables(tableName).Clone

				' limit scope of SyncLock to just the Fill operation
				SyncLock theAdapter.SelectCommand
					' add parameter as a value
					theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

					' open connection, fill table and close connection
					Try
						theAdapter.SelectCommand.Connection.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString)
						' This marks the database as unreachable so later calls skip the load. The
						' data set is left unchanged.
						DbExtensions.DatabaseState.CanConnect = False
						Return
					End Try

					' fill table 
					Try
						theAdapter.Fill(serverTable)
					Finally
						' close the command again
						theAdapter.SelectCommand.Connection.Close()
					End Try
				End SyncLock

				' join tables together
				joinedRows = From row In ds.Tables(tableName) _
					Where row.RowState <> DataRowState.Deleted _
					Join tsRow In ds.Tables("TransactionSettingsCommandActions") _
					On row("ID") Equals tsRow("CommandAction_ID", Common.LoadedVersion(tsRow)) _
					Where Equals(tsRow("TransactionSettings_ID", Common.LoadedVersion(tsRow)), transactionSettingsID) _
					Select row

				' if modifiedIds is set, then delete any rows in dataset matching modifiedIDs that don't exist in server table
				If (keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0) Then
					' These are locally modified rows. The event below is raised only for those
					' that no longer exist on the server.
					Dim deletedRows As DataRow() = (From row As DataRow _
														In joinedRows _
													Where modifiedIDs.Contains(CType(row("ID"), Guid))).ToArray
					For Each dRow As DataRow In deletedRows
						If serverTable.Rows.Find(dRow("ID")) Is Nothing Then
							' create new empty row so values can be obtained from deleted row
							Dim newDRow As DataRow = ds.Tables(tableName).NewRow
							For Each col As DataColumn In ds.Tables(tableName).Columns
								newDRow(col) = dRow(col)
							Next
							RaiseEvent ModifiedRowDeletedEvent(newDRow)
						End If
					Next
				End If

				' delete any rows that are not in server table but are in the dataset
				For Each row As DataRow In joinedRows.ToArray
					' Rows in the Added state exist only locally and have not been saved yet, so
					' their absence from the server result does not mean they were deleted there.
					If serverTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
						RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
						SyncLock ds.Tables(tableName)
						ds.Tables(tableName).Rows.Remove(row)
						End SyncLock
					End If
				Next

				' save the max row version before a merge
				Dim maxRowVersion As Long = Common.GetMaxRowVersion(joinedRows)

				' merge changes from server table into dataset
				Dim rowsToMerge As New List(Of DataRow)(From r As DataRow In serverTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
				Dim modifiedRowsToAdd As New List(Of DataRow)
				' This loops over a copy because matching rows are removed from rowsToMerge inside
				' the loop.
				For Each row As DataRow In rowsToMerge.ToArray
					Dim rowID As Guid = CType(row("ID"), Guid)
					Dim existingRow As DataRow = joinedRows.FirstOrDefault(Function(x) Equals(x("ID"), rowID))
					' if existing row is nothing then need to also raise RowAdded event
					If existingRow Is Nothing Then
						' The row still belongs to serverTable here, because the merge into the
						' data set happens later.
						RaiseEvent RowAddedEvent(row, EventActionType.CommandAction, transactionSettingsID)
					ElseIf keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
						' if rows with keepchanges = true then don't merge rows
						modifiedRowsToAdd.Add(row)
						rowsToMerge.Remove(row)
					End If

				Next

				SyncLock ds.Tables(tableName)
					If modifiedRowsToAdd.Count > 0 Then
						ds.Merge(modifiedRowsToAdd.ToArray, False, MissingSchemaAction.Ignore)
					End If
					If rowsToMerge.Count > 0 Then
						ds.Merge(rowsToMerge.ToArray, keepChanges, MissingSchemaAction.Ignore)
					End If
				End SyncLock


			End If

		End Sub

		Public Shared Function Create() As DataRow

			Return CreateRow(tableName)

		End Function

		Public Shared Sub Add(ByVal row As DataRow)

			AddRow(row, tableName)

		End Sub

		Public Shared Sub Delete(ByVal row As DataRow)

			DeleteRow(row)

		End Sub

		Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

			' if row has not been added to dataset, and if it has never been updated, then add it to dataset on save
			If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
				ds.Tables(tableName).Rows.Add(row)
			End If

			Common.Save(row, theAdapter, transaction)

		End Sub

		Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

			' if row has not been added to dataset, and if it has never been updated, then add it to dataset on save
			For Each row In rows
				If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
					ds.Tables(tableName).Rows.Add(row)
				End If
			Next

			Common.Save(rows, theAdapter, transaction)

		End Sub

		Public Shared Sub AcceptChanges(ByVal row As DataRow)

			Common.AcceptChanges(row)

		End Sub

		Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

			Common.AcceptChanges(rows)

		End Sub


		''' <summary>
		''' Find still returns rows in the Deleted state.
		''' </summary>
		Public Shared Function Find(ByVal id As Guid) As DataRow

			' allow row to be found even if marked for deletion

			Return ds.Tables(tableName).Rows.Find(id)

		End Function

		Public Shared Function GetMaxRowVersion( _
			ByVal transactionsettingsID As Guid) As Long

			Dim j = From row In ds.Tables("CommandAction") _
				Join tsRow In ds.Tables("TransactionSettingsCommandActions") _
					On row("ID", Common.LoadedVersion(row)) Equals tsRow("CommandAction_ID", Common.LoadedVersion(tsRow)) _
				Where CType(tsRow("TransactionSettings_ID", Common.LoadedVersion(tsRow)), Guid) = transactionsettingsID

			Return Common.GetMaxRowVersion(From j1 In j Select j1.row)

		End Function


		''' <summary>
		''' Rows.Remove drops the rows from the data set without marking them deleted, so a later
		''' Save sends no DELETE for them.
		''' </summary>
		Friend Shared Sub CommandActionJoinRowDeletedHandler( _
			ByVal transactionSettingsID As Guid, ByVal commandActionID As Guid)

			Dim rowsToDelete() As DataRow = (From row As DataRow _
				In ds.Tables(tableName) _
				Where row.RowState <> DataRowState.Deleted AndAlso Equals(row!ID, commandActionID) _
				Select row).ToArray

			For Each row As DataRow In rowsToDelete

				RaiseEvent RowDeletedEvent(CType(row("ID"), Global.System.Guid), _
					New Global.System.EventArgs)
				ds.Tables(tableName).Rows.Remove(row)
			Next

		End Sub

		Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal type As EventActionType, _
		ByVal transactionSettingsID As Guid)
		Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As Global.System.EventArgs)
		Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

	End Class

End Namespace
