' Keeps the shared dataset's Router table in step with the database, one parent gateway number at
' a time. The rows come from the Gateway table where IsGateway = 0. The shared constructor builds
' the adapter and the table and wires the row events. Populate then fetches one parent's rows into
' a scratch table and reconciles them into ds, and GetRouters wraps the reconciled rows as
' Valvivio.Router objects. Create, Add, Delete, Save and AcceptChanges pass this table's name or
' adapter to the shared helpers.
Imports System.Guid
Imports System.Data.Common
Imports GenericToolBox
Imports Valvivio.Enums

Namespace DAL
	Friend Class Router

		''' <summary>
		''' Populate raises this for each local row the server no longer returns, just before
		''' removing it from ds, so handlers can still read the row's values.
		''' </summary>
		Public Shared Event RouterDeleted(row As DataRow)

#Region "Fields"
		''' <summary>
		''' All callers share this adapter, so Populate locks its select command while it sets the
		''' parameter value and fills.
		''' </summary>
		Private Shared theAdapter As DbDataAdapter
		Private Shared tableName As String = "Router"
		''' <summary>
		''' Set by the shared constructor; a column count of zero means the schema could not be
		''' loaded, and both Populate and GetRouters check for that first.
		''' </summary>
		Private Shared table As DataTable
		''' <summary>
		''' A row added event reports both adds and duplicate adds and emits the new (or duplicate) rows
		''' </summary>
		Public Shared Event RouterAdded(row As DataRow)

#End Region


#Region "Constructors"

		''' <summary>
		''' Runs once before any shared member is used, so the adapter, the table and the event
		''' hooks all exist before Populate can merge rows. RowDeleted is routed to the same
		''' handler, where it falls to Case Else.
		''' </summary>
		Shared Sub New()
			theAdapter = CreateRouterDataAdapter()
			table = CreateTableAndFillSchema(tableName, "Gateway")
			AddHandler table.RowChanged, AddressOf Row_Changed
			AddHandler table.RowDeleted, AddressOf Row_Changed
		End Sub

#End Region

