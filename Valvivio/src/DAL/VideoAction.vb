' Keeps the shared dataset's VideoAction table in step with the database, one transaction-settings
' record at a time. A single shared data adapter reads action rows through the
' TransactionSettingsVideoActions join table. It writes changes through insert and update stored
' procedures and a plain DELETE statement. Populate fills a buffer clone, drops local rows the
' server no longer has, and merges server rows newer than the local maximum RowVersion, raising
' events so listeners can follow each change. Rows deleted from the join table also remove their
' action rows here, and SyncLock serializes use of the select command and the shared table.
Imports System.Data.Common

Namespace DAL
Friend Class VideoAction
    Private Shared tableName As String = "VideoAction"
    ''' <summary>
    ''' Built with its schema in the static constructor; Populate retries FillSchema if it still has
    ''' no columns.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' One adapter is shared by every caller, so its select command is locked while its parameter
    ''' value and connection are in use.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>
    ''' Raised by Populate for a server row with no local counterpart, before the rows are merged
    ''' into the dataset.
    ''' </summary>
    Public Shared Event RowAddedEvent(row As DataRow, type As Enums.EventActionType, transactionSettingsID As Guid)
    Public Shared Event RowDeletedEvent(id As Guid, e As EventArgs)
    ''' <summary>
    ''' Carries a detached copy of a locally modified row that the server no longer returns, made
    ''' before the original row is removed.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(row As DataRow)

    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
        ' Deleting a join row removes the action it pointed to, through
        ' ActionJoinRowDeletedHandler.
        AddHandler JoinTransactionSettingsVideoActions.RowDeletedEvent, AddressOf ActionJoinRowDeletedHandler
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim d As DbDataAdapter = Common.GetNewDataAdapter
        Dim selectCommand As DbCommand = Common.GetNewCommand()
        Dim insertCommand As DbCommand = Common.GetNewCommand
        Dim updateCommand As DbCommand = Common.GetNewCommand
        Dim deleteCommand As DbCommand = Common.GetNewCommand

        ' Returns only actions linked to the settings ID in @TransactionSettings_ID; the command
        ' gets its own connection, which Populate opens and closes around each fill.
        selectCommand.CommandText = "SELECT VideoAction.* " &
                                    "FROM   VideoAction        INNER JOIN TransactionSettingsVideoActions ON VideoAction.ID = TransactionSettingsVideoActions.VideoAction_ID WHERE  TransactionSettingsVideoActions.TransactionSettings_ID = @TransactionSettings_ID"
        selectCommand.Connection = Common.GetNewConnection
        selectCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        d.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertVideoAction"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@DuringTimeZone", Enums.DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@VideoDevice_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Camera_ID", Enums.DbDataType.UniqueIdentifier, 16, "Camera_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        d.InsertCommand = insertCommand
        ' The update's ID and RowVersion parameters read the row's Original version, so the
        ' procedure gets the values as loaded rather than as edited.
        updateCommand.CommandText = "UpdateVideoAction"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@DuringTimeZone", Enums.DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@VideoDevice_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Camera_ID", Enums.DbDataType.UniqueIdentifier, 16, "Camera_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        d.UpdateCommand = updateCommand
        ' The delete matches on the original ID alone; RowVersion is not passed.
        deleteCommand.CommandText = "DELETE FROM VideoAction WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        d.DeleteCommand = deleteCommand

        Return d
    End Function

    ''' <summary>
    ''' Reloads the actions for one settings ID. With keepChanges, local edits can be preserved, and
    ''' modifiedIDs lists rows whose server-side deletion should be reported through
    ''' ModifiedRowDeletedEvent.
    ''' </summary>
    Public Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        ' Returns at once when the database is flagged as unreachable; a failed open below sets
        ' that flag.
        If Not DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If
        If Not table.Columns.Count > 0 Then
            If Not Common.FillSchema(table) Then
                Exit Sub
            End If
        End If

        ' Clone copies the schema and primary key without data, which lets Rows.Find look up IDs
        ' in the buffer.
        Dim bufferTable As DataTable = Common.ds.Tables(tableName).Clone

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
                theAdapter.Fill(bufferTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' A deferred query: each later use re-runs it, so after the removal loop it sees only the
        ' surviving rows.
        Dim newRows As IEnumerable(Of DataRow) = From row In Common.ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted Join tsRow In Common.ds.Tables("TransactionSettingsVideoActions")
                                           On row("ID") Equals tsRow("VideoAction_ID", Common.LoadedVersion(tsRow)) Where tsRow("TransactionSettings_ID", Common.LoadedVersion(tsRow)).Equals(transactionSettingsID) Select row

        ' Only locally modified rows that the server no longer returns are reported here.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            'check for any rows that have been deleted if KeepChanges is true
            Dim modifiedDeletedRows As DataRow() = newRows.Where(Function(r) modifiedIDs.Contains(r("ID"))).ToArray
            For Each row As DataRow In modifiedDeletedRows
                If bufferTable.Rows.Find(row("ID")) Is Nothing Then
                    ' NewRow creates a detached row, so the copy survives when the original is
                    ' removed in the next loop.
                    Dim copy As DataRow = Common.ds.Tables(tableName).NewRow
                    For Each col As DataColumn In Common.ds.Tables(tableName).Columns
                        copy(col) = row(col)
                    Next
                    RaiseEvent ModifiedRowDeletedEvent(copy)
                End If
            Next
        End If

        For Each row As DataRow In newRows.ToArray
            ' Rows in the Added state are local inserts not yet saved, so their absence from the
            ' server is expected and they are kept.
            If bufferTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                '  Remove the deleted row from the main dataset
                RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
                SyncLock Common.ds.Tables(tableName)
                ' Rows.Remove discards the row outright instead of marking it Deleted, so no
                ' delete is sent to the database later.
                Common.ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' Computed after removals, over local rows still linked to this settings ID.
        Dim newMaxRowVersion As Long = Common.GetMaxRowVersion(newRows)

        ' Only server rows newer than the local maximum are merged. For example, with a local
        ' maximum of 500 and server rows at 480 and 520, only the 520 row goes on.
        Dim list = New List(Of DataRow)(From r In bufferTable Where TimestampOperators.Compare(r("RowVersion"), newMaxRowVersion) > 0)
        Dim modifiedList As New List(Of DataRow)
        For Each row As DataRow In list.ToArray 'use of ToArray() to avoid loop changed invalidation
            Dim id = CType(row("ID"), Guid)
            Dim aRow = newRows.FirstOrDefault(Function(x) x("ID").Equals(id))
            If aRow Is Nothing Then
                RaiseEvent RowAddedEvent(row, Enums.EventActionType.VideoAction, transactionSettingsID)
            ElseIf keepChanges AndAlso aRow.RowState = DataRowState.Unchanged Then
                modifiedList.Add(row)
                list.Remove(row)
            End If
        Next


        SyncLock Common.ds.Tables(tableName)
            If modifiedList.Count > 0 Then
                ' preserveChanges False lets server values overwrite these unchanged local rows.
                Common.ds.Merge(modifiedList.ToArray, False, MissingSchemaAction.Ignore)
            End If

            If list.Count > 0 Then
                ' With keepChanges True, Merge keeps the current values of locally edited rows.
                Common.ds.Merge(list.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock
    End Sub

    Public Shared Function Create() As DataRow
        Return Common.CreateRow(tableName)
    End Function

    Public Shared Sub Add(row As DataRow)
        Common.AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(row As DataRow)
        Common.DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            '  Add the row to the table if it is detached and is not a deleted row
            Common.ds.Tables(tableName).Rows.Add(row)
        End If
        ' Common.Save sends the row through the shared adapter within the caller's transaction.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)

        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                '  Add the row to the table if it is detached and is not a deleted row
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        ' The detached rows are first attached to the table so the adapter can send them as
        ' inserts.
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(id As Guid) As DataRow
        ' Looks up by primary key and returns Nothing when no row has that ID.
        Return Common.ds.Tables(tableName).Rows.Find(id)
    End Function

    Public Shared Function GetMaxRowVersion(transactionsettingsID As Guid) As Long
        ' Unlike Populate, deleted rows are not filtered out; LoadedVersion is used for both
        ' tables' keys in the join.
        Dim actionRows = From row In Common.ds.Tables(tableName) Join tsRow In Common.ds.Tables("TransactionSettingsVideoActions") On row("ID", Common.LoadedVersion(row)) Equals tsRow("VideoAction_ID", Common.LoadedVersion(tsRow)) Where tsRow("TransactionSettings_ID", Common.LoadedVersion(tsRow)).Equals(transactionsettingsID) Select row

        Return Common.GetMaxRowVersion(actionRows)
    End Function

    ''' <summary>
    ''' Runs when a join row is deleted and removes every action row with that ID. The
    ''' transactionSettingsID argument is not used.
    ''' </summary>
    Friend Shared Sub ActionJoinRowDeletedHandler(transactionSettingsID As Guid, actionID As Guid)
        ' ToArray takes a snapshot, because removing rows while enumerating the table itself would
        ' invalidate the enumeration.
        For Each row As DataRow In (From r In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso r("ID").Equals(actionID) Select r).ToArray
            RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
            Common.ds.Tables(tableName).Rows.Remove(row)
        Next
    End Sub

End Class
End Namespace
