' Keeps an in-memory table of links between transaction settings and map actions inside the shared
' dataset ds, keyed by the pair of IDs, and writes changes back through one shared data adapter.
' The static constructor loads the table schema. Populate reloads the links for one transaction
' settings ID, drops local rows missing from the database, merges in new ones, raises an event for
' each removal or addition, and then populates the map actions. Create, Add, Find and Delete work
' on the in-memory rows, Save pushes rows through the adapter inside a caller's transaction, and
' AcceptChanges commits them locally.
Option Strict Off
Imports Valvivio.Enums
Imports System.Data.common

Namespace DAL
Friend Class JoinTransactionSettingsMapActions
	
	Protected Shared tableName As String = "TransactionSettingsMapActions"
    Private Shared table As DataTable
    ''' <summary>
    ''' Built once when the type initializes; only the select command is given a connection here.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
    Friend Shared Event RowAddedEvent(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As System.Guid)
    Friend Shared Event RowDeletedEvent(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As System.Guid)
    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

	Private Shared Function CreateDataAdapter() As DbDataAdapter

		Dim a As DbDataAdapter = GetNewDataAdapter()
		Dim selectCMD As DbCommand = GetNewCommand()
		Dim insertCMD As DbCommand = GetNewCommand()
		Dim updateCMD As DbCommand = GetNewCommand()
		Dim deleteCMD As DbCommand = GetNewCommand()

        '   Create the SELECT command.
        selectCMD.CommandText = "SELECT * FROM TransactionSettingsMapActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
		selectCMD.Connection = GetNewConnection()

		selectCMD.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))

		a.SelectCommand = selectCMD

        '   Create the INSERT Command
        insertCMD.CommandText = "InsertTransactionSettingsMapActions"
		insertCMD.CommandType = CommandType.StoredProcedure

		insertCMD.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCMD.Parameters.Add(Common.CreateParameter("@MapAction_ID", DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))

		a.InsertCommand = insertCMD

        '   Create the UPDATE Command.
        updateCMD.CommandText = "UpdateTransactionSettingsMapActions"
		updateCMD.CommandType = CommandType.StoredProcedure

		updateCMD.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCMD.Parameters.Add(Common.CreateParameter("@MapAction_ID", DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		' The original-version parameters let the procedure locate the row by its key as it was
		' before editing, since both key columns can be changed.
		updateCMD.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		updateCMD.Parameters.Add(Common.CreateParameter("@Original_MapAction_ID", DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))

		a.UpdateCommand = updateCMD

        '   Create the DELETE Command.
        deleteCMD.CommandText = "DELETE FROM TransactionSettingsMapActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND MapAction_ID = @Original_MapAction_ID"
		' Delete matches on original values because a deleted row's current values cannot be read.
		deleteCMD.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
		deleteCMD.Parameters.Add(Common.CreateParameter("@Original_MapAction_ID", DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))

		a.DeleteCommand = deleteCMD

		Return a

	End Function

	''' <summary>
	''' The reload is skipped only when keepChanges and wasModified are both True; keepChanges is
	''' also passed to Merge as its preserve-changes flag.
	''' </summary>
	Public Shared Sub Populate(ByVal transactionSettingsID As System.Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

        '   Make sure the DB is available.
        If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' If the schema has not been loaded yet, one FillSchema attempt is made, and a failure
		' ends the call.
		If Not (table.Columns.Count <> 0 OrElse FillSchema(table)) Then
			Exit Sub
		End If

		If Not (keepChanges And wasModified) Then

			' Clone copies the schema, including the two-column primary key, so newData.Rows.Find
			' can look up the pair.
			Dim newData As DataTable = ds.Tables(tableName).Clone()

			'   Fill the table.
			Dim selectCMD As DbCommand = theAdapter.SelectCommand
			' The select command and its connection are shared, so the lock keeps concurrent
			' Populate calls from overwriting each other's parameter or connection state.
			SyncLock selectCMD
				selectCMD.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
				Try
					selectCMD.Connection.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString)
					' Marking the database unreachable makes later Populate calls exit at the
					' CanConnect check.
					DatabaseState.CanConnect = False
					Exit Sub
				End Try
				Try
					theAdapter.Fill(newData)
				Finally
					selectCMD.Connection.Close()
				End Try
			End SyncLock

			'   Remove rows that were saved/deleted from another workstation.
			Dim existingRows As IEnumerable(Of DataRow) = From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("TransactionSettings_ID"), transactionSettingsID) Select row
			' existingRows is a deferred query; the array snapshots it so rows can be removed
			' inside the loop. The same query is evaluated again further down, where it yields
			' only the rows that survived.
			Dim rowsToDelete() As DataRow = existingRows.ToArray
			For Each dataRow As DataRow In rowsToDelete
				' A local row whose pair is absent from the fresh results is removed outright
				' rather than marked deleted, so no delete is sent to the database. The event
				' fires before the removal.
				If newData.Rows.Find(New Object() {dataRow("TransactionSettings_ID"), dataRow("MapAction_ID")}) Is Nothing Then
					RaiseEvent RowDeletedEvent(CType(dataRow("TransactionSettings_ID"), System.Guid), CType(dataRow("MapAction_ID"), System.Guid))
					SyncLock ds.Tables(tableName)
					ds.Tables(tableName).Rows.Remove(dataRow)
					End SyncLock
				End If
			Next

			'   Merge the new data with the existing data.
			Dim newRows As New List(Of DataRow)((From row As DataRow In newData.Rows.Cast(Of Object)() Where existingRows.FirstOrDefault(Function(x) Equals(x("MapAction_ID"), row("MapAction_ID"))) Is Nothing Select row))
			For Each dataRow As DataRow In newRows
				RaiseEvent RowAddedEvent(CType(dataRow("TransactionSettings_ID"), System.Guid), CType(dataRow("MapAction_ID"), System.Guid))
			Next

			SyncLock ds.Tables(tableName)
				' Columns in the fetched rows that the target table lacks are ignored.
				ds.Merge(newRows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
			End SyncLock

		End If

		' Runs even when the reload was skipped.
		Call MapAction.Populate(transactionSettingsID, False, Nothing)

	End Sub

	''' <summary>
	''' Returns a detached row; it joins the table only through Add or Save.
	''' </summary>
	Public Shared Function Create(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As System.Guid) As DataRow
		Create = ds.Tables(tableName).NewRow()
        '   Set the data columns.
        Create.Item("TransactionSettings_ID") = transactionSettingsID
		Create.Item("MapAction_ID") = mapActionID
	End Function

	Public Shared Sub Add(ByVal row As DataRow)
		' Rows already attached, or whose key pair is already present, are silently ignored.
		' Because And does not short-circuit, the Contains lookup runs even for attached rows.
		If row.RowState = DataRowState.Detached And Not ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("MapAction_ID")}) Then
			ds.Tables(tableName).Rows.Add(row)
		End If
	End Sub

	Public Shared Sub Delete(ByVal row As DataRow)
		DeleteRow(row)
	End Sub

	Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
		'   WP-3732
		'   Force add to the table so that GetMixedList will find the row

		If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
			ds.Tables(tableName).Rows.Add(row)
		End If
		
		' The adapter's commands then send the row within the caller's transaction.
		Common.Save(row, theAdapter, transaction)
	End Sub

	Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
		'   WP-3732
		'   Force add to the table so that GetMixedList will find the row

		For Each row As DataRow In rows
			' Same attach rule as the single-row Save, applied to each row before the batch save.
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


	Friend Shared Sub AcceptChanges(ByVal transactionSettingsID As System.Guid)
		
		' Deleted rows only expose their original values, so the ID is read from that version for
		' them. ToArray takes a snapshot because accepting a deleted row removes it from the
		' collection.
		Dim rows As IEnumerable(Of DataRow) = (From row As DataRow In ds.Tables(tableName) Where row("TransactionSettings_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray

		For Each dataRow As DataRow In rows
			Common.AcceptChanges(dataRow)
		Next

	End Sub
	
	Public Shared Function Find(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As System.Guid) As DataRow
		' Returns Nothing when no row has this pair, including rows already removed from memory.
		Find = ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, mapActionID})
	End Function

	Public Shared Function Find(ByVal transactionSettingsID As System.Guid) As IEnumerable(Of DataRow)

		' Deleted rows are excluded. The query is deferred, so it reflects the table at the moment
		' it is enumerated.
		Return From row As DataRow In ds.Tables(tableName).Rows.Cast(Of Object) Where row.RowState <> DataRowState.Deleted AndAlso CType(row("TransactionSettings_ID"), System.Guid) = transactionSettingsID

	End Function
	
	Public Shared Sub RemoveRowFromMemory(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As System.Guid)
		' The row is removed without being marked deleted and without raising RowDeletedEvent, so
		' no database delete follows.
		Dim row As DataRow = Find(transactionSettingsID, mapActionID)
		If row IsNot Nothing Then
			ds.Tables(tableName).Rows.Remove(row)
		End If
	End Sub

End Class
End Namespace
