' Keeps a shared in-memory table of template rows in sync with the database and hands them out as
' Map or CardTemplate objects. Site-specific rows carry a Site_ID, while common card templates
' have a NULL Site_ID. One shared data adapter holds a site-filtered SELECT plus stored-procedure
' insert, update and delete commands, and Save sends rows through it. Populate loads the database
' state into a scratch clone, removes local rows the database no longer has, and merges rows newer
' than the local maximum RowVersion, raising events along the way. GetMaps and
' GetCommonCardTemplates call Populate first, so they read a refreshed table whenever the database
' is reachable.
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.Tools
Imports System.Runtime.CompilerServices

Namespace DAL
Friend Class Template
	''' <summary>
	''' Raised only for map rows with a non-empty ID; other template types raise TemplateAdded
	''' instead.
	''' </summary>
	Public Shared Event MapTemplateAdded(ByVal sender As DataRow, ByVal type As Type, ByVal siteID As Guid)
	Public Shared Event TemplateAdded(ByVal sender As DataRow, ByVal type As Type)
	''' <summary>
	''' Raised before the row is removed, so handlers can still look the ID up in the local table.
	''' </summary>
	Public Shared Event TemplateDeleted(ByVal sender As Guid, ByVal type As Type)
	Private Shared theAdapter As DbDataAdapter = CreateMapDataAdapter()
	''' <summary>
	''' Shared fields initialize in textual order, so tableName must stay above table, which reads
	''' it during its own initialization.
	''' </summary>
	Private Shared tableName As String = "Template"
	''' <summary>
	''' Populate only checks this table's column count and fills its schema when that count is zero;
	''' GetMaps also reads its rows directly.
	''' </summary>
	Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

	Private Shared Function CreateMapDataAdapter() As DbDataAdapter
		Dim mapDataAdapter = Common.GetNewDataAdapter

		'
		'templateSelectCommand
		'
		Dim templateSelectCommand = Common.GetNewCommand
		' Site rows and common (NULL Site_ID) rows both come back, so the scratch table in
		' Populate can hold more rows than the local subset it is compared with.
		templateSelectCommand.CommandText = "SELECT * FROM Template WHERE Site_ID = @Site_ID OR Site_ID IS NULL ORDER BY Name"
		' Only the select gets its own connection here; Populate opens and closes it under a lock
		' on this command.
		templateSelectCommand.Connection = Common.GetNewConnection
		templateSelectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		mapDataAdapter.SelectCommand = templateSelectCommand

		'
		'templateInsertCommand
		'
		Dim templateInsertCommand = Common.GetNewCommand
		templateInsertCommand.CommandText = "InsertMap"
		templateInsertCommand.CommandType = CommandType.StoredProcedure
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@Height", DbDataType.Decimal, 14, "Height", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@Width", DbDataType.Decimal, 14, "Width", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@CardTemplateType", DbDataType.Int, 4, "CardTemplateType", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@BackgroundImage", DbDataType.UniqueIdentifier, 16, "BackgroundImage", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@ResizeDynamicContentToFit", DbDataType.Bit, 1, "ResizeDynamicContentToFit", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		templateInsertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		mapDataAdapter.InsertCommand = templateInsertCommand

		'
		'templateUpdateCommand
		'
		Dim templateUpdateCommand = Common.GetNewCommand
		templateUpdateCommand.CommandText = "UpdateMap"
		templateUpdateCommand.CommandType = CommandType.StoredProcedure
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@Height", DbDataType.Decimal, 14, "Height", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@Width", DbDataType.Decimal, 14, "Width", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@BackgroundImage", DbDataType.UniqueIdentifier, 16, "BackgroundImage", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@ResizeDynamicContentToFit", DbDataType.Bit, 1, "ResizeDynamicContentToFit", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@CardTemplateType", DbDataType.Int, 4, "CardTemplateType", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		' The key and RowVersion are bound to the Original row version, so the procedure receives
		' the values as they were loaded, even if the current values changed locally.
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
		templateUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
		mapDataAdapter.UpdateCommand = templateUpdateCommand

		'
		'templateDeleteCommand
		'
		Dim templateDeleteCommand = Common.GetNewCommand
		templateDeleteCommand.CommandText = "sp_deleteMap"
		templateDeleteCommand.CommandType = CommandType.StoredProcedure
		' Allows 300 seconds, well beyond the default command timeout.
		templateDeleteCommand.CommandTimeout = 300
		templateDeleteCommand.Parameters.Add(Common.CreateParameter("@mapID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
		mapDataAdapter.DeleteCommand = templateDeleteCommand

		Return mapDataAdapter
	End Function

	''' <summary>
	''' Refreshes the local rows for one site, or the common rows when siteID is Guid.Empty;
	''' templateType only decides which events are raised.
	''' </summary>
	Public Shared Sub Populate(ByVal siteID As Guid, ByVal templateType As Type, Optional ByVal keepChanges As Boolean = False)
		' Returns silently when the database is already known to be unreachable.
		If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub
		If Not table.Columns.Count > 0 AndAlso Not Common.FillSchema(table) Then Exit Sub
		'Gets the current state of the DB.
		Dim dbTable = Common.ds.Tables(tableName).Clone
		' The lock serializes writing the shared parameter and using the single connection across
		' threads.
		SyncLock theAdapter.SelectCommand

			theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
			Try
				' A failed open clears CanConnect, so later Populate calls exit at the top without
				' retrying the connection.
				theAdapter.SelectCommand.Connection.Open()
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString)
				DbExtensions.DatabaseState.CanConnect = False
				Exit Sub
			End Try
			Try
				theAdapter.Fill(dbTable)
			Finally
				' The connection closes even when Fill throws; the exception still reaches the
				' caller.
				theAdapter.SelectCommand.Connection.Close()
			End Try
		End SyncLock

		Dim rows As IEnumerable(Of DataRow)
		' An empty site ID selects only the common rows; otherwise only that site's rows, with
		' deleted rows skipped in both cases.
		If Not siteID = Guid.Empty Then
			rows = Common.ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(r("Site_ID")) AndAlso r("Site_ID").Equals(siteID))
		Else
			rows = Common.ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso IsDBNull(r("Site_ID")))
		End If

		'For every row in the table
		For Each row In rows.ToArray
			'Find the corresponding row in the DB
			If dbTable.Rows.Find(row("ID")) Is Nothing Then
				'If not found that means the row was deleted from the DB. Remove it from the local table.
				RaiseEvent TemplateDeleted(CType(row("ID"), Guid), templateType)
				' Removes the row outright instead of marking it deleted, so no delete is sent
				' back to the database for it.
				SyncLock Common.ds.Tables(tableName)
				Common.ds.Tables(tableName).Rows.Remove(row)
				End SyncLock
			End If
		Next

		' rows is evaluated here, after the removals above. Example: local versions 480 and 500
		' give a max of 500, so database rows at 490 and 520 yield only 520 to merge.
		Dim maxRowVersion = Common.GetMaxRowVersion(rows)
		' Only rows that compare greater than the local maximum are considered; changes to older
		' versions are not picked up by this pass.
		Dim rowsToMerge As New List(Of DataRow)(dbTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))
		Dim modifiedTable As DataTable = Common.ds.Tables(tableName).Clone
		Dim unmodifiedTable As DataTable = Common.ds.Tables(tableName).Clone
		For Each newRow In rowsToMerge.ToArray()
			'Find in the local table a row with the same ID.
			Dim ID = newRow("ID")
			' rows is a deferred query over the live table, so here it no longer includes the
			' rows removed above.
			Dim existingRow = rows.FirstOrDefault(Function(x) x("ID").Equals(ID))
			If existingRow Is Nothing Then
				'If it was not found then just add this row to the table.
				If templateType Is GetType(Valvivio.Map) Then
					' Map rows with an empty ID raise no event but are still imported below.
					If Not ID.Equals(Guid.Empty) Then RaiseEvent MapTemplateAdded(newRow, templateType, siteID)
				Else
					RaiseEvent TemplateAdded(newRow, templateType)
				End If
				' New rows go into modifiedTable and are inserted by the second merge.
				modifiedTable.ImportRow(newRow)
				'Since the row will be imported to the global table, no need to keep it in the toBeMerged table.
				rowsToMerge.Remove(newRow)
			Else
				' With keepChanges, untouched local rows are simply overwritten, while locally
				' edited rows go through the preserving merge below so their pending edits survive.
				If keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
					' Untouched local rows are collected separately so they can be overwritten
					' without preserving anything.
					unmodifiedTable.ImportRow(newRow)
				Else
					modifiedTable.ImportRow(newRow)
				End If
			End If
		Next
		SyncLock Common.ds.Tables(tableName)
			' Merge with preserveChanges False replaces both current and original values with the
			' incoming ones.
			If unmodifiedTable.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(unmodifiedTable, False, MissingSchemaAction.Ignore)
			' With keepChanges True, local current values survive and only original values are
			' refreshed from the database; with False the database values win.
			If modifiedTable.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(modifiedTable, keepChanges, MissingSchemaAction.Ignore)
		End SyncLock
	End Sub

	''' <summary>
	''' Maximum RowVersion over the common rows only, read from the Original version so that added
	''' rows, which have no original, are ignored.
	''' </summary>
	Public Shared Function GetMaxRowVersion() As Long
		Return Common.GetMaxRowVersion(Common.ds.Tables(tableName).AsEnumerable.Where(
																					 Function(row) _
																						 row.HasVersion(DataRowVersion.Original) _
																						 AndAlso
																						 Not IsDBNull(row.Item("RowVersion", DataRowVersion.Original)) _
																						 AndAlso
																						 IsDBNull(row.Item("Site_ID", DataRowVersion.Original))) _
																		.Select(Function(row) CType(row.Item("RowVersion", DataRowVersion.Original),
																																Object)))
	End Function

	''' <summary>
	''' Same as the common-row overload but restricted to rows whose original Site_ID equals siteID;
	''' a NULL Site_ID never matches.
	''' </summary>
	Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
		Return Common.GetMaxRowVersion(Common.ds.Tables(tableName).AsEnumerable.Where(Function(row) row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(row.Item("RowVersion", DataRowVersion.Original)) AndAlso Not IsDBNull(row.Item("Site_ID", DataRowVersion.Original)) AndAlso row.Item("Site_ID", DataRowVersion.Original).Equals(siteID)).Select(Function(row) row.Item("RowVersion", DataRowVersion.Original)))
	End Function

	Public Shared Function GetMaps(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Map)
		Populate(site.ID, GetType(Valvivio.Map))
		' Reads the shared table field, returning an empty sequence when it has no schema. DBNull
		' never equals the site ID, so common rows are excluded. The query is lazy, so each
		' enumeration builds new Map objects.
		Return If(table.Columns.Count = 0, Enumerable.Empty(Of Map), table.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r("Site_ID").Equals(site.ID)).Select(Function(r) New Map(r, site)))
	End Function

	Public Shared Function GetCommonCardTemplates() As IEnumerable(Of CardTemplate)
		Populate(Guid.Empty, GetType(CardTemplate))
		' Lazy as well: every enumeration creates fresh CardTemplate wrappers over the common
		' rows.
		Return Common.ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso IsDBNull(r("Site_ID"))).Select(Function(r) New CardTemplate(r))
	End Function

	''' <summary>
	''' Creates a new row for the template table through Common; it is not added to the table here.
	''' </summary>
	Public Shared Function Create() As DataRow
		Return Common.CreateRow(tableName)
	End Function

	Public Shared Sub Delete(ByVal row As DataRow)
		Common.DeleteRow(row)
	End Sub

	Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
		' Wraps the single row in an array and passes the shared adapter, so its insert, update
		' and delete commands are the ones used.
		Common.Save({row}, theAdapter, transaction)
	End Sub

	Public Shared Sub Add(ByVal row As DataRow)
		' Adds a row, typically one obtained from Create, to the shared template table.
		Common.AddRow(row, tableName)
	End Sub

	Friend Shared Sub AcceptChanges(ByVal row As DataRow)
		Common.AcceptChanges(row)
	End Sub

	''' <summary>
	''' Array overload of the single-row AcceptChanges above.
	''' </summary>
	Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
		Common.AcceptChanges(rows)
	End Sub

End Class
End Namespace
