' Keeps a per-site cache of priority rows in the shared DataSet table and keeps it in step with
' the database through one shared data adapter. Populate downloads a site's rows into a clone,
' reports and drops rows gone from the server, then merges only rows newer than the local maximum
' RowVersion. GetPriorities runs Populate before wrapping the cached rows as Priority objects. The
' remaining methods forward to Common with this table name and adapter, except IsAssigned, which
' queries ViewFilter directly.
Imports System.Data.Common

Namespace DAL
Friend Class Priority
	Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
	Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
	Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

	Private Shared tableName As String = "Priority"
	Private Shared table As DataTable
  ''' <summary>
  ''' One adapter serves every caller, and Populate rewrites its select parameter on each call, so
  ''' access to the select command is serialized with SyncLock.
  ''' </summary>
  Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

  ''' <summary>
  ''' Loads the table schema once, on first use of the class; Populate retries FillSchema while the
  ''' column count is still zero.
  ''' </summary>
  Shared Sub New()
    table = Common.CreateTableAndFillSchema(tableName)
  End Sub

  Private Shared Function CreateDataAdapter() As DbDataAdapter
    Dim adapter As DbDataAdapter = Common.GetNewDataAdapter
    Dim selectCommand As DbCommand = Common.GetNewCommand
    Dim insertCommand As DbCommand = Common.GetNewCommand
    Dim UpdateCommand As DbCommand = Common.GetNewCommand
    Dim DeleteCommand As DbCommand = Common.GetNewCommand

    selectCommand.CommandText =
            "SELECT * FROM Priority " &
            "WHERE " &
            "Site_ID = @Site_ID " &
            "ORDER BY Number"

    selectCommand.Connection = Common.GetNewConnection()
    selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.SelectCommand = selectCommand

    insertCommand.CommandText = "InsertPriority"
    insertCommand.CommandType = CommandType.StoredProcedure
    insertCommand.Parameters.Add(Common.CreateParameter("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@Number", Valvivio.Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@Name", Valvivio.Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@Sound_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Sound_ID", DataRowVersion.Current, True, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@BulkClearing", Valvivio.Enums.DbDataType.Bit, 1, "BulkClearing", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.InsertCommand = insertCommand

		UpdateCommand.CommandText = "UpdatePriority"
		UpdateCommand.CommandType = CommandType.StoredProcedure
		UpdateCommand.Parameters.Add(Common.CreateParameter("@Number", Valvivio.Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
		UpdateCommand.Parameters.Add(Common.CreateParameter("@Name", Valvivio.Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
		' Here, we don't update the Site_ID, which is set on INSERT only and is fixed after. The parameter is 
		' maintaned here to avoid a re-processing of the stored procedure created encoded in the Controller
		UpdateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		UpdateCommand.Parameters.Add(Common.CreateParameter("@Sound_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Sound_ID", DataRowVersion.Current, True, ParameterDirection.Input))
		UpdateCommand.Parameters.Add(Common.CreateParameter("@BulkClearing", Valvivio.Enums.DbDataType.Bit, 1, "BulkClearing", DataRowVersion.Current, False, ParameterDirection.Input))
		UpdateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		UpdateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		UpdateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		' The ID and RowVersion are read from the Original row version, so the procedure gets the
		' values as they were when the row was loaded, not any edited ones.
		UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
		UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
		adapter.UpdateCommand = UpdateCommand

		DeleteCommand.CommandText = "sp_deletePriority"
		DeleteCommand.CommandType = CommandType.StoredProcedure
		' A deleted DataRow has no Current version, so the key must come from the Original
		' version.
		DeleteCommand.Parameters.Add(Common.CreateParameter("@priorityID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

		adapter.DeleteCommand = DeleteCommand

		Return adapter
	End Function

	Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

		If DatabaseState.CanConnect Then
			' A nonzero column count reads as True, and OrElse then skips FillSchema. If there is
			' no schema and it can't be fetched, the whole sync is skipped.
			If table.Columns.Count OrElse Common.FillSchema(table) Then
				' Clone copies the schema, including the primary key that Rows.Find relies on
				' below, but none of the data.
				Dim DownloadedData As DataTable = Common.ds.Tables(tableName).Clone

				SyncLock theAdapter.SelectCommand
					theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
					Try
						theAdapter.SelectCommand.Connection.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
						Exit Sub
					End Try
					Try
						' Finally closes the shared connection even if Fill throws, and the
						' exception still reaches the caller.
						theAdapter.Fill(DownloadedData)
					Finally
						theAdapter.SelectCommand.Connection.Close()
					End Try
				End SyncLock

				' The query is deferred, so each later enumeration rereads the table. Rows removed
				' at the removal loop therefore no longer appear in the max-version step or in the
				' local-row lookup.
				Dim SelectRows As IEnumerable(Of DataRow) =
					From row In Common.ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), siteID)
					Select row

				' Locally edited rows that no longer exist on the server are reported as detached
				' copies, with every column copied into a new row. The local row itself is left to
				' the next loop, which removes it unless it is Added.
				If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
					Dim ModifiedRows As DataRow() = SelectRows.Where(Function(row) modifiedIDs.Contains(row("ID"))).ToArray
					For Each row As DataRow In ModifiedRows
						If DownloadedData.Rows.Find(row("ID")) Is Nothing Then
							Dim newRow As DataRow = Common.ds.Tables(tableName).NewRow
							For Each column As DataColumn In Common.ds.Tables(tableName).Columns
								newRow(column) = row(column)
							Next
							RaiseEvent ModifiedRowDeletedEvent(newRow)
						End If
					Next
				End If

				' ToArray snapshots the rows first, because removing rows from the table while the
				' live query is being enumerated would break the enumeration.
				For Each row As DataRow In SelectRows.ToArray
					' Rows still in the Added state have never been saved, so their absence from
					' the download is expected and they are kept.
					If (DownloadedData.Rows.Find(row("ID")) Is Nothing) And (Not row.RowState = DataRowState.Added) Then
						RaiseEvent RowDeletedEvent(row("ID"), New EventArgs)
						SyncLock Common.ds.Tables(tableName)
						Common.ds.Tables(tableName).Rows.Remove(row)
						End SyncLock
					End If
				Next

				' Only downloaded rows with a RowVersion above the local maximum are treated as
				' new or changed. For example, with a local maximum of 500 and downloaded versions
				' 480 and 510, only the row at 510 is processed.
				Dim dbTimestamp As Long = Common.GetMaxRowVersion(SelectRows)

				Dim RowsToAdd As New List(Of DataRow)(From r As DataRow In DownloadedData Where TimestampOperators.Compare(r("RowVersion"), dbTimestamp) > 0)
				Dim RowsToMerge As New List(Of DataRow)
				For Each r As DataRow In RowsToAdd.ToArray
					Dim rowID As Guid = r("ID")
					' Rows with no local match raise RowAddedEvent before they are merged. When
					' keepChanges is set, an unchanged local match moves to RowsToMerge. Every
					' other row stays in RowsToAdd.
					Dim localRow As DataRow = SelectRows.FirstOrDefault(Function(x) Equals(x("ID"), rowID))
					If localRow Is Nothing Then
						RaiseEvent RowAddedEvent(r, New EventArgs)
					ElseIf keepChanges AndAlso localRow.RowState = DataRowState.Unchanged Then
						RowsToMerge.Add(r)
						RowsToAdd.Remove(r)
					End If
				Next

				SyncLock Common.ds.Tables(tableName)
					' RowsToMerge is merged with preserveChanges False, so server values overwrite
					' unchanged rows. RowsToAdd uses keepChanges, so local edits survive only when
					' it is True.
					If RowsToMerge.Count > 0 Then Common.ds.Merge(RowsToMerge.ToArray, False, MissingSchemaAction.Ignore)
					If RowsToAdd.Count > 0 Then Common.ds.Merge(RowsToAdd.ToArray, keepChanges, MissingSchemaAction.Ignore)
				End SyncLock
			End If
		End If
	End Sub

	Public Shared Function GetPriorities(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Priority)
		' This uses Populate's defaults, so any pending local edits to changed rows are
		' overwritten by server values.
		Populate(site.ID)
		' No columns means the schema could not be loaded, and filtering on Site_ID would fail.
		If table.Columns.Count = 0 Then
			Return Enumerable.Empty(Of Valvivio.Priority)
		End If

		' The query is deferred, so every enumeration builds fresh Priority objects from the table
		' as it stands at that moment.
		Dim priorities As IEnumerable(Of Valvivio.Priority) = From row As DataRow In Common.ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso row.Field(Of Guid)("Site_ID") = site.ID
													Select New Valvivio.Priority(row, site)

		Return priorities
	End Function

  Shared Function Create() As DataRow
    Return Common.CreateRow(tableName)
  End Function

  Shared Sub Add(ByVal row As DataRow)
    Common.AddRow(row, tableName)
  End Sub

  Shared Sub Delete(ByVal row As DataRow)
    Common.DeleteRow(row)
  End Sub


  ''' <summary>
  ''' Passing the shared adapter makes Common use the stored procedures configured above for insert,
  ''' update and delete.
  ''' </summary>
  Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
    Common.Save(row, theAdapter, transaction)
  End Sub

  Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
    Common.Save(rows, theAdapter, transaction)
  End Sub

  Shared Sub AcceptChanges(ByVal row As DataRow)
    Common.AcceptChanges(row)
  End Sub

  Shared Sub AcceptChanges(ByVal rows As DataRow())
    Common.AcceptChanges(rows)
  End Sub

  Shared Function Find(ByVal ID As Guid) As DataRow
    ' Searches only the local cache by primary key, never the database, and returns Nothing when
    ' the ID is not loaded.
    Return Common.ds.Tables(tableName).Rows.Find(ID)
  End Function

  Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Int64
    Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
  End Function

  ''' <summary>
  ''' Returns True when at least one ViewFilter row references the priority. When CanConnect is
  ''' already False the function ends without a Return and so yields False.
  ''' </summary>
  Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
    If DatabaseState.CanConnect Then
      Using connection As DbConnection = Common.GetNewConnection
        Using command As DbCommand = Common.GetNewCommand
          command.CommandText = "SELECT ID FROM ViewFilter WHERE Priority_ID = @ID"
          command.Connection = connection
          command.Parameters.Add(Common.CreateParameterWithValue("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, ID))
          Try
            connection.Open()
          Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Return False
          End Try
          ' Only the presence of rows matters. The Using blocks dispose the reader, the command
          ' and the connection on every return path.
          Using reader As DbDataReader = command.ExecuteReader()
            If reader.HasRows Then
              Return True
            Else
              Return False
            End If
          End Using
        End Using
      End Using
    End If
  End Function

End Class
End Namespace
