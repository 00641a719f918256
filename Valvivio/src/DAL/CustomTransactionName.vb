' Keeps the shared in-memory CustomTransactionName table in Common.ds in step with the database
' and writes local row changes back through one shared data adapter. The adapter pairs a sorted
' select with stored-procedure insert and update commands and a text delete, and the update and
' delete identify rows by their original ID and RowVersion. Populate fills a scratch copy, drops
' local rows the database no longer has, raises events for removed and new rows, and merges in
' rows newer than the highest RowVersion already loaded. The other members either pass straight
' through to Common with this adapter or query the database directly for a custom name.
Imports System.Data.Common

Namespace DAL
	Class CustomTransactionName

#Region " Member Variables "

		Private Shared tableName As String = "CustomTransactionName"

		''' <summary>
		''' Built once, on first use of the class. Populate locks on it so that two fills never open
		''' or close its select connection at the same time.
		''' </summary>
		Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

		''' <summary>
		''' Holds schema only. If it ends up with no columns, Populate retries Common.FillSchema and
		''' returns without loading when that also fails.
		''' </summary>
		Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

#End Region

#Region " Structors "

		''' <summary>
		''' Each parameter is bound to a source column, so the adapter reads values from the row
		''' being saved: Current values for the data, and Original values for the keys that locate
		''' the row.
		''' </summary>
		Private Shared Function CreateDataAdapter() As DbDataAdapter

			Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
			Dim selectCommand As DbCommand = Common.GetNewCommand()

			Dim insertCommand As DbCommand = Common.GetNewCommand()

			Dim updateCommand As DbCommand = Common.GetNewCommand()
			Dim deleteCommand As DbCommand = Common.GetNewCommand()

			selectCommand.CommandText = "SELECT * FROM CustomTransactionName ORDER BY DeviceType, Name"

			selectCommand.Connection = Common.GetNewConnection()

			adapter.SelectCommand = selectCommand

			insertCommand.CommandText = "InsertCustomTransactionName"
			insertCommand.CommandType = CommandType.StoredProcedure

			' The row supplies the ID, so new rows must already have a Guid before they are saved.
			' RowVersion is not sent on insert.
			insertCommand.Parameters.Add(Common.CreateParameter("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
			insertCommand.Parameters.Add(Common.CreateParameter("@Name", Valvivio.Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
			insertCommand.Parameters.Add(Common.CreateParameter("@DeviceType", Valvivio.Enums.DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
			insertCommand.Parameters.Add(Common.CreateParameter("@TransactionType", Valvivio.Enums.DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, False, ParameterDirection.Input))
			insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
			insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
			insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

			adapter.InsertCommand = insertCommand

			updateCommand.CommandText = "UpdateCustomTransactionName"
			updateCommand.CommandType = CommandType.StoredProcedure

			updateCommand.Parameters.Add(Common.CreateParameter("@Name", Valvivio.Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(Common.CreateParameter("@DeviceType", Valvivio.Enums.DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(Common.CreateParameter("@TransactionType", Valvivio.Enums.DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
			' These use the row's Original version, so the update targets the values the row had
			' when it was loaded, even after local edits.
			updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

			adapter.UpdateCommand = updateCommand

			' Matching on RowVersion as well as ID means a row changed in the database since it
			' was loaded deletes nothing. DbDataAdapter.Update then reports a
			' DBConcurrencyException for that row.
			deleteCommand.CommandText = "DELETE FROM CustomTransactionName WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
			deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
			deleteCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

			adapter.DeleteCommand = deleteCommand

			Return adapter

		End Function

#End Region

#Region " Methods "

		''' <summary>
		''' With keepChanges, rows that have pending local edits keep those edits through the merge.
		''' modifiedIDs selects the rows for which ModifiedRowDeletedEvent is raised if the database
		''' has dropped them.
		''' </summary>
		Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As System.Collections.Generic.List(Of System.Guid) = Nothing)

			If Not DatabaseState.CanConnect Then Return
			If Not table.Columns.Count > 0 AndAlso Not Common.FillSchema(table) Then Return

			Dim ds = Common.ds

			Dim tempData As DataTable

			' Clone copies the structure, including the primary key, so tempData.Rows.Find works
			' on the fetched rows.
			tempData = ds.Tables(tableName).Clone()

			SyncLock theAdapter

				Try

					theAdapter.SelectCommand.Connection.Open()

				Catch ex As Exception

					ErrorManagement.LogError(ex.ToString())

					' Clearing this flag makes every later Populate return at the first check
					' until other code sets it again.
					DatabaseState.CanConnect = False

					Return

				End Try

				Try
					theAdapter.Fill(tempData)
				Finally
					theAdapter.SelectCommand.Connection.Close()
				End Try

			End SyncLock

			' The query is deferred, so each later loop reads the table as it is at that moment,
			' including the removals made below.
			Dim newData = From row In ds.Tables(tableName) Select row

			If keepChanges Then

				' A detached copy of each vanished, locally edited row goes to handlers, because
				' the loop below removes the original from the table.
				If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

					For Each row In (From row1 In newData Where row1.RowState <> DataRowState.Deleted AndAlso modifiedIDs.Contains(row1("ID"))).ToArray

						If tempData.Rows.Find(row("ID")) Is Nothing Then

							Dim modifiedRow As DataRow

							modifiedRow = ds.Tables(tableName).NewRow()

							For Each column As DataColumn In ds.Tables(tableName).Columns

								modifiedRow(column) = row(column)

							Next

							RaiseEvent ModifiedRowDeletedEvent(modifiedRow)

						End If

					Next

				End If

			End If

			For Each row In newData.ToArray

				' Rows missing from the database are dropped locally. Rows added locally but not
				' yet saved, and rows deleted locally but not yet saved, are kept.
				If row.RowState = DataRowState.Deleted Then Continue For

				' The event fires while the row is still in the table. Added rows are kept because
				' they have not been saved yet.
				If tempData.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
					RaiseEvent RowDeletedEvent(row("ID"), New EventArgs())
					SyncLock ds.Tables(tableName)
					ds.Tables(tableName).Rows.Remove(row)
					End SyncLock
				End If

			Next

			' The maximum is taken after the removals, so dropped rows no longer count toward it.
			Dim maxRowVersion = Common.GetMaxRowVersion(newData)

			' Only fetched rows newer than anything held locally are merged. With a local maximum
			' of 2000, fetched versions 1990 and 2005 leave only 2005.
			Dim allData = New List(Of DataRow)(From row In tempData Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)

			Dim bAdded = New List(Of DataRow)

			For Each row In allData.ToArray

				Dim id As Guid = row("ID")

				' The ID is read under the row version chosen by Common.LoadedVersion, not the
				' default Current version.
				Dim o = (From row1 In newData Where Equals(row1("ID", Common.LoadedVersion(row1)), id)).FirstOrDefault

				' The new row stays in allData, so it is still merged below.
				If o Is Nothing Then

					RaiseEvent RowAddedEvent(row, New EventArgs())

				Else

					' Unchanged local rows move to bAdded and are overwritten outright. Rows with
					' pending edits stay in allData and are merged with preserveChanges set to
					' keepChanges.
					If keepChanges Then

						If o.RowState = DataRowState.Unchanged Then

							bAdded.Add(row)

							allData.Remove(row)

						End If

					End If

				End If

			Next

			SyncLock ds.Tables(tableName)

				If bAdded.Count > 0 Then

					' preserveChanges is False, so the database values replace the current values
					' of these rows.
					ds.Merge(bAdded.ToArray, False, MissingSchemaAction.Ignore)

				End If

				If allData.Count > 0 Then

					' If keepChanges is False, every newer row is overwritten. If it is True,
					' local current values survive and only the original values are refreshed.
					ds.Merge(allData.ToArray, keepChanges, MissingSchemaAction.Ignore)

				End If

			End SyncLock

		End Sub

		Public Shared Function GetCustomTransactionNames() As IEnumerable(Of Valvivio.CustomTransactionName)

			' Reloads without keeping changes. The returned query is deferred and builds new
			' wrapper objects on each enumeration.
			Populate()

			Return From row In Common.ds.Tables(tableName) Select New Valvivio.CustomTransactionName(row)

		End Function

		Public Shared Function Create() As DataRow

			Return Common.CreateRow(tableName)

		End Function

		Public Shared Sub Add(ByVal row As DataRow)

			Common.AddRow(row, tableName)

		End Sub

		Public Shared Sub Delete(ByVal row As DataRow)

			Common.DeleteRow(row)

		End Sub

		Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

			Common.Save(row, theAdapter, transaction)

		End Sub

		Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

			Common.Save(rows, theAdapter, transaction)

		End Sub

		Public Shared Sub AcceptChanges(ByVal row As DataRow)

			Common.AcceptChanges(row)

		End Sub

		Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

			Common.AcceptChanges(rows)

		End Sub

		''' <summary>
		''' Looks only in the cached table by primary key and returns Nothing for rows not yet
		''' loaded. It does not call Populate.
		''' </summary>
		Public Shared Function Find(ByVal id As Guid) As DataRow

			Return Common.ds.Tables(tableName).Rows.Find(id)

		End Function

		Public Shared Function GetMaxRowVersion() As Long

			Return Common.GetMaxRowVersion(tableName)

		End Function

		''' <summary>
		''' Returns a name, not a flag. It returns String.Empty when no row matches or the database
		''' cannot be reached. If several rows match, the last one read wins.
		''' </summary>
		Public Shared Function CustomNameExists(deviceType As Enums.DeviceType, transactionType As [Enum]) As String

			Dim customName As String = String.Empty


			If DatabaseState.CanConnect Then

				Using cn As DbConnection = Common.GetNewConnection()

					Using cmd As DbCommand = Common.GetNewCommand()

						cmd.CommandText = "SELECT * FROM CustomTransactionName WHERE DeviceType = @deviceType AND TransactionType = @transactionType"

						cmd.Connection = cn

						cmd.Parameters.Add(Common.CreateParameterWithValue("@deviceType", Enums.DbDataType.Int, 4, deviceType))
						' The enum is passed as the parameter value for an Int column.
						cmd.Parameters.Add(Common.CreateParameterWithValue("@transactionType", Enums.DbDataType.Int, 4, transactionType))

						Try
							cn.Open()
						Catch ex As Exception
							ErrorManagement.LogError(ex.ToString())
							DatabaseState.CanConnect = False
							Return String.Empty
						End Try


						Using reader As DbDataReader = cmd.ExecuteReader()

							If reader.HasRows Then

								While reader.Read()
									customName = CStr(reader("Name"))
								End While

							End If

						End Using

					End Using

				End Using

			End If


			Return customName

		End Function


		''' <summary>
		''' Find in the CustomTransactionName table the custom name associated to the actuating device transaction status
		''' </summary>
		''' <param name="Value">Transactione status value</param>
		''' <returns>The custom name as String</returns>
		Public Shared Function GetCustomTransName(ByVal Value As Int32) As String

			' Filters on TransactionType alone, unlike CustomNameExists, so any device type can
			' match. With no ORDER BY, the database's row order decides which name comes back.
			If Not DatabaseState.CanConnect Then Return String.Empty

			Using cn As DbConnection = Common.GetNewConnection()

				Using cmd As DbCommand = Common.GetNewCommand("SELECT [Name] FROM [CustomTransactionName] WHERE [TransactionType] = @Type", cn)

					cmd.Parameters.Add(Common.CreateParameterWithValue("@Type",
																	   Enums.DbDataType.Int,
																	   4,
																	   "TransactionType",
																	   Value))

					Try
						cn.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString())
						DatabaseState.CanConnect = False
						Return String.Empty
					End Try

					' CloseConnection closes cn as soon as the reader is disposed. SingleRow asks
					' the provider for just one row.
					Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)

						If reader.Read() Then
							Return CStr(reader("Name"))
						End If

						Return String.Empty

					End Using
				End Using
			End Using

		End Function
#End Region

#Region "Events"

		''' <summary>
		''' These events are shared, so handlers attach to the class itself and receive
		''' notifications from every Populate call.
		''' </summary>
		Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

		Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As System.EventArgs)

		Public Shared Event RowDeletedEvent(ByVal id As System.Guid, ByVal e As System.EventArgs)

#End Region

	End Class

End Namespace
