Imports Valvivio.Enums
Imports Valvivio.DAL

Namespace DAL
Friend Class ViewFilter
    ''' <summary>
    ''' Shared fields initialise in textual order, so tableName must be declared before the
    ''' initializers on the next lines that use it.
    ''' </summary>
    Private Shared tableName As String = "ViewFilter"

    Private Shared theAdapter As Data.Common.DbDataAdapter = CreateDataAdapter()
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

    Public Shared Event RowAddedEvent(row As DataRow, transactionSettingsID As Guid)
    Public Shared Event RowDeletedEvent(id As Guid, transactionSettingsID As Guid)
    Public Shared Event ModifiedRowDeletedEvent(row As DataRow)

    Shared Sub New()
        ' Removing a link between transaction settings and a filter also drops the filter from the
        ' cache.
        AddHandler JoinTransactionSettingsViewFilters.RowDeletedEvent, AddressOf ViewFilterJoinRowDeletedHandler
    End Sub

    Private Shared Function CreateDataAdapter() As Data.Common.DbDataAdapter
        Dim daTmp As Data.Common.DbDataAdapter = GetNewDataAdapter()
        Dim slctCmd As Data.Common.DbCommand = GetNewCommand()
        Dim insrtCmd As Data.Common.DbCommand = GetNewCommand()
        Dim updtCmd As Data.Common.DbCommand = GetNewCommand()
        Dim delCmd As Data.Common.DbCommand = GetNewCommand()

        ' Only filters linked to the given transaction settings through the join table are loaded.
        slctCmd.CommandText = "SELECT ViewFilter.* FROM   ViewFilter        INNER JOIN TransactionSettingsViewFilters ON ViewFilter.ID = TransactionSettingsViewFilters.ViewFilter_ID WHERE  TransactionSettingsViewFilters.TransactionSettings_ID = @TransactionSettings_ID"
        slctCmd.Connection = GetNewConnection()

        slctCmd.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID"))

        daTmp.SelectCommand = slctCmd

        insrtCmd.CommandText = "InsertViewFilter"
        insrtCmd.CommandType = CommandType.StoredProcedure

        insrtCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID"))
        insrtCmd.Parameters.Add(CreateParameter("@Priority_ID", DbDataType.UniqueIdentifier, 16, "Priority_ID", DataRowVersion.Current, True))
        insrtCmd.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True))
        insrtCmd.Parameters.Add(CreateParameter("@Sound_ID", DbDataType.UniqueIdentifier, 16, "Sound_ID", DataRowVersion.Current, True))
        insrtCmd.Parameters.Add(CreateParameter("@TextColor", DbDataType.NVarChar, 50, "TextColor", DataRowVersion.Current, True))

        daTmp.InsertCommand = insrtCmd


        updtCmd.CommandText = "UpdateviewFilter"
        updtCmd.CommandType = CommandType.StoredProcedure

        updtCmd.Parameters.Add(CreateParameter("@Priority_ID", DbDataType.UniqueIdentifier, 16, "Priority_ID", DataRowVersion.Current, True))
        updtCmd.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True))
        updtCmd.Parameters.Add(CreateParameter("@Sound_ID", DbDataType.UniqueIdentifier, 16, "Sound_ID", DataRowVersion.Current, True))
        updtCmd.Parameters.Add(CreateParameter("@TextColor", DbDataType.NVarChar, 50, "TextColor", DataRowVersion.Current, True))
        ' Original ID and RowVersion form the match condition. A row changed in the database since
        ' it was loaded therefore matches nothing.
        updtCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
        updtCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))

        daTmp.UpdateCommand = updtCmd

        ' The row is deleted only if its RowVersion is still the one loaded. A concurrent change
        ' leaves it in place.
        delCmd.CommandText = "DELETE FROM ViewFilter WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

        delCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
        delCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))

        daTmp.DeleteCommand = delCmd

        Return daTmp
    End Function

    Public Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If DatabaseState.CanConnect Then
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then 'if the table schema STILL has no columns then we have a potentially disastrous problme. 
                Exit Sub
            End If

            ' Clone copies the schema and primary key but no rows. Rows.Find on fillTable depends
            ' on that key.
            Dim fillTable As DataTable = ds.Tables(tableName).Clone

            ' The adapter and its select parameter are shared by all callers, so setting the
            ' parameter, opening, filling and closing must not interleave.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    ' Clearing the flag makes later Populate calls skip the database until
                    ' CanConnect is set again.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(fillTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'read the IDs of the view filters not yet deleted that are joined on the Transaction Settings ID
            Dim currentRows = (From row In ds.Tables(tableName).AsEnumerable() Join tsRow In ds.Tables("TransactionSettingsViewFilters").AsEnumerable()
                    On row("ID", Common.LoadedVersion(row)) Equals tsRow("ViewFilter_ID", Common.LoadedVersion(tsRow))
                    Where Object.Equals(tsRow("TransactionSettings_ID", Common.LoadedVersion(tsRow)), transactionSettingsID) AndAlso row.RowState <> DataRowState.Deleted
                    Select row)

            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                'read the IDs of the viewfilters row that are part of the modified IDs list but
                'they're not present in the database anymore
                Dim deletedRows() As DataRow = (From row In currentRows
                    Where modifiedIDs.Contains(CType(row.Item("ID"), Guid))).ToArray

                ' The copy is taken before the removal loop below drops this row from the cache.
                ' Handlers therefore still receive the edited values.
                For Each ro As DataRow In deletedRows
                    If fillTable.Rows.Find(ro.Item("ID")) Is Nothing Then
                        'create a copy of the row
                        Dim copiedRow As DataRow = ds.Tables(tableName).NewRow
                        For Each col As DataColumn In ds.Tables(tableName).Columns
                            copiedRow(col) = ro(col)
                        Next

                        RaiseEvent ModifiedRowDeletedEvent(copiedRow)
                    End If
                Next
            End If

            'this readily handles the row deletes. Any entries in the original tables that are no longer in the refreshed table can be deleted from the original table
            For Each rw As DataRow In currentRows.ToArray
                ' Locally added rows are not in the database yet, so their absence from the fresh
                ' result must not remove them.
                If fillTable.Rows.Find(rw.Item("ID")) Is Nothing And rw.RowState <> DataRowState.Added Then
                    RaiseEvent RowDeletedEvent(CType(rw.Item("ID"), Guid), transactionSettingsID)

                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(rw)
                    End SyncLock
                End If
            Next

            ' Runs after the removals above because currentRows is a deferred query and is re-read
            ' here. Fetched rows with a RowVersion above this maximum are the ones that are new or
            ' changed since the cache was last filled.
            Dim filterMaxRowVersion As Long = Common.GetMaxRowVersion(currentRows)

            'these are the rows to add
            'basically, any entry in the fillTable that is not currently in the original table can be directly added 
            'RaiseEvent RowAddedEvent on the add list
            Dim addRows As New List(Of DataRow)(From row In fillTable Where TimestampOperators.Compare(row.Item("RowVersion"), filterMaxRowVersion) > 0) 'deleted items have already been processed above

            Dim updateList As New List(Of DataRow)

            'if for any entry in the addList, the ID exists in the original table as "unchanged", then copy the data over to the original and remove the item
            'from the add list
            For Each r As DataRow In addRows.ToArray
                Dim x As Guid = CType(r.Item("ID"), Guid) ' need new function object on each loop !!
                Dim matchRow As DataRow = currentRows.FirstOrDefault(Function(y) Object.Equals(y.Item("ID"), x))
                If matchRow Is Nothing Then
                    RaiseEvent RowAddedEvent(r, transactionSettingsID)
                ElseIf keepChanges AndAlso matchRow.RowState = DataRowState.Unchanged Then
                    updateList.Add(r)
                    addRows.Remove(r)
                End If
            Next

            SyncLock ds.Tables(tableName)
                'update the newly populated data for unchanged entries
                If updateList.Count > 0 Then ds.Merge(updateList.ToArray, False, MissingSchemaAction.Ignore)
                'finally, add any new entries to the dataset
                If addRows.Count > 0 Then ds.Merge(addRows.ToArray, keepChanges, MissingSchemaAction.Ignore) 'you could pass in the fill table, add it to the ds then mark it as not changed, but time constraints need me to be lazy here
            End SyncLock
        End If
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

    Public Shared Sub Save(row As DataRow, transaction As Data.Common.DbTransaction)
        ' A new row that was never attached is added here so it becomes Added and the adapter
        ' inserts it.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As Data.Common.DbTransaction)
        For Each r As DataRow In rows
            If r.RowState = DataRowState.Detached AndAlso Not r.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(r)
        Next

        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(id As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    Public Shared Function GetMaxRowVersion(transactionsettingsID As Guid) As Long
        Dim theRows = (From row In ds.Tables(tableName).AsEnumerable() Join tsRow In ds.Tables("TransactionSettingsViewFilters").AsEnumerable()
                    On row("ID", Common.LoadedVersion(row)) Equals tsRow("ViewFilter_ID", Common.LoadedVersion(tsRow))
                    Where Object.Equals(tsRow("TransactionSettings_ID", Common.LoadedVersion(tsRow)), transactionsettingsID)
                    Select row)

        Return Common.GetMaxRowVersion(theRows)
    End Function

    Friend Shared Sub ViewFilterJoinRowDeletedHandler(transactionSettingsID As Guid, viewFilterID As Guid)
        ' Every cached row with this ID is removed and reported, whichever transaction settings it
        ' was loaded for.
        Dim theRows() As DataRow = (From row In ds.Tables(tableName).AsEnumerable Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("ID"), viewFilterID) Select row).ToArray

        For Each rw As DataRow In theRows
            RaiseEvent RowDeletedEvent(CType(rw.Item("ID"), Guid), transactionSettingsID)

            ds.Tables(tableName).Rows.Remove(rw)
        Next
    End Sub
End Class
End Namespace
