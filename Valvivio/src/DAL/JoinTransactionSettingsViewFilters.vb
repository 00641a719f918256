' Keeps an in-memory link table in the shared dataset Common.ds that pairs transaction settings
' IDs with view filter IDs, loads it from the database and writes changes back through one shared
' data adapter. The shared constructor builds that adapter and the table schema before any member
' runs. Populate reconciles the local rows for one transaction settings ID against the database,
' raising add and delete events for each difference, and then loads the related view filters.
' GetTransactionSettingsViewFilters calls Populate and joins the link rows to the ViewFilter
' table, while Create, Add, Save and AcceptChanges work on single rows.
Namespace DAL
Friend Class JoinTransactionSettingsViewFilters

    Protected Shared tableName As String = "TransactionSettingsViewFilters"

    ''' <summary>
    ''' Schema-only table; a column count of zero means the schema could not be loaded, which
    ''' Populate and GetTransactionSettingsViewFilters treat as "nothing to return".
    ''' </summary>
    Private Shared table As DataTable

    ''' <summary>
    ''' Shared by Populate for reads and by both Save overloads for writes, so its select parameter
    ''' is shared state.
    ''' </summary>
    Protected Shared theAdapter As System.Data.Common.DbDataAdapter

    Shared Sub New()
        theAdapter = CreateDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Update passes both the current and the original key values, so the stored procedure can find
    ''' the row by its old key even when the key columns themselves were changed.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As System.Data.Common.DbDataAdapter
        Dim theDataAdapter As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter
        Dim selectCommand As System.Data.Common.DbCommand = Common.GetNewCommand()
        Dim insertCommand As System.Data.Common.DbCommand = Common.GetNewCommand()
        Dim updateCommand As System.Data.Common.DbCommand = Common.GetNewCommand()
        Dim deleteCommand As System.Data.Common.DbCommand = Common.GetNewCommand()

        ' Create SELECT Command
        selectCommand.CommandText = "SELECT * FROM TransactionSettingsViewFilters WHERE TransactionSettings_ID = @TransactionSettings_ID"
        ' Only the select command gets its own connection here; Populate opens and closes it
        ' around each fill.
        selectCommand.Connection = Common.GetNewConnection()
        selectCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theDataAdapter.SelectCommand = selectCommand

        ' Create INSERT statement
        insertCommand.CommandText = "InsertTransactionSettingsViewFilters"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@ViewFilter_ID", Enums.DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theDataAdapter.InsertCommand = insertCommand

        ' Create UPDATE statement
        updateCommand.CommandText = "UpdateTransactionSettingsViewFilters"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@ViewFilter_ID", Enums.DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ViewFilter_ID", Enums.DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        theDataAdapter.UpdateCommand = updateCommand

        ' Create DELETE statement
        deleteCommand.CommandText = "sp_deleteViewFilter"
        deleteCommand.CommandType = CommandType.StoredProcedure
        ' Delete binds to the Original version because a deleted row has no Current version to
        ' read.
        deleteCommand.Parameters.Add(Common.CreateParameter("@transactionSettingsID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@viewFilterID", Enums.DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        theDataAdapter.DeleteCommand = deleteCommand

        Return theDataAdapter
    End Function

    ''' <summary>
    ''' When keepChanges and wasModified are both True, the database refresh is skipped and only the
    ''' view filters are loaded; for example, keepChanges True with wasModified False still
    ''' refreshes, but the merge keeps local edits.
    ''' </summary>
    Public Shared Sub Populate(transactionSettingsID As System.Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)

        If Not DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If
        ' Retries loading the schema if the shared constructor could not get it.
        If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
            Exit Sub
        End If

        If Not (keepChanges And wasModified) Then
            Dim rows As List(Of DataRow)
            Dim existingRows As Data.DataTable

            ' Clone copies the structure, including the primary key, which Rows.Find below needs;
            ' it copies no rows.
            existingRows = Common.ds.Tables(tableName).Clone

            ' Locked because the parameter value is shared, so two callers could otherwise fill
            ' with each other's ID.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    theAdapter.Fill(existingRows)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            Dim currentRows = From row In Common.ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionSettings_ID"), transactionSettingsID) Select row

            ' ToArray takes a snapshot because removing rows while enumerating the live table
            ' would break the loop.
            For Each row As DataRow In currentRows.ToArray
                ' Local rows missing from the database, including unsaved added ones, are removed
                ' outright rather than marked deleted, so no delete is later sent.
                If existingRows.Rows.Find(New Object() {row("TransactionSettings_ID"), row("ViewFilter_ID")}) Is Nothing Then
                    RaiseEvent RowDeletedEvent(row("TransactionSettings_ID"), row("ViewFilter_ID"))
                    SyncLock Common.ds.Tables(tableName)
                    Common.ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Only database rows whose ViewFilter_ID has no local match are taken. For example,
            ' local {A,B} against database {B,C} removes A, raises RowAddedEvent for C and merges
            ' it, and leaves local B untouched.
            rows = New List(Of DataRow)(From row As DataRow In existingRows.Rows Where currentRows.FirstOrDefault(Function(x) Object.Equals(x("ViewFilter_ID"), row("ViewFilter_ID"))) Is Nothing Select row)
            For Each row As DataRow In rows
                RaiseEvent RowAddedEvent(row("TransactionSettings_ID"), row("ViewFilter_ID"))
            Next
            SyncLock Common.ds.Tables(tableName)
                ' MissingSchemaAction.Ignore drops any fetched column the dataset table lacks
                ' instead of adding it.
                Common.ds.Merge(rows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If

        ' Runs even when the refresh above was skipped.
        Call ViewFilter.Populate(transactionSettingsID, False, Nothing)
    End Sub

    ''' <summary>
    ''' The returned query is deferred, so each enumeration reads the dataset as it is at that
    ''' moment.
    ''' </summary>
    Public Shared Function GetTransactionSettingsViewFilters(transactionSettings As Valvivio.TransactionSettings) As IEnumerable(Of Valvivio.ViewFilter)

        If Not DbExtensions.DatabaseState.CanConnect Then
            Return Enumerable.Empty(Of Valvivio.ViewFilter)()
        End If

        Populate(transactionSettings.ID)

        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.ViewFilter)()
        End If

        If Common.ds.Tables("ViewFilter").Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.ViewFilter)()
        End If

        ' The ViewFilter_ID version used for the join is chosen per row by Common.LoadedVersion,
        ' and each result is built with the given transaction settings.
        Return From viewfilterRow In Common.ds.Tables("ViewFilter")
               Where viewfilterRow.RowState <> DataRowState.Deleted
               Join transactionSettingsViewFiltersRow In Common.ds.Tables(tableName)
               On viewfilterRow("ID") Equals transactionSettingsViewFiltersRow("ViewFilter_ID", Common.LoadedVersion(transactionSettingsViewFiltersRow))
               Where transactionSettingsViewFiltersRow.RowState <> DataRowState.Deleted AndAlso Object.Equals(transactionSettingsViewFiltersRow("TransactionSettings_ID"), transactionSettings.ID)
               Select New Valvivio.ViewFilter(viewfilterRow, transactionSettings)

    End Function

