' Keeps the in-memory AntiPassbackGroups link table, which pairs an anti-passback ID with a group
' ID, in step with the database table of the same name. One shared adapter is built when the type
' initializes and carries the select, insert, update and delete commands. Populate reloads the
' links for one anti-passback ID and reconciles them with the rows already in memory, raising
' removed and added events. GetAntiPassbackGroups calls Populate and joins the result against a
' site's groups. Create, Add, Find, Delete and RemoveRowFromMemory change only memory; Save and
' ClearOldRangeFromDatabase write to the database inside a caller's transaction.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.Enums


Namespace DAL
Friend Class JoinAntiPassbackGroups

    Protected Shared tableName As String = "AntiPassbackGroups"
    Private Shared table As DataTable
    Protected Shared antiPassbackIDColumnName As String = "AntiPassback_ID"
    Protected Shared groupIDColumnName As String = "Group_ID"
    ''' <summary>
    ''' Shared by every caller, so Populate locks its select command while setting the parameter and
    ''' filling.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateAntiPassbackGroupsDataAdapter()

    ''' <summary>
    ''' Raised by Populate after a link missing from the database has been taken out of memory.
    ''' </summary>
    Friend Delegate Sub AntiPassbackGroupRemovedEventHandler(antiPassbackID As Guid, id As Guid)
    Friend Shared Event AntiPassbackGroupRemoved As AntiPassbackGroupRemovedEventHandler
    Friend Delegate Sub AntiPassbackGroupAddedEventHandler(antiPassbackID As Guid, groupID As Guid)
    ''' <summary>
    ''' Raised by Populate only after the merge, so handlers already find the new row in memory.
    ''' </summary>
    Friend Shared Event AntiPassbackGroupAdded As AntiPassbackGroupAddedEventHandler

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    '''<summary>
    '''Returns a data adapter with no table mappings for the AntiPassbackGroups table.
    '''</summary>
    Private Shared Function CreateAntiPassbackGroupsDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        selectCommand.CommandText = "SELECT * FROM AntiPassbackGroups WHERE AntiPassback_ID = @AntiPassback_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertAntiPassbackGroups"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateAntiPassbackGroups"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Key parameters read Original versions so the procedure can find a row whose key values
        ' were edited since loading.
        updateCommand.Parameters.Add(CreateParameter("@Original_AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' Uses Original versions because a deleted row has no Current version to read.
        deleteCommand.CommandText = "DELETE FROM AntiPassbackGroups WHERE AntiPassback_ID = @Original_AntiPassback_ID AND Group_ID = @Original_Group_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter

    End Function
    ''' <summary>
    ''' keepChanges together with wasModified keeps unchanged local links that the database no
    ''' longer holds, re-marking them as Added instead of dropping them.
    ''' </summary>
    Public Shared Sub Populate(antiPassbackID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)

        ' If connecting is known to fail, or the schema cannot be filled, memory and events are
        ' left untouched.
        If DatabaseState.CanConnect = False Then
            Exit Sub
        ElseIf table.Columns.Count = 0 Then
            If FillSchema(table) = False Then Exit Sub
        End If


        ' Clone copies the schema, including the primary key, which dbTable.Rows.Find below needs
        ' for its two-value lookup.
        Dim dbTable As DataTable = ds.Tables(tableName).Clone

        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@AntiPassback_ID").Value = antiPassbackID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(dbTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' OriginalRows covers unchanged, modified and deleted rows; deleted rows are added again
        ' below, so a row can be listed twice.
        Dim existingMemoryRows As New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("AntiPassback_ID = '{0}' ", antiPassbackID), vbNullString, DataViewRowState.OriginalRows))
        existingMemoryRows.AddRange(ds.Tables(tableName).Select(String.Format("AntiPassback_ID = '{0}' ", antiPassbackID), vbNullString, DataViewRowState.Deleted))

        For Each row As DataRow In existingMemoryRows
            ' A row removed earlier in this loop is Detached, so a repeated entry is skipped here.
            If row.RowState = DataRowState.Detached Then
                Continue For
            End If
            ' Deleted rows have no Current version and modified rows are matched on the key the
            ' database still holds, so both read Original.
            Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
            ' Example: memory holds (A,G1) and (A,G2), and the database returns (A,G2) and (A,G3).
            ' G1 fails this lookup, so it is removed and reported, unless the keepChanges case
            ' applies.
            If dbTable.Rows.Find({row("AntiPassback_ID", version), row("Group_ID", version)}) Is Nothing And row.RowState <> DataRowState.Added Then
                If keepChanges And wasModified And row.RowState = DataRowState.Unchanged Then
                    Dim synchedRow As DataRow = ds.Tables(tableName).Rows.Find({row("AntiPassback_ID", version), row("Group_ID", version)})
                    If synchedRow IsNot Nothing Then
                        synchedRow.SetAdded()
                    End If
                Else
                    RaiseEvent AntiPassbackGroupRemoved(antiPassbackID, row(groupIDColumnName, version))
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            End If
        Next

        ' Database rows with no matching local row; with the example above only G3 ends up here.
        Dim addedRows As New List(Of Guid)

        For Each row In dbTable.Rows
            Dim groupID As Object = row("Group_ID")
            If existingMemoryRows.FirstOrDefault(Function(x As DataRow)
                                                     Dim version As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                                                     Return x.RowState <> DataRowState.Detached AndAlso (Equals(x("AntiPassback_ID", version), antiPassbackID) And Equals(x("Group_ID", version), groupID))
                                                 End Function) Is Nothing Then
                addedRows.Add(groupID)
            End If
        Next

        SyncLock ds.Tables(tableName)
            ' preserveChanges False lets database values overwrite matching in-memory rows;
            ' columns not in the in-memory schema are ignored.
            ds.Tables(tableName).Merge(dbTable, False, MissingSchemaAction.Ignore)
        End SyncLock

        For Each id In addedRows
            RaiseEvent AntiPassbackGroupAdded(antiPassbackID, id)
        Next
    End Sub
    Public Shared Function GetAntiPassbackGroups(antiPassbackID As Guid, site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.Group)
        ' Reloads first, so the result reflects the database plus any local changes kept by the
        ' merge.
        Populate(antiPassbackID)
        ' Deleted rows are filtered out before their Current values are read, which would
        ' otherwise throw.
        Dim linkRows = From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso CType(row(antiPassbackIDColumnName), Guid) = antiPassbackID

        ' Only site groups that have a link row are returned, in site.Groups order.
        Return From group In site.Groups
               Join linkRow In linkRows
               On group.ID Equals linkRow(groupIDColumnName)
               Select group
    End Function

    '''<summary>
    '''Creates a new DataRow, adds it to the table, and returns it. If a DataRow already exists with the specified values, that DataRow is returned.
    '''</summary>
    Public Shared Function Create(apID As Guid, grpID As Guid) As DataRow
        ' Looking up first avoids a primary key violation when the same pair is created twice.
        Dim row As DataRow = Find(apID, grpID)
        If row Is Nothing Then
            row = ds.Tables(tableName).NewRow
            row.Item(antiPassbackIDColumnName) = apID
            row.Item(groupIDColumnName) = grpID
            table.Rows.Add(row)
        End If
        Return row
    End Function
    '''<summary>
    '''Finds a DataRow with the specified values. If the row does not exist, Nothing is returned.
    '''</summary>
    Public Shared Function Find(antiPassbackID As Guid, groupID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find({antiPassbackID, groupID})
    End Function
    '''<summary>
    '''Saves the DataRows and logs any changes.
    '''</summary>
    Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
        ' Only rows that were never attached, being Detached with no Original version, are
        ' attached first so the adapter sees them as inserts.
        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub
    '''<summary>
    '''Deletes all records in the database given the AntiPassbackID.
    '''</summary>
    Public Shared Sub ClearOldRangeFromDatabase(antiPassbackID As Guid, transaction As DbTransaction)
        If DatabaseState.CanConnect Then
            ' Runs on the transaction's connection, so the delete commits or rolls back with the
            ' rest of the save. Rows in memory are not changed.
            Dim cmd As DbCommand = transaction.Connection.CreateCommand()
            cmd.CommandText = "Delete From AntiPassbackGroups WHERE [AntiPassback_ID] = @AntiPassback_ID "
            cmd.Parameters.Add(Common.CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmd.Parameters("@AntiPassback_ID").Value = antiPassbackID
            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End If
    End Sub
    '''<summary>
    '''Marks a DataRow to be deleted.
    '''</summary>
    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub
    '''<summary>
    '''Adds a DataRow to the table.
    '''</summary>
    Public Shared Sub Add(row As DataRow)
        ' A detached row whose key pair is already present is silently ignored instead of raising
        ' a constraint error.
        If row.RowState = DataRowState.Detached And Not ds.Tables(tableName).Rows.Contains({row.Item(antiPassbackIDColumnName), row.Item(groupIDColumnName)}) Then ds.Tables(tableName).Rows.Add(row)
    End Sub
    '''<summary>
    '''Removes a DataRow from in-memory tables.
    '''</summary>
    Public Shared Sub RemoveRowFromMemory(antiPassbackID As Guid, groupID As Guid)
        Dim row As DataRow = Find(antiPassbackID, groupID)
        ' Rows.Remove detaches the row without marking it deleted, so a later Save sends no delete
        ' for it, unlike Delete.
        If row IsNot Nothing Then ds.Tables(tableName).Rows.Remove(row)
    End Sub


End Class
End Namespace
