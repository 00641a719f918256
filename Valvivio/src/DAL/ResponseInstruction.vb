' Keeps response-instruction rows for one transaction-settings ID in the shared dataset table,
' reloads them from the database and writes changes back through one shared data adapter. Populate
' reads the database rows into an empty clone of the table and removes local rows that no longer
' exist there, raising events. It then merges in rows whose RowVersion is above the highest one
' held locally. GetResponseInstruction calls Populate before reading, and the Save overloads
' attach new detached rows to the table before passing them with the adapter to Common.Save.
Imports System.Runtime.CompilerServices
Imports System.String
Imports System.Data.Common

Namespace DAL
Friend Class ResponseInstruction

    Private Shared tableName As String = "ResponseInstruction"
    Private Shared table As DataTable
    ''' <summary>
    ''' VB runs shared field initializers before the Shared Sub New body, so the adapter exists
    ''' before the schema is filled into table. Every caller uses this one adapter, which is why
    ''' Populate locks its select command.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        'Fill the schema, without data. This ensures its there before any real data is added.
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' The select is parameterized text, while insert, update and delete are stored procedures.
    ''' Each parameter is bound to a source column and a row version, so the adapter can take its
    ''' values from each row it saves. Only the select command is given a connection here.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()
        Dim SelectCommand As DbCommand = GetNewCommand()
        Dim InsertCommand As DbCommand = GetNewCommand()
        Dim UpdateCommand As DbCommand = GetNewCommand()
        Dim DeleteCommand As DbCommand = GetNewCommand()

        SelectCommand.CommandText = "SELECT * FROM ResponseInstruction " &
                                    "WHERE TransactionSettings_ID = @TransactionSettings_ID"
        SelectCommand.Connection = GetNewConnection()
        ' The bound column is not used for selection; Populate sets this parameter's Value
        ' directly before each Fill.
        SelectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = SelectCommand

        InsertCommand.CommandText = "InsertResponseInstruction"
        InsertCommand.CommandType = CommandType.StoredProcedure
        InsertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        ' A size of -1 is the ADO.NET convention for an unbounded string parameter.
        InsertCommand.Parameters.Add(CreateParameter("@Instruction", Enums.DbDataType.NVarChar, -1, "Instruction", DataRowVersion.Current, True, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@Map_ID", Enums.DbDataType.UniqueIdentifier, 16, "Map_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = InsertCommand

        UpdateCommand.CommandText = "UpdateResponseInstruction"
        UpdateCommand.CommandType = CommandType.StoredProcedure
        UpdateCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Instruction", Enums.DbDataType.NVarChar, -1, "Instruction", DataRowVersion.Current, True, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Map_ID", Enums.DbDataType.UniqueIdentifier, 16, "Map_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        ' Both ID and RowVersion are sent as their Original versions, so the procedure gets the
        ' values the row was loaded with rather than any edited ones.
        UpdateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = UpdateCommand

        DeleteCommand.CommandText = "sp_deleteResponseInstructions"
        DeleteCommand.CommandType = CommandType.StoredProcedure
        ' Original is required because a row in the Deleted state has no Current version.
        DeleteCommand.Parameters.Add(CreateParameter("@responseInstructionID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = DeleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' keepChanges controls whether local edits survive the merge. modifiedIDs names local rows
    ''' whose removal on the database is reported through ModifiedRowDeletedEvent. If the database
    ''' is marked unreachable, nothing is loaded and the local table is left as it is.
    ''' </summary>
    Public Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        Dim maxRowVersion As Long

        If DatabaseState.CanConnect Then

            ' If the static constructor left the table without columns, the schema fill is
            ' retried, and the method gives up quietly if that fails too.
            If Not table.Columns.Count > 0 Then
                If Not FillSchema(table) Then Exit Sub
            End If

            'Prepare the empty "temp" table
            Dim tempTable As DataTable = ds.Tables(tableName).Clone

            ' The lock stops two callers from overwriting each other's parameter value or using
            ' the shared connection at the same time.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
                Try
                    ' A failed open is logged and marks the database unreachable, so later calls
                    ' skip the query until something sets CanConnect again.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    ' If Fill throws, Finally still closes the connection and the exception still
                    ' propagates.
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'get the datatable with matching transactionsettingsID
            Dim resultRows = From row As DataRow In ds.Tables(tableName)
                             Where Equals(row("TransactionSettings_ID"), transactionSettingsID) Select row

            'Remove any modified rows which have been deleted
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                ' The handler gets a detached copy holding the row's values, because the next loop
                ' may remove the original row from the table.
                For Each row In (From x In resultRows Where modifiedIDs.Contains(x("ID"))).ToArray
                    If tempTable.Rows.Find(row("ID")) Is Nothing Then
                        Dim rowCopy = ds.Tables(tableName).NewRow
                        For Each c As DataColumn In ds.Tables(tableName).Columns
                            rowCopy(c) = row(c)
                        Next
                        RaiseEvent ModifiedRowDeletedEvent(rowCopy)
                    End If
                Next
            End If

            'Find all the rows in the main table which have been deleted from the db
            For Each row In resultRows.ToArray
                ' Rows still in the Added state exist only locally, so their absence from the
                ' database does not mean they were deleted. ToArray takes a snapshot first because
                ' rows are removed from the collection the query reads.
                If tempTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                    RaiseEvent RowDeletedEvent(row("ID"), New System.EventArgs)
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' The deferred query runs again here, so the maximum is taken only over local rows
            ' that survived the removals. For example, if the local rows are at 100 and 120 and
            ' the database returns 100, 120 and 135, only the 135 row is treated as new.
            maxRowVersion = Common.GetMaxRowVersion(resultRows)

            'Create a list of added records
            Dim addedRows As New List(Of DataRow)(From r As DataRow In tempTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
            'and a list of added records which has already been added by the user change
            Dim preChangedRows As New List(Of DataRow)
            ' The loop reads a copy because addedRows is changed inside it.
            For Each row In addedRows.ToArray
                Dim rowID As Guid = row("ID")
                'get the modified row...IF THERE IS ONE
                Dim localRow = resultRows.FirstOrDefault(Function(x) Equals(x("ID"), rowID))

                'It could be either added by the user (which will get merged into the main table and marked as Added)
                If localRow Is Nothing Then
                    ' A row with no local counterpart is announced before the merge, so handlers
                    ' see the row from the temp table.
                    RaiseEvent RowAddedEvent(row, New System.EventArgs)
                    'Or it could be merged into the temporary table and remain Unchanged
                ElseIf keepChanges AndAlso localRow.RowState = DataRowState.Unchanged Then
                    preChangedRows.Add(row)
                    addedRows.Remove(row)
                End If
            Next


            'Merge the table with the existing table, if it is sent in, modifications will be preserved.
            SyncLock ds.Tables(tableName)
                ' Merge matches rows by primary key. preserveChanges False lets the incoming
                ' values replace the local current values.
                If preChangedRows.Count > 0 Then ds.Merge(preChangedRows.ToArray, False, MissingSchemaAction.Ignore)
                If addedRows.Count > 0 Then ds.Merge(addedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub

    Public Shared Function GetResponseInstruction(ByVal transactionSettings As Valvivio.TransactionSettings) As Valvivio.ResponseInstruction
        ' The table is reloaded before every read and no local edits are kept. If the database is
        ' unreachable, the rows already held are used as they are.
        Populate(transactionSettings.ID, False, Nothing)

        ' An empty table yields a new, unsaved instance; if the table holds only other settings'
        ' rows, the query below also yields a new, unsaved instance.
        If ds.Tables(tableName).Rows.Count = 0 Then
            Return New Valvivio.ResponseInstruction(transactionSettings)
        End If

        ' ElementAtOrDefault yields Nothing when no row matches, and If then builds a new, unsaved
        ' instance.
        Return If((From row As DataRow In ds.Tables(tableName)
                Where CType(row("TransactionSettings_ID"), Guid) = transactionSettings.ID
                Select New Valvivio.ResponseInstruction(row, transactionSettings)).ElementAtOrDefault(0),
                New Valvivio.ResponseInstruction(transactionSettings))
    End Function

    ''' <summary>
    ''' These events are shared, so a handler receives the events from every Populate call, whatever
    ''' settings ID it was for.
    ''' </summary>
    Public Shared Event RowAddedEvent(row As System.Data.DataRow, e As System.EventArgs)
    Public Shared Event RowDeletedEvent(id As Guid, e As System.EventArgs)
    Public Shared Event ModifiedRowDeletedEvent(row As System.Data.DataRow)

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(row As System.Data.DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(row As System.Data.DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)

        ' Only a detached row with no Original version is attached. Adding it puts it in the Added
        ' state, which the adapter's InsertCommand handles.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        'Ensure that the rows are all added to the datatable
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
        Next
        ' Each row is attached first by the same rule as the single-row Save, so new rows reach
        ' the adapter in the Added state.
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As System.Data.DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows() As System.Data.DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' The search covers every loaded row whatever its settings ID and returns Nothing when the ID
    ''' is absent. Rows.Find throws if the table has no primary key.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    ''' <summary>
    ''' The maximum is limited to rows whose TransactionSettings_ID column matches the given ID.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(transactionsettingsID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "TransactionSettings_ID", transactionsettingsID)
    End Function

End Class
End Namespace