#Region "Create, Add and Delete"
    ''' <summary>
    ''' The returned row is detached; it is stored only after Add or Save.
    ''' </summary>
    Public Shared Function Create(transactionSettingsID As System.Guid, viewFilterID As System.Guid) As DataRow
        Dim row As DataRow

        row = Common.ds.Tables(tableName).NewRow()
        row("TransactionSettings_ID") = transactionSettingsID
        row("ViewFilter_ID") = viewFilterID

        Return row
    End Function

    Public Shared Sub Add(row As DataRow)
        ' Rows that are already attached, or whose key pair is already present, are ignored
        ' without error.
        If row.RowState = DataRowState.Detached And Not Common.ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("ViewFilter_ID")}) Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub Delete(row As DataRow)
        Common.DeleteRow(row)
    End Sub
#End Region

#Region "Save"
    Public Shared Sub Save(row As DataRow, transaction As System.Data.Common.DbTransaction)
        ' A detached row with no Original version was never loaded, so it is attached here to
        ' reach the adapter as an Added row; detached rows that were loaded before are not
        ' attached again.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows As DataRow(), transaction As System.Data.Common.DbTransaction)
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        Common.Save(rows, theAdapter, transaction)
    End Sub
#End Region

#Region "Data Retrieval Functions"
    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Friend Shared Sub AcceptChanges(transactionSettingsID As Guid)
        ' Deleted rows are read through their Original version because reading Current throws for
        ' them; ToArray is needed because accepting a deletion removes the row from the table.
        For Each row In Common.ds.Tables(tableName).AsEnumerable.Where(Function(r) r("TransactionSettings_ID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray
            Common.AcceptChanges(row)
        Next
    End Sub

    ''' <summary>
    ''' Looks up the composite primary key and returns Nothing when there is no match, including
    ''' after RemoveRowFromMemory.
    ''' </summary>
    Public Shared Function Find(transactionSettingsID As Guid, viewFilterID As Guid) As DataRow
        Return Common.ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, viewFilterID})
    End Function

    Public Shared Function Find(transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        ' Includes added and modified rows but skips deleted ones.
        Return From row As DataRow In Common.ds.Tables(tableName).Rows
               Where row.RowState <> DataRowState.Deleted AndAlso DirectCast(row("TransactionSettings_ID"), System.Guid) = transactionSettingsID
    End Function


    ''' <summary>
    ''' Removes the row without marking it deleted, so nothing is sent to the database.
    ''' </summary>
    Public Shared Sub RemoveRowFromMemory(transactionSettingsID As Guid, viewFilterID As Guid)
        Dim row As DataRow

        row = Find(transactionSettingsID, viewFilterID)

        If row IsNot Nothing Then
            Common.ds.Tables(tableName).Rows.Remove(row)
        End If
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Raised by Populate for each database row that is new to the dataset; RowDeletedEvent is
    ''' raised just before a stale local row is removed.
    ''' </summary>
    Friend Shared Event RowAddedEvent(transactionSettingsID As Guid, viewFilterID As Guid)

    Friend Shared Event RowDeletedEvent(transactionSettingsID As Guid, viewFilterID As Guid)

#End Region

End Class
End Namespace
