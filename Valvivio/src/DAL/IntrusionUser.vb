Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.DAL.SqlClient
Imports Valvivio.DAL.Configuration
Imports Valvivio.DAL.Common

Namespace DAL
''' <summary>
''' Shared cache of intrusion panel users. All panels share one table in Common.ds, so every read
''' has to filter by Panel_ID.
''' </summary>
Friend Class IntrusionUser

	''' <summary>
	''' The name of the table in the data set.
	''' </summary>
	Private Shared tableName As String = "IntrusionUser"

	''' <summary>
	''' The DataAdapter responsible for transfer data to and from the database.
	''' </summary>
	Private Shared theAdapter As DbDataAdapter = CreateIntrusionUserDataAdapter()

	''' <summary>
	''' A reference to the IntrusionUser records returned
	''' from the database that are contained within the data set.
	''' </summary>
	Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

	Private Shared Function CreateIntrusionUserDataAdapter() As DbDataAdapter

		'Create the Adapter and set up the commands
		Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

		Dim selectCommand As DbCommand = GetNewCommand()
		Dim insertCommand As DbCommand = GetNewCommand()
		Dim updateCommand As DbCommand = GetNewCommand()
		Dim deleteCommand As DbCommand = GetNewCommand()

		' Set up the text commands

		selectCommand.CommandText = "SELECT * FROM IntrusionUser WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
		' This one connection is reused by every Populate call, which is why Populate locks on the
		' select command.
		selectCommand.Connection = GetNewConnection()

		selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))

		theAdapter.SelectCommand = selectCommand

		' Set up the Update commands
		insertCommand.CommandText = "InsertIntrusionUser"
		insertCommand.CommandType = CommandType.StoredProcedure
		insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@PIN", DbDataType.Int, 4, "PIN", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Description", DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, Data.ParameterDirection.Input))

		theAdapter.InsertCommand = insertCommand


		' Set up the Update commands
		updateCommand.CommandText = "UpdateIntrusionUser"
		updateCommand.CommandType = CommandType.StoredProcedure
		updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@PIN", DbDataType.Int, 4, "PIN", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Description", DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, Data.ParameterDirection.Input))
		' Original values are passed so the procedure gets the ID and RowVersion as loaded, even
		' if the row was edited locally since.
		updateCommand.Parameters.Add(CreateParameter("@Original_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, Data.ParameterDirection.Input))
		updateCommand.Parameters.Add(Valvivio.DAL.Common.CreateParameter("@Original_RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", System.Data.DataRowVersion.Original, False, System.Data.ParameterDirection.Input))

		theAdapter.UpdateCommand = updateCommand

		' Deletion is soft. The select skips Deleted = 1, so on the next Populate the row is gone
		' from the fetched set and is removed locally through UserRemoved.
		deleteCommand.CommandText = "Update IntrusionUser Set Deleted = 1 WHERE ID = @Original_ID"
		deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, Data.ParameterDirection.Input))

		' Add the DeleteCommand
		theAdapter.DeleteCommand = deleteCommand

		Return theAdapter

	End Function
	''' <summary>
	''' Gets the records from the database for the specified panel and 
	''' loads the data into the data set.
	''' </summary>
	''' <param name="panel">The ICU (unique identifier) for which the records are to be populated.</param>
	Public Shared Function GetIntrusionUsers(panel As ICU) As ObservableCollection(Of Valvivio.IntrusionUser)
		Dim theICU As ICU = panel

		Populate(theICU.ID)

		' Rows marked Deleted are skipped first, because reading a current value from a deleted
		' row throws.
		Dim results = Common.ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Panel_ID"), theICU.ID)).Select(Function(r) New Valvivio.IntrusionUser(r, theICU))
		Return New ObservableCollection(Of Valvivio.IntrusionUser)(results)
	End Function

	Public Shared Function Create() As DataRow

		Return Common.CreateRow(tableName)

	End Function

	Public Shared Sub Delete(ByVal row As DataRow)

		Common.DeleteRow(row)

	End Sub
	Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

		Common.Save(row, theAdapter, transaction)

	End Sub
	Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

		Common.Save(rows, theAdapter, transaction)

	End Sub

	Public Shared Sub Add(ByVal row As DataRow)

		Common.AddRow(row, tableName, True)

	End Sub

	Public Shared Sub AcceptChanges(ByVal row As DataRow)

		Common.AcceptChanges(row)

	End Sub
	Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

		Common.AcceptChanges(rows)

	End Sub

	''' <summary>
	''' keepChanges together with modifiedIDs controls whether local edits survive a refresh. Rows
	''' of other panels are not touched.
	''' </summary>
	Public Shared Sub Populate(ByVal icuID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

		If DatabaseState.CanConnect Then

			' Only want to fill the schema if no data is present. And we do this only once. If we do this for each fill call any changes that
			' have not been commited to the database will be lost.
			If table.Columns.Count <> 0 OrElse FillSchema(table) Then

				' Need to clone the table data otherwise the Merge will end up with duplicates. 
				Dim temp = Common.ds.Tables(tableName).Clone()

				' The adapter and its select command are shared. The lock keeps one caller from
				' changing @Panel_ID while another is filling.
				SyncLock theAdapter.SelectCommand
					theAdapter.SelectCommand.Parameters("@Panel_ID").Value = icuID
					Try
						theAdapter.SelectCommand.Connection.Open()
					Catch ex As Exception
						LogError(ex.ToString)
						' Once this is cleared, Populate and PINExists skip the database until the
						' flag is set again. Exit Sub inside SyncLock still releases the lock.
						DatabaseState.CanConnect = False
						Exit Sub
					End Try
					Try
						theAdapter.Fill(temp) ' fill the temp table rather then the real table to avoid clearing out the real table
					Finally
						' Fill leaves a connection open if it was already open before the call, so it
						' has to be closed here.
						theAdapter.SelectCommand.Connection.Close()
					End Try
				End SyncLock

				' This query is deferred. Every later use re-reads the live table, so after the
				' removals below it no longer contains the removed rows.
				Dim removingRows = Common.ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Panel_ID"), icuID))

				' First work our if any of the rows removed in the database have
				' been modified locally. And if they have raise a copy of them, as the row itself is removed below.
				If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
					For Each row As DataRow In removingRows.Where(Function(r) modifiedIDs.Contains(r("ID"))).ToArray
						' Find needs the primary key that Clone copied from the filled schema.
						If temp.Rows.Find(row("ID")) Is Nothing Then
							Dim newRow As DataRow = Common.ds.Tables(tableName).NewRow
							For Each col In Common.ds.Tables(tableName).Columns
								newRow(col) = row(col)
							Next
							RaiseEvent ModifiedUserRemoved(newRow, New EventArgs)
						End If
					Next
				End If

				' Now process any data that has been remove from the database by comparing it with what we have.
				For Each row As DataRow In removingRows.ToArray
					' Rows still in the Added state have not been saved yet, so their absence from
					' the database is expected and they are kept.
					If temp.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
						' No matching row found in the database so delete 
						RaiseEvent UserRemoved(row, New EventArgs)
						SyncLock Common.ds.Tables(tableName)
						Common.ds.Tables(tableName).Rows.Remove(row)
						End SyncLock
					End If
				Next

				' This is the highest RowVersion among the local rows still present for the panel.
				Dim maxRowVersion As Long = Common.GetMaxRowVersion(removingRows)

				' Only database rows newer than anything held locally are processed. For example,
				' with a local maximum of 2000, fetched rows at 1990 and 2005 give just the 2005
				' row.
				Dim newRows As New List(Of DataRow)(temp.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))

				Dim newTable As DataTable = Common.ds.Tables(tableName).Clone
				Dim changedTable As DataTable = Common.ds.Tables(tableName).Clone

				' ************************************************************************************************
				' Find the intrusion rows that are newly added, use the Unchanged ones for changed rows as those
				' are the real changes.
				For Each row As DataRow In newRows.ToArray
					Dim rowID = row("ID")
					Dim origRow = removingRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), rowID))

					' No local row has this ID, so it is a user added in the database.
					If origRow Is Nothing Then
						' No existing row found so this is a new IntrusionUser. There is no need to check if it
						' has been modified.
						RaiseEvent UserAdded(row, New EventArgs)
						newTable.ImportRow(row)
						' Removing from the list is allowed here because the loop walks a ToArray
						' copy.
						newRows.Remove(row)
					ElseIf keepChanges AndAlso origRow.RowState = DataRowState.Unchanged Then
						' This change came from the database and should be kept.
						changedTable.ImportRow(row)
					Else
						' The local row has been edited, or keepChanges is off. The merge below
						' decides whether local values win.
						newTable.ImportRow(row)
					End If
				Next

				' Need to lock on the table to prevent both GetChangesDuringFill 
				' and this method from making modificaitons to the table  at the same time.
				SyncLock Common.ds.Tables(tableName)
					If changedTable.Rows.Count > 0 Then
						' preserveChanges is False, so database values overwrite these rows. That
						' is acceptable because they had no local edits.
						Common.ds.Tables(tableName).Merge(changedTable, False, MissingSchemaAction.Ignore)
					End If

					If newTable.Rows.Count > 0 Then
						' When keepChanges is True, pending local edits on matching rows are kept
						' and only their original values are updated.
						Common.ds.Tables(tableName).Merge(newTable, keepChanges, MissingSchemaAction.Ignore)
					End If
				End SyncLock
			End If
		End If

	End Sub

	Public Shared Function GetMaxRowVersion(panelID As Guid) As Long
		Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
	End Function

	''' <summary>
	''' Soft-deleted users are not filtered out, so their PINs also count as taken. A result of
	''' False is also returned when the database is unreachable, so False does not confirm that a
	''' PIN is free.
	''' </summary>
	Friend Shared Function PINExists(pin As Integer, Panel_ID As Guid) As Boolean

		If DatabaseState.CanConnect Then

			Using connection As DbConnection = GetNewConnection
				Using command As DbCommand = GetNewCommand("SELECT * FROM [IntrusionUser] WHERE [PIN] = @PIN AND [Panel_ID] = @Panel_ID ", connection)

					command.Parameters.Add(CreateParameterWithValue("@PIN", Enums.DbDataType.Int, 4, pin))
					command.Parameters.Add(CreateParameterWithValue("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, Panel_ID))

					Try
						connection.Open()
					Catch e As Exception
						LogError(e.ToString)
						DatabaseState.CanConnect = False
						Return False
					End Try
					Using reader As DbDataReader = command.ExecuteReader()
						Return reader.HasRows
					End Using
				End Using
			End Using
		End If

		Return False

	End Function

	Public Shared Event UserAdded(ByVal row As DataRow, ByVal e As EventArgs)
	Public Shared Event UserRemoved(ByVal row As DataRow, ByVal e As EventArgs)

	Public Shared Event ModifiedUserRemoved(ByVal row As DataRow, ByVal e As EventArgs)

End Class

End Namespace
