Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Xml.Serialization
Imports Valvivio.Enums


Namespace DAL
    ''' <summary>
    ''' Keeps the whole OutputModuleColumn table cached in Common.ds, keyed by Type. Listeners learn
    ''' of added and deleted rows through the shared events raised from Populate.
    ''' </summary>
    Friend Class OutputModuleColumn
#Region " Constructor "
        Shared Sub New()

            ' Get the table schema so that we can create new rows, 
            ' even when through a deserialization.
            table = CreateTableAndFillSchema(tableName)

        End Sub
#End Region

#Region " Events "
        ''' <summary>
        ''' Raised before merging with the fetched row, not a cached one.
        ''' </summary>
        Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised before the cached row is removed and carries only its Type.
        ''' </summary>
        Public Shared Event RowDeletedEvent(ByVal type As OutputModuleTypes, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised with a detached copy of a cached row whose Type was listed as modified but is
        ''' gone from the database.
        ''' </summary>
        Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)
#End Region

#Region " Data Updating "
        Private Shared Function CreateDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim selectCommand As DbCommand = GetNewCommand()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            ' Has no parameters, so every Populate reads the entire table in Position order.
            selectCommand.CommandText = "SELECT * FROM OutputModuleColumn ORDER BY Position"
            selectCommand.Connection = GetNewConnection()
            da.SelectCommand = selectCommand

            updateCommand.CommandText = "UpdateOutputModuleColumn"
            updateCommand.CommandType = CommandType.StoredProcedure
            ' The row is identified by @Type. No RowVersion is passed with the update.
            updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Used", DbDataType.Bit, 1, "Used", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Position", DbDataType.Int, 4, "Position", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            da.UpdateCommand = updateCommand

            Return da
        End Function

        Public Shared Sub Populate(
                    Optional ByVal keepChanges As Boolean = False,
                    Optional ByVal modifiedTypes As List(Of OutputModuleTypes) = Nothing)

            If Not DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            ' Get a copy of the table with no data in it but with all of the same settings as Common.Connections.ds.Tables(tableName).
            ' We will Fill this table instead because it is faster this way.
            Dim newTable As DataTable = Common.ds.Tables(tableName).Clone

            ' SqlAdapter will clear the table by default before filling and we don't want this.
            ' So first Fill newTable with no data then Merge it into Common.Connections.ds.Tables(tableName).

            SyncLock theAdapter.SelectCommand
                ' On failure the error is logged and the database is marked unreachable, and the
                ' cache is left unchanged.
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(newTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Typed wrapper for the DataRowCollection.

            Dim qDataRows As _
                IEnumerable(Of DataRow) = _
                Common.ds.Tables(tableName).AsEnumerable.Select(Function(row) row)

            ' Runs only when keepChanges is set and modifiedTypes has at least one entry.
            If keepChanges AndAlso modifiedTypes IsNot Nothing AndAlso modifiedTypes.Count > 0 Then
                ' This was added to support RFID page beacuse it turns the OutputModule manager on and off and when you turn the DE1000 beeper off we don't want it coming back on.
                For Each modiredRow In qDataRows.Where(Function(row) modifiedTypes.Contains(row("Type"))).ToArray
                    ' Find works because Clone carries over the primary key on Type.
                    Dim fm As DataRow = newTable.Rows.Find(modiredRow("Type"))
                    If fm Is Nothing Then
                        ' NewRow gives a row that is never added to the table. The handler
                        ' therefore receives a copy that stays readable after the cached row is
                        ' removed below.
                        Dim newRow As DataRow = Common.ds.Tables(tableName).NewRow
                        ' Use this instead of ItemArray to avoid RowVerion column.
                        For Each col As DataColumn In Common.ds.Tables(tableName).Columns
                            newRow(col) = modiredRow(col)
                        Next
                        RaiseEvent ModifiedRowDeletedEvent(newRow)
                    End If
                Next
            End If

            ' The snapshot is needed because Remove changes the table that qDataRows enumerates.
            ' Rows still Added locally are kept.
            For Each deleted In qDataRows.ToArray
                Dim fm As DataRow = newTable.Rows.Find(deleted("Type"))

                If fm Is Nothing And deleted.RowState <> DataRowState.Added Then
                    ' Raised before Remove, so handlers still find the row in the table.
                    RaiseEvent RowDeletedEvent(CType(deleted("Type"), OutputModuleTypes), New EventArgs)
                    SyncLock Common.ds.Tables(tableName)
                    Common.ds.Tables(tableName).Rows.Remove(deleted)
                    End SyncLock
                End If
            Next

            ' Get the highest RowVersion.

            Dim maxRowVersion As Long = Common.GetMaxRowVersion(qDataRows)

            ' Get all of the added and modified rows as a list that can be modified.

            Dim addedModifiedRows = _
                    New List(Of DataRow)(newTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))

            ' Find each row that has been added or modified and add or update it in the table.

            ' Merge all of the modified and added rows that are not modified.

            Dim refreshedRows As New List(Of DataRow)

            ' qDataRows is deferred, so removed rows are no longer seen here. A Type with no
            ' cached row is reported as added and still merged below.
            For Each retreived In addedModifiedRows.ToArray
                Dim type As OutputModuleTypes = CType(retreived("Type"), OutputModuleTypes)
                Dim modified As DataRow = qDataRows.FirstOrDefault(Function(x) x("Type") = type)
                If modified Is Nothing Then
                    RaiseEvent RowAddedEvent(retreived, New EventArgs)
                Else
                    ' A cached row with no pending edits is merged with preserveChanges False. A
                    ' row with edits stays in addedModifiedRows, so with keepChanges those edits
                    ' survive the merge.
                    If keepChanges AndAlso modified.RowState = DataRowState.Unchanged Then
                        refreshedRows.Add(retreived)
                        addedModifiedRows.Remove(retreived)
                    End If

                End If
            Next

            ' Merge the newly retrieved rows into the table.

            ' Lock the table while we merge.

            SyncLock Common.ds.Tables(tableName)

                If refreshedRows.Count > 0 Then
                    ' Neither modified or added, so should be refreshed and has no changes, so we can set them back to Unchanged (AcceptChanges).
                    Common.ds.Merge(refreshedRows.ToArray, False, MissingSchemaAction.Ignore)
                End If

                If addedModifiedRows.Count > 0 Then
                    ' Merge modified and added rows but don't clear changes because other people may still be editing these rows.
                    Common.ds.Merge(addedModifiedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If

            End SyncLock

        End Sub
#End Region

#Region " Data Access "
        ' Database table name. Used in populating and saving.
        Private Shared tableName As String = "OutputModuleColumn"

        ' Table to hold schema so that we can safely clone the table to send through remoting.
        Private Shared table As DataTable

        ' SqlDataAdapter used to fill this table. 
        Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

        ''' <summary>
        ''' The query is deferred. Rows are wrapped only when enumerated, so a later Populate
        ''' changes what another enumeration returns.
        ''' </summary>
        Public Shared Function GetOutputModuleColumns() As IEnumerable(Of Valvivio.OutputModuleColumn)
            Populate()
            Dim qdataRows = Common.ds.Tables(tableName).AsEnumerable
            Return (From row In qdataRows Select New Valvivio.OutputModuleColumn(row))
        End Function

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
        ''' Looks up by Type and returns Nothing when no row matches.
        ''' </summary>
        Public Shared Function Find(ByVal type As OutputModuleTypes) As DataRow
            Return ds.Tables(tableName).Rows.Find(type)
        End Function

        ''' <summary>
        ''' Returns the highest RowVersion across the whole table, not a subset.
        ''' </summary>
        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

#End Region

    End Class
End Namespace
