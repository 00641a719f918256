' Keeps the MapAction rows in the shared data set ds in step with the database, one
' TransactionSettings at a time, and writes local changes back through one shared data adapter.
' Populate loads fresh rows into a scratch copy of the cached table. It then removes cached rows
' the database no longer has and merges rows whose RowVersion is newer than the highest cached
' one. Events let listeners react to each addition and removal. The shared constructor subscribes
' to join-row deletions so a cached action leaves the cache together with its link row.
Imports System.Data
Imports System.Data.SqlTypes
Namespace DAL
Friend Class MapAction

    Private Shared tableName As String = "MapAction"
    Private Shared table As DataTable
    ''' <summary>
    ''' A single adapter serves every caller, so its select parameter and connection are shared
    ''' state; Populate locks on the select command while setting and using them.
    ''' </summary>
    Private Shared theAdapter As System.Data.Common.DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        ' Schema-only table, kept as MapAction.table; Populate's local variable named table
        ' shadows it, and Populate retries FillSchema when this one still has no columns.
        table = CreateTableAndFillSchema(tableName)
        ' When a TransactionSettingsMapActions row is deleted, the matching cached MapAction rows
        ' are dropped through ActionJoinRowDeletedHandler.
        AddHandler JoinTransactionSettingsMapActions.RowDeletedEvent, AddressOf ActionJoinRowDeletedHandler
    End Sub

    Private Shared Function CreateDataAdapter() As System.Data.Common.DbDataAdapter

        Dim adapter As System.Data.Common.DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As System.Data.Common.DbCommand = GetNewCommand()
        Dim insertCommand As System.Data.Common.DbCommand = GetNewCommand()
        Dim updateCommand As System.Data.Common.DbCommand = GetNewCommand()
        Dim deleteCommand As System.Data.Common.DbCommand = GetNewCommand()

        ' The join through the link table restricts the fetch to actions linked to the requested
        ' TransactionSettings ID.
        selectCommand.CommandText = _
            "SELECT MapAction.* " & _
            "FROM   MapAction " & _
            "       INNER JOIN TransactionSettingsMapActions " & _
            "ON MapAction.ID = TransactionSettingsMapActions.MapAction_ID " & _
            "WHERE  TransactionSettingsMapActions.TransactionSettings_ID = @TransactionSettings_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", _
            DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertMapAction"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", _
             DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", _
             DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DuringTimeZone", Enums.DbDataType.Bit, 1, "DuringTimeZone", _
             DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Map_ID", Enums.DbDataType.UniqueIdentifier, 16, "Map_ID", _
             DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateMapAction"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", _
             DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DuringTimeZone", Enums.DbDataType.Bit, 1, "DuringTimeZone", _
             DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Map_ID", Enums.DbDataType.UniqueIdentifier, 16, "Map_ID", _
             DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update procedure receives the Original versions of ID and RowVersion, not the
        ' current ones, alongside the current column values.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", _
             DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", _
             DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' The delete matches on the original ID alone, without a RowVersion.
        deleteCommand.CommandText = _
            "DELETE FROM MapAction " & _
            "WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", _
             DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter

    End Function

    ''' <summary>
    ''' With keepChanges, local edits survive the refresh; modifiedIDs names rows the caller has
    ''' edited, so the caller is notified if they vanished from the database.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, _
        Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        If DatabaseState.CanConnect Then
            ' If the schema could not be loaded earlier, this retries it; if it still fails, the
            ' refresh is skipped and the cache stays untouched.
            If MapAction.table.Columns.Count = 0 Then
                If Not FillSchema(MapAction.table) Then Return
            End If

            ' Clone copies structure and primary key but no rows, so Fill produces a fresh
            ' snapshot that Rows.Find can search by ID.
            Dim table As DataTable = ds.Tables(tableName).Clone

            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(table)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Deferred query over the cache, re-evaluated on each enumeration, so later uses see
            ' the removals made below; ToArray snapshots are taken before rows are removed.
            Dim result = _
                From row In ds.Tables(tableName)
                Join tsRow In ds.Tables("TransactionSettingsMapActions")
                    On row("ID") Equals tsRow("MapAction_ID") _
                Where _
                    Equals(tsRow("TransactionSettings_ID"), transactionSettingsID) _
                Select row

            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                For Each row As DataRow In (From r As DataRow In result Where modifiedIDs.Contains(CType(r("ID"), Guid))).ToArray
                    ' An edited row missing from the fresh data is copied into a detached NewRow
                    ' before the loop below removes it, so listeners get its values.
                    If table.Rows.Find(row("ID")) Is Nothing Then
                        Dim modifiedRow As DataRow = ds.Tables(tableName).NewRow
                        For Each column As DataColumn In ds.Tables(tableName).Columns
                            modifiedRow(column) = row(column)
                        Next
                        RaiseEvent ModifiedRowDeletedEvent(modifiedRow)
                    End If
                Next
            End If

            For Each row As DataRow In result.ToArray
                ' Cached rows absent from the database are removed, except Added rows, which have
                ' not been saved yet.
                If table.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                    RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Only fetched rows newer than the cache's highest RowVersion are merged; with a
            ' cached maximum of 500, fetched rows at 480 and 520 yield only the 520 row.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(result)

            Dim changes As New List(Of DataRow)(From r In table Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

            Dim ignoredVersions As New List(Of DataRow)

            For Each row As DataRow In changes.ToArray
                Dim tempID As Guid = CType(row("ID"), Guid)
                Dim existingRow As DataRow = result.FirstOrDefault(Function(x) Equals(x("ID"), tempID))

                ' A newer row with no cached counterpart is announced as an addition before the
                ' merge below puts it into ds.
                If existingRow Is Nothing Then
                    RaiseEvent RowAddedEvent(row, Enums.EventActionType.MapAction, transactionSettingsID)
                Else
                    ' With keepChanges, a newer row whose cached copy has no local edits is merged
                    ' separately with preserveChanges False so it overwrites; rows with local
                    ' edits merge with preserveChanges True, keeping current values and taking the
                    ' database values as Original.
                    If keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
                        ignoredVersions.Add(row)
                        changes.Remove(row)
                    End If
                End If

            Next

            SyncLock ds.Tables(tableName)
                If ignoredVersions.Count > 0 Then
                    ds.Merge(ignoredVersions.ToArray, False, MissingSchemaAction.Ignore)
                End If
                If changes.Count > 0 Then ds.Merge(changes.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If

    End Sub

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As System.Data.Common.DbTransaction)
        ' Only a never-attached row (Detached with no Original version) is added to the cache, so
        ' the adapter sees it as Added and runs the insert.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Same attachment rule as the single-row Save, applied to each row before one Common.Save call
    ''' for the whole batch.
    ''' </summary>
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As System.Data.Common.DbTransaction)
        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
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

    ''' <summary>
    ''' Looks up the cached table by primary key; returns Nothing when no cached row has that ID.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    ''' <summary>
    ''' Uses the same join and filter as Populate, giving the newest RowVersion cached for that
    ''' TransactionSettings.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal transactionSettingsID As Guid) As Long
        Dim result = _
            From row In ds.Tables(tableName)
            Join tsRow In ds.Tables("TransactionSettingsMapActions")
                On row("ID") Equals tsRow("MapAction_ID") _
            Where Equals(tsRow("TransactionSettings_ID"), transactionSettingsID) Select row

        Return Common.GetMaxRowVersion(result)
    End Function

    ''' <summary>
    ''' Raised by Populate for each newer row that was not yet cached, before it is merged.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal type As Valvivio.Enums.EventActionType, ByVal transactionSettingsID As Guid)

    ''' <summary>
    ''' Raised before a cached row is removed, either because the database no longer has it or
    ''' because its link row was deleted.
    ''' </summary>
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)

    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

    ''' <summary>
    ''' Deleted rows are filtered out first because reading a field of a Deleted row throws;
    ''' matching rows are snapshotted with ToArray so removal does not disturb the enumeration.
    ''' </summary>
    Friend Shared Sub ActionJoinRowDeletedHandler(ByVal transactionSettingsID As Guid, ByVal actionID As Guid)
        For Each deletedRow As DataRow _
            In (From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("ID"), actionID) Select row).ToArray
            RaiseEvent RowDeletedEvent(CType(deletedRow("ID"), Guid), New EventArgs)
            ds.Tables(tableName).Rows.Remove(deletedRow)
        Next
    End Sub

End Class
End Namespace
