' Keeps the in-memory table that links transaction settings to video actions in step with the
' database, and writes changes back. Populate reads one settings ID's rows into a scratch table
' and removes in-memory rows the database no longer has, raising RowDeletedEvent for each. It
' raises RowAddedEvent for fetched rows not yet in memory, merges them in, then loads the video
' actions. Create builds a row, Add or Save attach it, Save writes through the one shared adapter
' inside the caller's transaction, and AcceptChanges settles rows in memory.
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
Friend Class JoinTransactionSettingsVideoActions

    Protected Shared tableName As String = "TransactionSettingsVideoActions"
    Private Shared table As DataTable
    ''' <summary>
    ''' Built once when the type loads, so every Save call shares these commands. VB runs shared
    ''' field initializers before the Shared Sub New body, so the adapter exists before the table is
    ''' created.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Friend Shared Event RowAddedEvent(transactionSettingsID As Guid, videoActionID As Guid)

    Friend Shared Event RowDeletedEvent(transactionSettingsID As Guid, videoActionID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        ' Only the select command gets its own connection here. Insert and update call stored
        ' procedures, while delete is plain text.
        selectCommand.CommandText = "SELECT * FROM TransactionSettingsVideoActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
        selectCommand.Connection = GetNewConnection()

        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertTransactionSettingsVideoActions"
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@VideoAction_ID", DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateTransactionSettingsVideoActions"
        updateCommand.CommandType = CommandType.StoredProcedure

        updateCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@VideoAction_ID", DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Update sends both Current and Original key values so the procedure can find the row by
        ' its old key. Changing VideoAction_ID from A to B sends @VideoAction_ID = B and
        ' @Original_VideoAction_ID = A.
        updateCommand.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_VideoAction_ID", DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.UpdateCommand = updateCommand

        deleteCommand.CommandText = "DELETE FROM TransactionSettingsVideoActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND VideoAction_ID = @Original_VideoAction_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_VideoAction_ID", DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.DeleteCommand = deleteCommand

        Return da
    End Function

    Public Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
        ' Returns quietly once the database has been flagged unreachable. The catch below sets
        ' that flag, so a failed open makes later calls skip loading as well.
        If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

        ' The schema is filled here if the table still has no columns. If that fails, nothing is
        ' loaded.
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Exit Sub
        End If

        ' The database is read unless both keepChanges and wasModified are true. The video actions
        ' are populated either way.
        If Not (keepChanges And wasModified) Then
            ' Clone copies the schema with its primary key, which the Rows.Find check below relies
            ' on.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone
            Dim rows As IEnumerable(Of DataRow)
            Dim addedRows As List(Of DataRow)

            ' The lock is taken because the parameter value and the connection belong to the
            ' shared command, which other callers also use.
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
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Only the database data that isn't better in memory may be stored in DataSet:
            rows = From row In ds.Tables(tableName).AsEnumerable
                   Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("TransactionSettings_ID"), transactionSettingsID)
                   Select row

            ' Remove rows that were already added to DataSet and deleted in database:
            For Each row In rows.ToArray ' Copy To Array To allow changing of collection
                ' A row that is in memory but missing from the fetched rows is treated as deleted
                ' in the database. The event fires before removal, so handlers can still read the
                ' row.
                If tempTable.Rows.Find(New Object() {row("TransactionSettings_ID"), row("VideoAction_ID")}) Is Nothing Then
                    RaiseEvent RowDeletedEvent(row("TransactionSettings_ID"), row("VideoAction_ID"))
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Detect added rows:
            addedRows = New List(Of DataRow)(From row As DataRow In tempTable.Rows
                                             Where rows.FirstOrDefault(Function(x) Equals(x("VideoAction_ID"), row("VideoAction_ID"))) Is Nothing
                                             Select row)

            ' Raise Event for each row added to DataSet in database:
            For Each row In addedRows
                ' A fetched row counts as added when no in-memory row for this settings ID has its
                ' VideoAction_ID. Events fire before the merge, so handlers won't yet find the row
                ' in the DataSet.
                RaiseEvent RowAddedEvent(row("TransactionSettings_ID"), row("VideoAction_ID"))
            Next
            SyncLock ds.Tables(tableName)
                ' Only the new rows are merged, so rows already in memory keep their values and
                ' aren't refreshed from the database. MissingSchemaAction.Ignore drops columns the
                ' target table lacks.
                ds.Merge(addedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If

        VideoAction.Populate(transactionSettingsID, False, Nothing)
    End Sub

    ''' <summary>
    ''' The row is returned detached. It joins the table only through Add or Save.
    ''' </summary>
    Public Shared Function Create(transactionSettingsID As Guid, videoActionID As Guid) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow

        row("TransactionSettings_ID") = transactionSettingsID
        row("VideoAction_ID") = videoActionID

        Return row
    End Function

    Public Shared Sub Add(row As DataRow)
        ' A row that is already attached, or whose key pair already exists, is ignored. Both
        ' conditions are evaluated because And is not short-circuiting.
        If row.RowState = DataRowState.Detached And Not ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("VideoAction_ID")}) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        ' Only a detached row with no Original version is attached, so the adapter sees it as
        ' Added and runs the insert procedure.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub


    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    Friend Shared Sub AcceptChanges(transactionSettingsID As Guid)
        Dim query As IEnumerable(Of DataRow)
        Dim rows As IEnumerator(Of DataRow) = Nothing

        Try
            ' Deleted rows are matched on their Original value because their Current value can't
            ' be read. The query is copied to an array because accepting a deleted row removes it
            ' from the collection during the loop.
            query = (From row In ds.Tables(tableName).AsEnumerable Where row("TransactionSettings_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray
            rows = query.GetEnumerator
            While rows.MoveNext
                Common.AcceptChanges(rows.Current)
            End While
        Finally
            ' The enumerator is disposed by hand because it is walked with MoveNext instead of For
            ' Each.
            If Not rows Is Nothing Then
                Dim counter As IDisposable = rows
                counter.Dispose()
            End If
        End Try
    End Sub


    Public Shared Function Find(transactionSettingsID As Guid, videoActionID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, videoActionID})
    End Function
    Public Shared Function Find(transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        ' The query is lazy, so it reflects the table at the moment it is enumerated. Deleted rows
        ' are skipped.
        Return From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso CType(row("TransactionSettings_ID"), Guid) = transactionSettingsID
    End Function

    Public Shared Sub RemoveRowFromMemory(transactionSettingsID As Guid, videoActionID As Guid)
        Dim row As DataRow
        row = Find(transactionSettingsID, videoActionID)
        If Not row Is Nothing Then
            ' Unlike Delete, Remove drops the row without marking it deleted, so no later Save
            ' will send a DELETE for it.
            ds.Tables(tableName).Rows.Remove(row)
        End If
    End Sub
End Class
End Namespace
