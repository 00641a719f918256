' Keeps an in-memory copy of the links between view filters and principals, one row per pair, in
' the shared table named by tableName, and writes changes back through one shared data adapter.
' The shared constructor builds the adapter and schema and hooks view-filter deletion. Populate
' reloads the rows for one view filter and raises RowDeletedEvent and RowAddedEvent for pairs that
' vanished from or appeared in the database. GetViewFilterPrincipals calls Populate before joining
' those rows against the current thread principal. Rows from Create enter the table through Add or
' Save, while RemoveRowFromMemory and the deletion handler drop rows from memory only.
Imports System.Data.Common
Imports System.Threading
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinViewFilterPrincipals
    'Join table for ViewFilter and all its Principals (multiple rows are returned, one per Principal)

    Protected Shared tableName As String = "ViewFilterPrincipals"
    ''' <summary>
    ''' No rows are put in it here; Populate and GetViewFilterPrincipals use its column count to
    ''' tell whether the schema was loaded.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared by every call, and its select command holds its own connection, so Populate locks on
    ''' that command while setting the parameter and filling.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter

    ''' <summary>
    ''' Each parameter is a 16-byte GUID bound to a source column; the Current or Original row
    ''' version decides whether it carries the new value or the value used to find the existing
    ''' database row.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter = Common.GetNewDataAdapter()
        Dim selectCommand = Common.GetNewCommand()
        Dim insertCommand = Common.GetNewCommand()
        Dim updateCommand = Common.GetNewCommand()
        Dim deleteCommand = Common.GetNewCommand()

        selectCommand.CommandText = "SELECT * FROM ViewFilterPrincipals WHERE ViewFilter_ID = @ViewFilter_ID"
        selectCommand.Connection = Common.GetNewConnection()
        selectCommand.Parameters.Add(Common.CreateParameter("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertViewFilterPrincipals"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateViewFilterPrincipals"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The original IDs locate the database row to change, so a pair whose IDs were edited is
        ' still found under its old values.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' Matches on the original IDs, so a row marked deleted still reaches its database row.
        deleteCommand.CommandText = "DELETE FROM ViewFilterPrincipals WHERE ViewFilter_ID = @Original_ViewFilter_ID AND ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ViewFilter_ID", DbDataType.UniqueIdentifier, 16, "ViewFilter_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Runs once before the class is first used, so the adapter and schema exist before any
    ''' Populate call and the handler is hooked once.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)

        'This object subscribes to events of:
        '  -> ViewFilter
        AddHandler ViewFilter.RowDeletedEvent, AddressOf ViewFilterRowDeletedHandler
    End Sub

    ''' <summary>
    ''' Example: memory holds (F,A) and (F,B) and the database returns (F,A) and (F,C); (F,B) raises
    ''' RowDeletedEvent and is removed, (F,C) raises RowAddedEvent and is merged, and (F,A) is left
    ''' as it is.
    ''' </summary>
    Shared Sub Populate(ByVal viewFilterID As System.Guid,
                        Optional ByVal keepChanges As Boolean = False,
                        Optional ByVal wasModified As Boolean = False)


        If DatabaseState.CanConnect Then

            ' No columns means the schema is not loaded yet, so FillSchema is tried again; if that
            ' also fails, nothing is loaded.
            If Not table.Columns.Count = 0 OrElse FillSchema(table) Then

                ' The reload is skipped only when keepChanges and wasModified are both true.
                If Not (keepChanges And wasModified) Then

                    'only select those rows from the database table
                    '(a filter can only have a certain number of columns in a table)
                    Dim tmpTable = ds.Tables(tableName).Clone

                    ' The lock stops another thread from changing the parameter between setting it
                    ' and filling.
                    SyncLock theAdapter.SelectCommand
                        theAdapter.SelectCommand.Parameters("@ViewFilter_ID").Value = viewFilterID
                        Try
                            theAdapter.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            ' Once the database is marked unreachable, later Populate and
                            ' GetViewFilterPrincipals calls skip database work.
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        Try
                            theAdapter.Fill(tmpTable)
                        Finally
                            ' Closing in Finally releases the connection even when Fill throws.
                            theAdapter.SelectCommand.Connection.Close()
                        End Try
                    End SyncLock

                    'remove all obsolete records from the dataset
                    Dim obsoleteRows = From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso
                                                                               Object.Equals(row("ViewFilter_ID"), viewFilterID)
                                       Select row

                    ' ToArray fixes the list before rows are removed inside the loop. Finding by
                    ' two values needs the table's primary key to be ViewFilter_ID followed by
                    ' ValvivioPrincipal_ID.
                    For Each row In obsoleteRows.ToArray
                        'if row does not exist in database
                        If tmpTable.Rows.Find(New Object() {row("ViewFilter_ID"), row("ValvivioPrincipal_ID")}) Is Nothing Then
                            ' The event is raised while the row is still in memory.
                            RaiseEvent RowDeletedEvent(row("ViewFilter_ID"), row("ValvivioPrincipal_ID"))
                            SyncLock ds.Tables(tableName)
                            ds.Tables(tableName).Rows.Remove(row)
                            End SyncLock
                        End If
                    Next

                    'Extract new rows
                    Dim newRows = New List(Of DataRow)(From row As DataRow In tmpTable.Rows
                                                       Where obsoleteRows.FirstOrDefault(Function(x) Object.Equals(x("ValvivioPrincipal_ID"), row("ValvivioPrincipal_ID"))) Is Nothing
                                                       Select row)

                    ' obsoleteRows is a deferred query, so it runs again here and the rows just
                    ' removed no longer match; a database row counts as new when no remaining
                    ' in-memory row for this filter has its principal.
                    For Each row In newRows
                        RaiseEvent RowAddedEvent(row("ViewFilter_ID"), row("ValvivioPrincipal_ID"))
                    Next

                    SyncLock ds.Tables(tableName)
                        ' keepChanges decides whether pending local edits survive the merge, and
                        ' columns absent from the target are ignored rather than added.
                        ds.Merge(newRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                    End SyncLock

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Will return an empty list if no principals were found
    ''' </summary>    
    ''' <param name="viewFilter">The Principals associated to this ViewFilter</param>
    Shared Function GetViewFilterPrincipals(ByVal viewFilter As Global.Valvivio.ViewFilter) As IEnumerable(Of Global.Valvivio.ValvivioPrincipal)
        If Not DatabaseState.CanConnect() Then Return Enumerable.Empty(Of Global.Valvivio.ValvivioPrincipal)()

        'First populate the recordSet
        Populate(viewFilter.ID)

        ' An unloaded schema means nothing could be read, so an empty sequence is returned instead
        ' of querying the table.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.ValvivioPrincipal)()

        ' The current thread principal must be a ValvivioPrincipal, otherwise the cast fails.
        Dim principalList = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).Principals
        Dim tableRows = ds.Tables(tableName).AsEnumerable

        ' The query is deferred, so the table is read when the caller enumerates it; it yields
        ' only the current principal's principals that have a row for this view filter.
        Return From principals In principalList
               Join viewFilterPrincipalsRow In tableRows
                 On principals.ID Equals viewFilterPrincipalsRow("ValvivioPrincipal_ID")
               Where Object.Equals(viewFilterPrincipalsRow("ViewFilter_ID"), viewFilter.ID)
               Select principals

    End Function

    Shared Function Create(ByVal viewFilterID As System.Guid, ByVal principalID As System.Guid) As DataRow

        ' The row stays detached and enters the table only through Add or Save.
        Dim row As DataRow = ds.Tables(tableName).NewRow()

        row("ViewFilter_ID") = viewFilterID
        row("ValvivioPrincipal_ID") = principalID

        Return row
    End Function

    Shared Sub Add(ByVal row As DataRow)
        ' An attached row or a pair already in the table is skipped, so Add raises no
        ' duplicate-key error; Contains relies on the same two-column key.
        If row.RowState = DataRowState.Detached And Not ds.Tables(tableName).Rows.Contains(New Object() {row("ViewFilter_ID"), row("ValvivioPrincipal_ID")}) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub

    Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Only a detached row without an Original version is attached before saving.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

        ' Common.Save is given this class's adapter, whose insert, update and delete commands are
        ' set up in CreateDataAdapter.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        Common.Save(rows, theAdapter, transaction)
    End Sub

    Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    Shared Function Find(ByVal viewFilterID As System.Guid, ByVal principalID As System.Guid) As Data.DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {viewFilterID, principalID})
    End Function

    ''' <summary>
    ''' Returns the first row for the principal under any view filter, skipping rows marked deleted,
    ''' or Nothing if there is none.
    ''' </summary>
    Shared Function Find(ByVal principalID As System.Guid) As Data.DataRow
        Return ds.Tables(tableName).AsEnumerable.FirstOrDefault(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("ValvivioPrincipal_ID"), principalID))
    End Function

    ''' <summary>
    ''' Rows.Remove takes the row out of the table instead of marking it deleted, so a later Save
    ''' sends no delete for it.
    ''' </summary>
    Shared Sub RemoveRowFromMemory(ByVal viewFilterID As System.Guid, ByVal principalID As System.Guid)
        Dim rowToRemove = Find(viewFilterID, principalID)
        'Remove a certain Row from the DataSet
        If rowToRemove IsNot Nothing Then ds.Tables(tableName).Rows.Remove(rowToRemove)
    End Sub

    Friend Shared Event RowAddedEvent(ByVal viewFilterID As System.Guid, ByVal principalID As System.Guid)
    Friend Shared Event RowDeletedEvent(ByVal viewFilterID As System.Guid, ByVal principalID As System.Guid)

    Friend Shared Sub ViewFilterRowDeletedHandler(ByVal viewFilterID As System.Guid,
                                                  ByVal transactionSettingsID As System.Guid)
        ' ToArray is needed because rows are removed inside the loop; only memory changes here,
        ' not the database.
        Dim rowsToDelete = (From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("ViewFilter_ID"), viewFilterID) Select row).ToArray
        For Each row In rowsToDelete
            ' One event per principal lets listeners react before the row goes.
            RaiseEvent RowDeletedEvent(viewFilterID, row("ValvivioPrincipal_ID"))
            ds.Tables(tableName).Rows.Remove(row)
        Next
    End Sub

End Class
End Namespace
