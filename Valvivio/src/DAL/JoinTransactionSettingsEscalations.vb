' Keeps an in-memory link table between transaction settings and escalations inside the shared
' dataset ds, and keeps it in step with the database through one shared data adapter. Populate
' loads the database rows for one transaction settings ID, drops unchanged local rows the database
' no longer has, and merges in pairs that memory lacks. GetTransactionSettingsEscalations
' refreshes this table and the escalation table, then joins them on escalation ID to build
' Escalation objects. Create, Add and Save put rows into ds.Tables(tableName), and Save hands them
' to Common.Save with the adapter, whose commands read TransactionSettings_ID and Escalation_ID
' from each row.
Imports System.Data.Common

Namespace DAL
Friend Class JoinTransactionSettingsEscalations

    ''' <summary>
    ''' Names both the schema copy built in the shared constructor and the table looked up in
    ''' ds.Tables.
    ''' </summary>
    Protected Shared tableName As String = "TransactionSettingsEscalations"
    ''' <summary>
    ''' Holds only the schema; Populate and GetTransactionSettingsEscalations read its column count
    ''' to tell whether the schema has loaded.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared by every call, so the select parameter value and connection set in Populate are
    ''' shared state and are locked there.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Friend Shared Event RowAddedEvent(ByVal transactionSettingsID As Guid, ByVal escalationID As Guid)
    Friend Shared Event RowDeletedEvent(ByVal transactionSettingsID As Guid, ByVal escalationID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand = GetNewCommand()
        Dim insertCommand = GetNewCommand()
        Dim updateCommand = GetNewCommand()
        Dim deleteCommand = GetNewCommand()

        selectCommand.CommandText = "SELECT * FROM TransactionSettingsEscalations WHERE TransactionSettings_ID = @TransactionSettings_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertTransactionSettingsEscalations"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Escalation_ID", Enums.DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateTransactionSettingsEscalations"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Escalation_ID", Enums.DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Original versions locate the stored row by its old key pair, while the Current
        ' parameters give the new values, so a row whose key columns changed can still be matched.
        updateCommand.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Escalation_ID", Enums.DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        deleteCommand.CommandText = "sp_deleteEscalation"
        deleteCommand.CommandType = CommandType.StoredProcedure
        ' Uses the Original versions because a deleted DataRow has no Current version, and reading
        ' it would throw.
        deleteCommand.Parameters.Add(CreateParameter("@transactionSettingsID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@escalationID", Enums.DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' When keepChanges and wasModified are both true it returns at once and leaves memory
    ''' untouched; keepChanges alone is passed to Merge as its preserve-changes flag.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
        If DatabaseState.CanConnect Then
            ' A column count of zero means the schema is not loaded yet; if FillSchema also fails,
            ' nothing is read or changed.
            If table.Columns.Count <> 0 OrElse FillSchema(table) Then
                If keepChanges And wasModified Then Exit Sub

                ' Clone copies the schema, including the primary key that Rows.Find below needs,
                ' but no rows.
                Dim dbTable = ds.Tables(tableName).Clone
                Dim dbChangedRows As List(Of DataRow)
                Dim de As Exception

                ' Without this lock two threads could overwrite each other's ID parameter or open
                ' the same connection twice.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

                    Try
                        ' On failure it logs, sets CanConnect to False so later calls skip the
                        ' database, and returns without touching memory.
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        de = ex
                        ErrorManagement.LogError(de.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try

                    Try
                        theAdapter.Fill(dbTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' A lazy query; ToArray below takes a snapshot, because removing rows while
                ' enumerating the collection would fail.
                Dim toBeDeleted = From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("TransactionSettings_ID"), transactionSettingsID) Select row

                For Each row In toBeDeleted.ToArray
                    ' Only Unchanged rows are removed, so unsaved Added or Modified rows survive.
                    ' Example: memory holds (T,E1) Unchanged and (T,E2) Added, the database holds
                    ' neither; E1 is removed and E2 stays.
                    If dbTable.Rows.Find(New Object() {row("TransactionSettings_ID"), row("Escalation_ID")}) Is Nothing AndAlso row.RowState = DataRowState.Unchanged Then
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                Next

                'Records that exists in the database but not in the local memory
                dbChangedRows = New List(Of DataRow)(From row As DataRow In dbTable.Rows Where toBeDeleted.FirstOrDefault(Function(x) Equals(x("TransactionSettings_ID"), row("TransactionSettings_ID")) And Equals(x("Escalation_ID"), row("Escalation_ID"))) Is Nothing Select row)

                ' toBeDeleted was re-evaluated after the removals, so only pairs missing from
                ' memory are merged. Example: database has (T,E1),(T,E3), memory has (T,E1); only
                ' (T,E3) is merged.
                SyncLock ds.Tables(tableName)
                    ' MissingSchemaAction.Ignore drops any incoming column the target table lacks
                    ' instead of adding it.
                    ds.Merge(dbChangedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End SyncLock

            End If
        End If
    End Sub

    Public Shared Function GetTransactionSettingsEscalations(ByVal transactionSettings As Global.Valvivio.TransactionSettings) As IEnumerable(Of Global.Valvivio.Escalation)
        If DatabaseState.CanConnect Then

            '------------------------------------'
            ' First retrieve data from database  '
            '------------------------------------'
            Populate(transactionSettings.ID)
            ' Refreshes the escalation table for the same ID so the join below sees current rows.
            Escalation.Populate(transactionSettings.ID, False, Nothing)

            ' Both schemas must be loaded; otherwise the method falls through to the empty result.
            If table.Columns.Count <> 0 AndAlso ds.Tables("Escalation").Columns.Count <> 0 Then

                ' Create Anonymous IEnumerable Object with the joined result
                Dim escalationRows = ds.Tables("Escalation").AsEnumerable()
                Dim tseRows = ds.Tables(tableName).AsEnumerable()

                ' Evaluated lazily, so the join runs when the caller enumerates and reflects the
                ' tables at that moment, not at return.
                Dim joinedResult = From escalationRow In escalationRows
                                   Join tseRow In tseRows
                                   On escalationRow("ID") Equals tseRow("Escalation_ID")
                                   Select escalationRow, tseRow
                ' Return transaction settings escalations
                Return From al In joinedResult
                       Where Equals(al.tseRow("TransactionSettings_ID"), transactionSettings.ID)
                       Select New Global.Valvivio.Escalation(al.escalationRow, transactionSettings)

            End If
        End If

        ' Reached when the database is unreachable or either schema is missing.
        Return Enumerable.Empty(Of Global.Valvivio.Escalation)
    End Function

    ''' <summary>
    ''' The row is detached; it joins the table only through Add or Save.
    ''' </summary>
    Public Shared Function Create(ByVal transactionSettingsID As Guid, ByVal escalationID As Guid) As DataRow
        Dim row = ds.Tables(tableName).NewRow
        row("TransactionSettings_ID") = transactionSettingsID
        row("Escalation_ID") = escalationID
        Return row
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        ' A pair already in the table is ignored silently, as is a row that is already attached.
        If row.RowState = DataRowState.Detached And ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("Escalation_ID")}) = False Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        deleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Only a fresh detached row, one with no Original version, is attached first so the
        ' adapter treats it as an insert.
        If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Attaches each fresh detached row, then saves the whole array under the one transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(ByVal transactionSettingsID As Guid, ByVal escalationID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, escalationID})
    End Function

    ''' <summary>
    ''' Deleted rows are skipped because reading their values throws; the cast expects a non-null
    ''' Guid in every remaining row.
    ''' </summary>
    Public Shared Function Find(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        Return From row As DataRow In ds.Tables(tableName).Rows
               Where row.RowState <> DataRowState.Deleted AndAlso CType(row("TransactionSettings_ID"), Guid) = transactionSettingsID
    End Function

    ''' <summary>
    ''' Rows.Remove takes the row out entirely instead of marking it deleted, so no delete reaches
    ''' the database on the next save.
    ''' </summary>
    Public Shared Sub RemoveRowFromMemory(ByVal transactionSettingsID As Guid, ByVal escalationID As Guid)
        Dim row = Find(transactionSettingsID, escalationID)
        If row IsNot Nothing Then
            ds.Tables(tableName).Rows.Remove(row)
        End If
    End Sub

End Class
End Namespace
