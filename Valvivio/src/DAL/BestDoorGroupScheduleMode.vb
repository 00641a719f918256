' Keeps the shared dataset's BestDoorGroupScheduleMode table, with one row per door group and time
' zone, in step with the database. A single shared adapter holds the select, insert, update and
' delete commands. Populate reads one group's rows into a scratch table and reconciles them with
' the local rows, optionally keeping unsaved edits. It then merges them back and raises
' BestDoorGroupScheduleModeChanged for rows it drops or adds. Create, Add, Delete, Save and
' AcceptChanges pass single rows to DAL.Common, and Save uses the shared adapter's commands.
Imports System.Data.Common
Imports System.Threading
Imports Valvivio.Enums

Namespace DAL
Friend Class BestDoorGroupScheduleMode

    ''' <summary>
    ''' One adapter serves every caller: Populate guards use of its select command with SyncLock,
    ''' and Save hands it to DAL.Common.Save.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()
    Private Shared tableName As String = "BestDoorGroupScheduleMode"

    ''' <summary>
    ''' Populate raises this with DataRowAction.Delete just before it removes a local row, and with
    ''' DataRowAction.Add after the merge for each newly read row; keepChanges is Populate's own
    ''' argument passed through.
    ''' </summary>
    Public Shared Event BestDoorGroupScheduleModeChanged(e As DataRowChangeEventArgs, keepChanges As Boolean)

    ''' <summary>
    ''' Shared field initializers run in declaration order, so this one depends on tableName being
    ''' assigned above it.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

    Shared Sub New()
        ' The Shared Sub New body runs after every initializer, so table already exists here and
        ' the handler is attached once.
        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        '
        'Creates and configures a new DataAdapter instance.
        '

        Dim theAdapter As DbDataAdapter

        '
        'Create a new data adapter.
        '
        theAdapter = GetNewDataAdapter()

        '
        'Create the select command.
        '
        With theAdapter

            Dim selectCommand As DbCommand = GetNewCommand()
            ' Fill loads only one group's rows; Populate sets the parameter value on each call.
            selectCommand.CommandText =
                "SELECT * FROM BestDoorGroupScheduleMode WHERE BestDoorGroup_ID = @BestDoorGroup_ID"
            selectCommand.Parameters.Add(CreateParameter("@BestDoorGroup_ID", DbDataType.UniqueIdentifier, 16,
                                                         "BestDoorGroup_ID", DataRowVersion.Current, False,
                                                         ParameterDirection.Input))

            ' The select command owns its connection, which Populate opens and closes around each
            ' Fill.
            selectCommand.Connection = GetNewConnection()
            .SelectCommand = selectCommand
            '
            'Create the insert command.
            '
            Dim InsertCommand = GetNewCommand()
            ' Every insert parameter reads the Current version, so the row's present values are
            ' inserted.
            InsertCommand.CommandText = "InsertBestDoorGroupScheduleMode"
            InsertCommand.CommandType = CommandType.StoredProcedure

            InsertCommand.Parameters.Add(CreateParameter(
                "@BestDoorGroup_ID", DbDataType.UniqueIdentifier, 16, "BestDoorGroup_ID", DataRowVersion.Current,
                False,
                ParameterDirection.Input))

            InsertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16,
                                                         "TimeZone_ID", DataRowVersion.Current, False,
                                                         ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@TimeZoneOnMode", DbDataType.TinyInt, 1,
                                                         "TimeZoneOnMode", DataRowVersion.Current, False,
                                                         ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@TimeZoneOffMode", DbDataType.TinyInt, 1,
                                                         "TimeZoneOffMode", DataRowVersion.Current, False,
                                                         ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel",
                                                         DataRowVersion.Current, False,
                                                         ParameterDirection.Input))

            InsertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate",
                                                         DataRowVersion.Current, False,
                                                         ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16,
                                                         "LastUpdateBy", DataRowVersion.Current, False,
                                                         ParameterDirection.Input))


            .InsertCommand = InsertCommand

            '
            'Create the update command.
            '
            Dim UpdateCommand = GetNewCommand()
            UpdateCommand.CommandText = "UpdateBestDoorGroupScheduleMode"
            UpdateCommand.CommandType = CommandType.StoredProcedure

            ' The key parameters read the Original version, so a row whose key was edited locally
            ' still names the stored row it came from.
            UpdateCommand.Parameters.Add(CreateParameter(
                "@BestDoorGroup_ID", DbDataType.UniqueIdentifier, 16, "BestDoorGroup_ID", DataRowVersion.Original,
                False,
                ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16,
                                                         "TimeZone_ID", DataRowVersion.Original, False,
                                                         ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@TimeZoneOnMode", DbDataType.TinyInt, 1, "TimeZoneOnMode",
                                                         DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@TimeZoneOffMode", DbDataType.TinyInt, 1, "TimeZoneOffMode",
                                                         DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4,
                                                         "SecurityLevel",
                                                         DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8,
                                                         "LastUpdate",
                                                         DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16,
                                                         "LastUpdateBy",
                                                         DataRowVersion.Current, False, ParameterDirection.Input))


            ' Sends RowVersion as it was when the row was loaded, not any value changed since.
            UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion",
                                                         DataRowVersion.Original, False,
                                                         ParameterDirection.Input))

            .UpdateCommand = UpdateCommand

            '
            'Create the delete command.
            '
            Dim DeleteCommand = GetNewCommand()
            ' Deleting needs only the original composite key.
            DeleteCommand.CommandText = "sp_deleteBestDoorGroupScheduleMode"
            DeleteCommand.CommandType = CommandType.StoredProcedure

            DeleteCommand.Parameters.Add(
                CreateParameter("@BestDoorGroup_ID", DbDataType.UniqueIdentifier, 16, "BestDoorGroup_ID",
                                DataRowVersion.Original, False,
                                ParameterDirection.Input))

            DeleteCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16,
                                                         "TimeZone_ID", DataRowVersion.Original, False,
                                                         ParameterDirection.Input))

            .DeleteCommand = DeleteCommand
        End With

        Return theAdapter

    End Function

    ''' <summary>
    ''' Refreshes one group: reads its rows from the database into a copy of the table and compares
    ''' them with the local rows by the composite key. It drops local rows the database no longer
    ''' has, and when keepChanges is set with a non-empty modifiedIDs it reapplies local edits. It
    ''' merges the result into the shared table, then raises Add events for new rows. Example: local
    ''' rows for time zones A and B, database returns B and C; A is removed with a Delete event, B
    ''' is refreshed, C is merged and announced with Add.
    ''' </summary>
    Public Shared Sub Populate(ByVal bestDoorGroup_ID As Guid, Optional ByVal keepChanges As Boolean _
                               = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)


        ' Returns with nothing changed while the connection is marked unavailable.
        If DatabaseState.CanConnect = False Then Return

        ' Ensure the table has the required table schema
        If table.Columns.Count = 0 Then
            If FillSchema(table) = False Then Return
        End If

        ' Clone copies the schema, including the primary key that Rows.Find needs below, but no
        ' rows, so fresh database rows stay apart from local ones until the merge.
        Dim tempTable As DataTable = ds.Tables(tableName).Clone
        ' Holding the lock while setting the parameter and filling keeps two threads from mixing
        ' group IDs on the shared command.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@BestDoorGroup_ID").Value = bestDoorGroup_ID
            Try
                ' If opening fails, the error is logged and CanConnect is cleared, so later calls
                ' stop at the first check.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                ' The connection is closed even if Fill throws; the exception itself still
                ' propagates to the caller.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Gathers every local row of this group, live and deleted; the loop further down decides
        ' for each one whether it stays.
        Dim rowsToDelete As New List(Of DataRow)(
            ds.Tables(tableName).Select(
                String.Format("BestDoorGroup_ID='{0}'", bestDoorGroup_ID),
                Nothing,
                DataViewRowState.CurrentRows))

        ' CurrentRows leaves out deleted rows, so they are fetched with a second Select.
        rowsToDelete.AddRange(
            ds.Tables(tableName).Select(
                String.Format("BestDoorGroup_ID='{0}'", bestDoorGroup_ID),
                Nothing,
                DataViewRowState.Deleted))

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            'Reapply the changes on the table
            Dim changedRows As New List(Of DataRow)()
            ' GetChanges gives a table of copies of the changed rows, or Nothing when there are
            ' none.
            Dim changesTable As DataTable = ds.Tables(tableName).GetChanges()
            If changesTable IsNot Nothing Then
                ' iterate only on the modified, added or deleted rows and then add them in their so-called dirty state
                changedRows.AddRange(changesTable.Select(
                                                         String.Format("BestDoorGroup_ID='{0}'", bestDoorGroup_ID)))

                ' Select with only a filter skips deleted rows, so those are collected separately.
                changedRows.AddRange(changesTable.Select(
                                                         String.Format("BestDoorGroup_ID='{0}'", bestDoorGroup_ID),
                                                         Nothing,
                                                         DataViewRowState.Deleted))
            End If

            For Each changedRow As DataRow In changedRows

                ' Deleted rows have no Current version and a modified row's key may have been
                ' edited, so both look up by Original values; added rows only have Current.
                Dim version As DataRowVersion = If(((changedRow.RowState = DataRowState.Deleted) _
                    Or (changedRow.RowState = DataRowState.Modified)),
                                                   DataRowVersion.Original, DataRowVersion.Current)

                ' now check if tempTable contains this PK
                Dim tempRow As DataRow = tempTable.Rows.Find(
                    New Object() {changedRow("BestDoorGroup_ID", version), changedRow("TimeZone_ID", version)})

                ' The database no longer holds this key.
                If tempRow Is Nothing Then

                    ' possibly a newly added record (inside a transaction) or changes on an already deleted record
                    If (changedRow.RowState <> DataRowState.Added) _
                        And (changedRow.RowState <> DataRowState.Deleted) Then

                        ' updates on an already deleted record are also irrelevant also in this case
                        Dim existingRow As DataRow =
                                ds.Tables(tableName).Rows.Find(New Object() _
                                                               {changedRow("BestDoorGroup_ID", version),
                                                                changedRow("TimeZone_ID", version)})
                        ' A locally modified row whose key is gone from the database: editable
                        ' values are saved, RejectChanges returns the row to Unchanged as SetAdded
                        ' requires, the row is marked Added and the values are put back, so Save
                        ' inserts it instead of updating.
                        If existingRow IsNot Nothing Then
                            ' it must be a newly created record inside a transaction
                            ' first save user changes
                            Dim userChangesRow As DataRow = ds.Tables(tableName).NewRow
                            For Each userChangesColumn As DataColumn In ds.Tables(tableName).Columns
                                If Not userChangesColumn.ReadOnly Then
                                    userChangesRow(userChangesColumn.ColumnName) = existingRow(userChangesColumn.
                                        ColumnName)
                                End If
                            Next
                            existingRow.RejectChanges()
                            ' now make it become like Added
                            existingRow.SetAdded()
                            ' its been deleted so rejectChanges restores it; now apply again the user changes
                            For Each userChangesColumn As DataColumn In ds.Tables(tableName).Columns
                                If Not userChangesColumn.ReadOnly Then
                                    existingRow(userChangesColumn.ColumnName) = userChangesRow(userChangesColumn.ColumnName)
                                End If
                            Next
                        End If

                    ElseIf changedRow.RowState = DataRowState.Deleted Then

                        ' A local deletion of a row already gone from the database has nothing
                        ' left to delete, so the local deleted row with the same original
                        ' TimeZone_ID is dropped.
                        Dim liveRow As DataRow = rowsToDelete.First(Function(x) x.RowState = DataRowState.Deleted AndAlso
                            Equals(x("TimeZone_ID", DataRowVersion.Original), changedRow("TimeZone_ID", DataRowVersion.Original)))
                        ' Handlers get the event while the row is still in the table; Rows.Remove
                        ' then detaches it.
                        RaiseEvent BestDoorGroupScheduleModeChanged(New DataRowChangeEventArgs(liveRow, DataRowAction.Delete), keepChanges)
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(liveRow)
                        End SyncLock
                    End If
                ElseIf changedRow.RowState <> DataRowState.Deleted Then
                    ' its a modified record, reapply dirty changes
                    For Each changedColumn As DataColumn In ds.Tables(tableName).Columns
                        ' The database still has the row and the local copy is added or modified,
                        ' so the user's editable values go onto the fresh row and the merge
                        ' carries them over.
                        If Not changedColumn.ReadOnly Then _
                            tempRow(changedColumn.ColumnName) = changedRow(changedColumn.ColumnName)
                    Next
                End If
            Next
        End If

        ' Remove deleted items from the dataset 
        For Each d As DataRow In rowsToDelete.ToArray

            ' Rows removed in the loop above are now Detached and need no further work.
            If d.RowState = DataRowState.Detached Then Continue For

            Dim version As DataRowVersion = If(((d.RowState = DataRowState.Deleted) _
                    Or (d.RowState = DataRowState.Modified)), DataRowVersion.Original,
                                               DataRowVersion.Current)

            ' now check if tempTable contains this PK
            Dim tempRow As DataRow = tempTable.Rows.Find(
                    New Object() {d("BestDoorGroup_ID", version), d("TimeZone_ID", version)})

            ' The row is gone from the database and is not a pending local insert.
            If tempRow Is Nothing And d.RowState <> DataRowState.Added Then
                ' An unchanged row listed in modifiedIDs is marked Added so Save inserts it again;
                ' any other such row is announced as deleted and removed.
                If keepChanges = True AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(CType(d("TimeZone_ID", version), Guid)) AndAlso d.RowState = DataRowState.Unchanged Then
                    Dim userChangesRow As DataRow = ds.Tables(tableName).Rows.Find(
                                                        New Object() {d("BestDoorGroup_ID", version), d("TimeZone_ID", version)})
                    If userChangesRow IsNot Nothing Then userChangesRow.SetAdded()
                Else
                    RaiseEvent BestDoorGroupScheduleModeChanged(New DataRowChangeEventArgs(d, DataRowAction.Delete), keepChanges)
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(d)
                    End SyncLock
                End If
            ElseIf tempRow IsNot Nothing Then
                ' Reapply user modifications
                If keepChanges = True AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(CType(d("TimeZone_ID", version), Guid)) Then
                    ' Copies only the editable columns that ColumnWasChanged reports for the local
                    ' row.
                    For Each userChangedColumn As DataColumn In ds.Tables(tableName).Columns
                        If Not userChangedColumn.ReadOnly _
            AndAlso ColumnWasChanged(d, userChangedColumn) Then
                            tempRow(userChangedColumn.ColumnName) = d(userChangedColumn.ColumnName)
                        End If
                    Next
                End If
            End If
        Next

        Dim addedIDs As New List(Of Guid)
        For Each row As DataRow In tempTable.Rows
            Dim rowBestDoorGroupID As Guid = CType(row("BestDoorGroup_ID"), Guid)
            Dim rowTimeZoneID As Guid = CType(row("TimeZone_ID"), Guid)
            ' A database row counts as new when no live local row of this group has the same key,
            ' read from Original for deleted or modified rows as above.
            If rowsToDelete.FirstOrDefault(Function(x)
                                               Dim version As DataRowVersion = If((x.RowState = DataRowState.Deleted) _
                                                   Or (x.RowState = DataRowState.Modified),
                                                   DataRowVersion.Original,
                                                   DataRowVersion.Current)
                                               Return x.RowState <> DataRowState.Detached AndAlso
                                                   (Equals(x("BestDoorGroup_ID", version), rowBestDoorGroupID) And
                                                    Equals(x("TimeZone_ID", version), rowTimeZoneID))
                                           End Function) _
                Is Nothing Then
                addedIDs.Add(rowTimeZoneID)
            End If
        Next
        SyncLock ds.Tables(tableName)
            ' With preserveChanges False the incoming rows overwrite the matching local ones, and
            ' MissingSchemaAction.Ignore drops any column the local table lacks.
            ds.Tables(tableName).Merge(tempTable, False, MissingSchemaAction.Ignore)
        End SyncLock

        For Each row As Guid In addedIDs
            ' Raised after the merge so that Find returns the merged local row.
            RaiseEvent BestDoorGroupScheduleModeChanged(New DataRowChangeEventArgs(ds.Tables(tableName).Rows.Find(New Object() {bestDoorGroup_ID, row}), DataRowAction.Add), keepChanges)
        Next
    End Sub

    Public Shared Function GetBestDoorGroupSchedules(dg As Valvivio.BestDoorGroup) As IEnumerable(Of Valvivio.BestDoorGroupScheduleMode)
        ' Refreshes without keeping changes, so local edits to this group's rows are overwritten
        ' by database values.
        Populate(dg.ID, False, Nothing)
        ' No columns means Populate could not get the schema and the table holds nothing to read.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.BestDoorGroupScheduleMode)()

        ' The query is deferred: rows are read and wrapped when the caller enumerates. Deleted
        ' rows are skipped because their Current values cannot be read.
        Dim command = From row As DataRow In ds.Tables(tableName).AsEnumerable()
                      Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("BestDoorGroup_ID"), dg.ID)
                      Select New Valvivio.BestDoorGroupScheduleMode(row, dg)

        Return command.OrderBy(Function(x) x.TimeZone.Name)

    End Function

    ''' <summary>
    ''' New rows default to Locked for both modes and security level 0, stamped with the current
    ''' user and UTC time. Thread.CurrentPrincipal must be a ValvivioPrincipal, or the cast throws.
    ''' </summary>
    Public Shared Function Create(ByVal bestDoorGroup_ID As Guid,
                                  ByVal timeZone_ID As Guid) As DataRow

        Dim row As DataRow = DAL.Common.CreateRow(tableName,
                                           "BestDoorGroup_ID", bestDoorGroup_ID,
                                           "TimeZone_ID", timeZone_ID)

        ' When CreateRow gives Nothing, Nothing is returned with no defaults set.
        If row IsNot Nothing Then
            row("TimeZoneOnMode") = BestReaderScheduleModes.Locked
            row("TimeZoneOffMode") = BestReaderScheduleModes.Locked
            row("SecurityLevel") = 0
            row("LastUpdateBy") = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
            row("LastUpdate") = Utils.ConvertDateToUTCDate(Now)
        End If
        Return row

    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DAL.Common.DeleteRow(row)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        DAL.Common.AddRow(row, tableName)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, transaction As DbTransaction)

        ' Writes go through the stored procedures set up in CreateDataAdapter, inside the caller's
        ' transaction.
        DAL.Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        DAL.Common.AcceptChanges(row)
    End Sub

    Public Shared Function GetMaxRowVersion() As Int64
        Return DAL.Common.GetMaxRowVersion(tableName)
    End Function

    ''' <summary>
    ''' Key values must follow the primary key order, group then time zone; only loaded rows are
    ''' searched, so a row that has not been loaded yields Nothing.
    ''' </summary>
    Public Shared Function Find(BestDoorGroup_ID As Guid, TimeZone_ID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {BestDoorGroup_ID, TimeZone_ID})
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

        Dim triggerEvent As Boolean = (e.Action = DataRowAction.Add) And (e.Row.RowState = DataRowState.Unchanged)

    End Sub

End Class
End Namespace
