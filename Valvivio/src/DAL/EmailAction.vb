' Keeps a shared in-memory cache of email-action rows in the dataset ds, scoped to a
' transaction-settings owner through the TransactionSettingsEmailActions join table, and syncs it
' with the database through one shared data adapter. Populate fetches an owner's rows into a
' scratch table. It reports rows that are gone from the server, then merges in rows whose
' RowVersion is newer than any cached one. Save sends local changes through the adapter's
' stored-procedure insert and update and its plain delete. Deleting a join row removes the
' matching actions from the cache through the handler wired in the shared constructor.
Option Explicit On
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class EmailAction

    Private Shared tableName As String = "EmailAction"
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()
    ''' <summary>
    ''' Populate uses this table only to check and fill the schema; cached data lives in
    ''' ds.Tables(tableName).
    ''' </summary>
    Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

    Public Shared Event RowAddedEvent(row As DataRow, type As EventActionType, transactionSettingsID As Guid)
    Public Shared Event RowDeletedEvent(id As Guid, e As EventArgs)
    Public Shared Event ModifiedRowDeletedEvent(row As DataRow)

    ''' <summary>
    ''' Runs once before any shared member is used, so the join-table subscription exists before the
    ''' first Populate or Save.
    ''' </summary>
    Shared Sub New()
        'handle events
        AddHandler JoinTransactionSettingsEmailActions.RowDeletedEvent, AddressOf ActionJoinRowDeletedHandler
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        'select
        selectCommand.CommandText =
        "SELECT EmailAction.* " +
        "FROM   EmailAction " +
        "       INNER JOIN TransactionSettingsEmailActions ON EmailAction.ID = TransactionSettingsEmailActions.EmailAction_ID " +
        "WHERE  TransactionSettingsEmailActions.TransactionSettings_ID = @TransactionSettings_ID"
        ' Only the select command gets a connection here; Populate opens and closes it around each
        ' fill.
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand

        'insert
        insertCommand.CommandText = "InsertEmailAction"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SendPicture", DbDataType.Bit, 1, "SendPicture", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCommand

        'update
        updateCommand.CommandText = "UpdateEmailAction"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SendPicture", DbDataType.Bit, 1, "SendPicture", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update matches on the original ID and original RowVersion, so the stored procedure
        ' sees the row as it was when fetched, not as edited.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        da.UpdateCommand = updateCommand

        'delete
        deleteCommand.CommandText = "DELETE FROM EmailAction WHERE ID = @Original_ID"
        ' Deleted rows have no current version, so the key is read from the Original version.
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.DeleteCommand = deleteCommand

        Return da
    End Function

    ''' <summary>
    ''' With keepChanges, local edits survive the refresh. modifiedIDs lists rows the caller has
    ''' edited, so those whose server copy vanished can be reported before they are dropped.
    ''' </summary>
    Public Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)

        ' When the database is marked unreachable the cache is left untouched.
        If Not DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If

        ' The schema is filled lazily; if that still fails, nothing is fetched.
        If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
            Exit Sub
        End If

        'create a new data table (to hold the data about to be fetched):
        Dim newTable As DataTable = ds.Tables(tableName).Clone()

        'fetch the data for the given owner:
        SyncLock theAdapter.SelectCommand
            ' The select command and its parameter are shared, so setting the owner ID and filling
            ' happen under one lock.
            theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                ' Clearing CanConnect makes later Populate calls exit at the first check instead
                ' of retrying the connection.
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(newTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' This query is deferred, so each later enumeration sees the table as it is at that
        ' moment, including removals made below.
        Dim rows = From row In ds.Tables(tableName)
                         Join tsRow In ds.Tables("TransactionSettingsEmailActions")
                       On row("ID") Equals tsRow("EmailAction_ID")
                    Where Equals(tsRow("TransactionSettings_ID"), transactionSettingsID)
                    Select row

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            'rows in a modified entry whose ID is not in the server - they have been deleted from the server
            For Each modifiedRow In (From row In rows Where modifiedIDs.Contains(CType(row("ID"), Guid))).ToArray()
                ' A locally edited row the server no longer returns is copied into a new detached
                ' row. Listeners receive the copy because the loop below removes the cached row.
                If newTable.Rows.Find(modifiedRow("ID")) Is Nothing Then
                    'create a brand new row duplicating the one in the modified shadow cache
                    Dim newRow As DataRow = ds.Tables(tableName).NewRow()
                    For Each column As DataColumn In ds.Tables(tableName).Columns
                        newRow(column) = modifiedRow(column)
                    Next
                    RaiseEvent ModifiedRowDeletedEvent(newRow)
                End If
            Next
        End If

        For Each row In rows.ToArray()
            ' Rows still in Added state were never saved, so their absence from the server is
            ' expected and they are kept.
            If newTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs())
                ' Rows.Remove discards the row without marking it Deleted, so no delete is sent to
                ' the database on a later save.
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next
        ' Computed after the removals, because the deferred query now sees only the surviving
        ' rows.
        Dim rowVersion = Common.GetMaxRowVersion(rows)

        'merge the new data into the existing data set
        Dim rowsToMergeIn = New List(Of DataRow)(From r In newTable Where TimestampOperators.Compare(r("RowVersion"), rowVersion) > 0)
        Dim modifiedRows = New List(Of DataRow)()
        For Each row In rowsToMergeIn.ToArray()
            Dim rowID As Guid = CType(row("ID"), Guid)
            Dim existingRow = (From x In rows Where Equals(x("ID"), rowID)).FirstOrDefault()
            If existingRow Is Nothing Then
                ' A row unknown to the cache raises RowAddedEvent and is still merged below.
                RaiseEvent RowAddedEvent(row, EventActionType.EmailAction, transactionSettingsID)
            Else
                ' With keepChanges, a cached row that has no local edits is moved to a separate
                ' merge that overwrites it outright. Edited rows stay in rowsToMergeIn and merge
                ' with preserveChanges, which keeps their current values.
                If keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
                    modifiedRows.Add(row)
                    rowsToMergeIn.Remove(row)
                End If
            End If
        Next
        SyncLock ds.Tables(tableName)
            If modifiedRows.Count > 0 Then
                '4. Merge the latest from the server back to the modified values from the newTable, so only what's changed on the server overwrites changes
                ds.Merge(modifiedRows.ToArray(), preserveChanges:=False, missingSchemaAction:=MissingSchemaAction.Ignore)
            End If


            If rowsToMergeIn.Count > 0 Then
                ' When keepChanges is False, server values replace cached values for every merged
                ' row.
                ds.Merge(rowsToMergeIn.ToArray(), preserveChanges:=keepChanges, missingSchemaAction:=MissingSchemaAction.Ignore)
            End If
        End SyncLock

    End Sub

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        ' A row from Create that was never added is put into the table before saving. A detached
        ' row that still has an Original version is not re-added.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
        '1. Add rows if required
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        '2. Save collection
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(id As Guid) As DataRow
        ' Rows.Find relies on the table's primary key and returns Nothing when no row has this ID.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    ''' <summary>
    ''' Uses the same join and owner filter as Populate, so it returns the threshold Populate would
    ''' compare against.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(transactionsettingsID As Guid) As Long
        Return Common.GetMaxRowVersion(From row In ds.Tables(tableName)
                                Join tsRow In ds.Tables("TransactionSettingsEmailActions")
           On row("ID") Equals tsRow("EmailAction_ID")
       Where Equals(tsRow("TransactionSettings_ID"), transactionsettingsID)
       Select row)
    End Function

    ''' <summary>
    ''' Removes every cached action with this ID, raising RowDeletedEvent before each removal.
    ''' Rows.Remove leaves no Deleted row behind, so nothing is deleted in the database from here.
    ''' </summary>
    Friend Shared Sub ActionJoinRowDeletedHandler(transactionSettingsID As Guid, actionID As Guid)

        Dim rows = (From row In ds.Tables(tableName)
                          Where Equals(row("ID"), actionID)
                        Select row).ToArray()
        For Each row In rows
            RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs())
            ds.Tables(tableName).Rows.Remove(row)
        Next

    End Sub
End Class
End Namespace