#Region "Methods"

		''' <summary>
		''' Builds an adapter with only select and delete commands; the select returns the
		''' non-gateway rows for one ParentNumber, sorted by Name.
		''' </summary>
		Private Shared Function CreateRouterDataAdapter() As DbDataAdapter
			Dim theDbDataAdapter As DbDataAdapter = GetNewDataAdapter()

			'Select Command
			Dim CmdSELECT As DbCommand = GetNewCommand()
			CmdSELECT.CommandText = "SELECT * FROM Gateway WHERE IsGateway = 0 AND ParentNumber = @ParentNumber ORDER BY Name"

			CmdSELECT.Parameters.Add(CreateParameter("@ParentNumber", DbDataType.Int, 4, "ParentNumber", DataRowVersion.Current, False, ParameterDirection.Input))

			' The select command has its own connection, which Populate opens and closes around
			' each Fill.
			CmdSELECT.Connection = GetNewConnection()
			theDbDataAdapter.SelectCommand = CmdSELECT

			'DELETE Gateway command
			Dim cmdDELETE As DbCommand = GetNewCommand()
			cmdDELETE.CommandText = "sp_deleteGateway"
			cmdDELETE.CommandType = CommandType.StoredProcedure
			cmdDELETE.CommandTimeout = 300
			' Binds the Original version of ID, so a row already marked Deleted, which has no
			' Current values, can still supply its key.
			cmdDELETE.Parameters.Add(CreateParameter("@gatewayID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
			theDbDataAdapter.DeleteCommand = cmdDELETE

			Return theDbDataAdapter
		End Function

		''' <summary>
		''' Removes local rows that the server dropped, then merges only the server rows newer than
		''' the highest remaining local RowVersion. With KeepChanges True, rows that are unchanged
		''' locally still take the server values, while pending local edits survive the merge.
		''' </summary>
		Public Shared Sub Populate(ByVal g As Valvivio.Gateway, Optional ByVal KeepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

			Dim rowVersion As Int64

            If DbExtensions.DatabaseState.CanConnect Then
                ' If the schema is still missing and cannot be loaded, nothing is fetched.
                If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

                'Database fetch
                Dim dbTable As DataTable = ds.Tables(tableName).Clone
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@ParentNumber").Value = g.Number
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        ' Marks the database as unreachable, so later Populate calls skip the
                        ' fetch entirely.
                        DbExtensions.DatabaseState.CanConnect = False
                        Return
                    End Try

                    Try
                        theAdapter.Fill(dbTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                'Rows deleted site side to be deleted here....
                Dim Changes = From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("ParentNumber"), g.Number)

                For Each row In Changes.ToArray
                    ' Rows still in the Added state are local inserts that have not been saved, so
                    ' their absence from the server is expected and they are kept.
                    If dbTable.Rows.Find(row("ID")) Is Nothing AndAlso row.RowState <> DataRowState.Added Then
                        'this row has been deleted from the database
                        RaiseEvent RouterDeleted(row)
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                Next

                ' Example: with local RowVersions 500 and 510 and server rows at 480, 510 and 530,
                ' only the 530 row enters changesList, because the compare must be strictly
                ' greater than 510.
                rowVersion = Common.GetMaxRowVersion(Changes)

                'for all the rows in the dbtable (server)
                Dim changesList As IList(Of DataRow) = New List(Of DataRow)(From r In dbTable Where TimestampOperators.Compare(r("RowVersion"), rowVersion) > 0)

                Dim unchangedModifiedList As IList(Of DataRow) = New List(Of DataRow)

                ' Only when KeepChanges is True, server rows whose local copy is Unchanged are
                ' split off so they can be merged with preserveChanges False and take the server
                ' values.
                For Each changeRow As DataRow In changesList.ToArray
                    Dim dsRow = (From row In Changes Where Object.Equals(row("ID"), changeRow("ID"))).FirstOrDefault
                    If dsRow IsNot Nothing Then
                        If KeepChanges AndAlso dsRow.RowState = DataRowState.Unchanged Then
                            unchangedModifiedList.Add(changeRow)
                            changesList.Remove(changeRow)
                        End If
                    End If
                Next

                SyncLock ds.Tables(tableName)
                    If unchangedModifiedList.Count > 0 Then
                        ds.Merge(unchangedModifiedList.ToArray, False, MissingSchemaAction.Ignore)
                    End If

                    If changesList.Count > 0 Then
                        ' With KeepChanges False this merge overwrites local values; with True it
                        ' keeps pending local edits on the remaining rows.
                        ds.Merge(changesList.ToArray, KeepChanges, MissingSchemaAction.Ignore)
                    End If

                End SyncLock

			End If


		End Sub

		Public Shared Function GetRouters(ByVal Gateway As Valvivio.Gateway) As IEnumerable(Of Valvivio.Router)

			Call Populate(Gateway)

            ' Returns an empty sequence when the table has no schema. The query is lazy, so the
            ' rows are read only when the result is enumerated.
            Return If(table.Columns.Count = 0,
               Enumerable.Empty(Of Valvivio.Router),
               From row In ds.Tables(tableName).Rows _
               Where row("ParentNumber") = Gateway.Number _
               Select New Valvivio.Router(row, Gateway))

		End Function

		Public Shared Function Create() As DataRow
			Return CreateRow(tableName)
		End Function

		Public Shared Sub Delete(ByVal row As DataRow)
			Call DeleteRow(row)
		End Sub

		Public Shared Sub Add(ByVal row As DataRow)
			AddRow(row, tableName)
		End Sub

		Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
			' Passes the shared adapter, whose only write command is the delete procedure.
			Common.Save(row, theAdapter, transaction)
		End Sub

		Public Shared Sub AcceptChanges(ByVal row As DataRow)
			Common.AcceptChanges(row)
		End Sub

		Public Shared Function GetMaxRowVersion() As Int64

			Return Common.GetMaxRowVersion(tableName)

		End Function

		''' <summary>
		''' This is the Find method.
		''' Because of my current work with LINQ I find the use
		''' of Lambda expressions to be more suited to O/R mapping.
		''' Besides - learning is good and we never stop.
		''' </summary>
		Public Shared Function Find(ByVal Name As String) As DataRow

			' Skips Deleted rows, whose column values cannot be read. The name match is exact
			' through Object.Equals, and the call returns Nothing when no row matches.
			Return ds.Tables(tableName).AsEnumerable.FirstOrDefault(Function(ByVal x) x.RowState <> DataRowState.Deleted AndAlso Object.Equals(x("Name"), Name))

		End Function

		''' <summary>
		''' Handles both RowChanged and RowDeleted, but raises RouterAdded only for an Add on a row
		''' that already has an Original version and ignores every other action.
		''' </summary>
		Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)
			Select Case e.Action

				Case DataRowAction.Add
					If e.Row.HasVersion(DataRowVersion.Original) Then
						'duplicate row add.
						RaiseEvent RouterAdded(e.Row)
					End If

				Case Else
					'do nothing, captured elsewhere
			End Select
		End Sub

#End Region

	End Class
End Namespace
