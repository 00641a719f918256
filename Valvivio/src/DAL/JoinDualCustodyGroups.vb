' Keeps a cached copy of door-to-group links, keyed by door, group and type, in the shared dataset
' table, and syncs it with the DualCustodyGroups database table. Populate reads one door/type
' slice from the database. It drops cached rows that the database no longer has, or marks them as
' added again when asked, merges in the rows it read, and raises events for the groups removed and
' added. GetDualCustodyGroups calls Populate first and then joins the cached links against a
' site's groups. Create, Add and RemoveRowFromMemory change only the cache; Save pushes rows
' through the shared adapter inside the caller's transaction.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinDualCustodyGroups

    Protected Shared tableName As String = "DualCustodyGroups"

    Protected Shared doorIDColumnName As String = "Door_ID"
    Protected Shared groupIDColumnName As String = "Group_ID"

    ''' <summary>
    ''' Built once for the whole type and shared by every caller. Populate writes its SelectCommand
    ''' parameters on each call, which is why it locks on that command.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDualCustodyGroupsDataAdapter()
    ''' <summary>
    ''' Populate uses this table only to check whether the schema has loaded; if it has no columns,
    ''' Populate tries Common.FillSchema on each call until that succeeds.
    ''' </summary>
    Private Shared table As DataTable = Common.CreateTableAndFillSchema(JoinDualCustodyGroups.tableName)

    Private Shared Function CreateDualCustodyGroupsDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = Common.GetNewDataAdapter()

        Dim selectCommand As DbCommand = Common.GetNewCommand()
        Dim insertCommand As DbCommand = Common.GetNewCommand()
        Dim updateCommand As DbCommand = Common.GetNewCommand()
        Dim deleteCommand As DbCommand = Common.GetNewCommand()


        ' Populate fills @Door_ID and @Type before each Fill; the source column mappings are not
        ' used for a select.
        selectCommand.CommandText = "SELECT * FROM DualCustodyGroups WHERE Door_ID = @Door_ID And Type=@Type"
        selectCommand.Connection = Common.GetNewConnection
        selectCommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        selectCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        theAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertDualCustodyGroups"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        theAdapter.InsertCommand = insertCommand

        ' Passes the current values plus the original door and group IDs, so the procedure can
        ' find the stored row even if those key columns were edited; no original Type is passed.
        updateCommand.CommandText = "UpdateDualCustodyGroups"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Original, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, Data.ParameterDirection.Input))
        theAdapter.UpdateCommand = updateCommand

        ' Matches on the original door and group but on the current Type; for a deleted row both
        ' versions hold the same values.
        deleteCommand.CommandText = "DELETE FROM DualCustodyGroups WHERE Door_ID = @Original_Door_ID AND Group_ID = @Original_Group_ID AND Type=@Type"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Original, False, Data.ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, Data.ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function

    Friend Shared Event DualCustodyGroupRemoved(ByVal doorID As Guid, ByVal groupID As Guid, ByVal type As Integer)
    Friend Shared Event DualCustodyGroupAdded(ByVal doorID As Guid, ByVal groupID As Guid, ByVal type As Integer)

    ''' <summary>
    ''' When both keepChanges and wasModified are True, unchanged cached rows that are missing from
    ''' the database are marked as Added so the next save inserts them again; otherwise they are
    ''' removed from the cache.
    ''' </summary>
    Public Shared Sub Populate(ByVal doorID As Guid, ByVal type As Integer, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        ' A failed open below sets CanConnect to False, so this call and every later one returns
        ' without touching the cache.
        If DbExtensions.DatabaseState.CanConnect Then
            If (JoinDualCustodyGroups.table.Columns.Count <> 0) OrElse Common.FillSchema(JoinDualCustodyGroups.table) Then

                'first, get the rows from the db
                Dim readTable As DataTable = Common.ds.Tables(tableName).Clone()
                ' Leaving through Return inside the Catch still releases this lock.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Door_ID").Value = doorID
                    theAdapter.SelectCommand.Parameters("@Type").Value = type
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DbExtensions.DatabaseState.CanConnect = False
                        Return
                    End Try
                    Try
                        theAdapter.Fill(readTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                'WARNING: This has a gotcha. We won't be caching deleted records, so they won't "magically" come back.
                'get the desired data set
                Dim cachedRows As New List(Of Data.DataRow)(
                    Common.ds.Tables(tableName).Select(
                        String.Format("Door_ID = '{0}' AND Type = '{1}'", doorID, type), Nothing, DataViewRowState.OriginalRows)
                    )
                ' The filter compares Type as a quoted string, for example Door_ID = '…' AND Type
                ' = '2'.
                cachedRows.AddRange(Common.ds.Tables(tableName).Select(String.Format("Door_ID = '{0}' AND Type = '{1}'", doorID, type), Nothing, DataViewRowState.Deleted))

                For Each row As DataRow In cachedRows
                    If row.RowState <> DataRowState.Detached Then
                        ' Deleted rows throw if their current values are read, and modified rows
                        ' may have edited keys, so both are read through their original values.
                        Dim version = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                        ' The row is kept as it is when the database still has the same door,
                        ' group and type, or when it was added locally and not yet saved.
                        If (readTable.Rows.Find(New Object() {row("Door_ID", version), row("Group_ID", version), row("Type", version)}) IsNot Nothing) Or (row.RowState = DataRowState.Added) Then Continue For
                        If keepChanges And wasModified And row.RowState = DataRowState.Unchanged Then
                            'here we restore the deleted group. The problem is that when we use site.WriteToDB("DualCustodyList"), every group with a membership is validated (saved) . 
                            Dim groupMembership As DataRow = Common.ds.Tables(tableName).Rows.Find(New Object() {row("Door_ID", version), row("Group_ID", version), row("Type", version)})
                            If groupMembership IsNot Nothing Then
                                ' The condition above ensures the row is Unchanged, which SetAdded
                                ' requires.
                                groupMembership.SetAdded()
                            End If
                        Else
                            ' Raised before the row leaves the table, using its original group ID
                            ' and type.
                            RaiseEvent DualCustodyGroupRemoved(doorID, CType(row(groupIDColumnName, version), Guid), CInt(row("Type", version)))
                            SyncLock Common.ds.Tables(tableName)
                            ' Rows.Remove detaches the row instead of marking it deleted, so no
                            ' delete is sent to the database for it later.
                            Common.ds.Tables(tableName).Rows.Remove(row)
                            End SyncLock
                        End If
                    End If
                Next

                'get the rows that have been added and add them into cache so that any data bound elements are updated
                Dim addedRows As New List(Of DataRow)
                ' A database row counts as new when no attached cached row matches its door, group
                ' and type. For example, if the cache holds groups A and B for door D, type 1, and
                ' the database returns A and C, then only C goes into addedRows, and B was already
                ' removed above.
                For Each row In readTable.Rows
                    Dim rowType As Integer = DirectCast(row("Type"), Integer)
                    Dim groupID = row("Group_ID")
                    If cachedRows.FirstOrDefault(Function(x)
                                                     Dim version = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                     Return x.RowState <> DataRowState.Detached _
                                                         AndAlso (Equals(x("Door_ID", version), doorID) _
                                                         And Equals(x("Group_ID", version), groupID) _
                                                         And DirectCast(x("Type", version), Integer) = rowType)
                                                 End Function) Is Nothing Then
                        addedRows.Add(row)
                    End If
                Next

                SyncLock Common.ds.Tables(tableName)
                    ' With preserveChanges set to False, values read from the database overwrite
                    ' matching cached rows by primary key, and rows not yet cached are appended.
                    Common.ds.Tables(tableName).Merge(readTable, False, MissingSchemaAction.Ignore)
                End SyncLock

                For Each row In addedRows
                    ' Raised after the merge, so handlers already find the new rows in the cache.
                    RaiseEvent DualCustodyGroupAdded(doorID, CType(row(groupIDColumnName), Guid), CInt(row("Type")))
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the cache first, so this call can raise the added and removed events. The result
    ''' keeps the order of site.Groups and leaves out any link whose group is not in that
    ''' collection.
    ''' </summary>
    Public Shared Function GetDualCustodyGroups(ByVal doorID As Guid, ByVal site As Global.Valvivio.Site, ByVal type As Integer) As IEnumerable(Of Global.Valvivio.Group)
        Populate(doorID, type)
        ' Row("Type") = type is compared late-bound.
        Dim atgs = From row As DataRow In Common.ds.Tables(tableName).Rows.Cast(Of Object)()
                   Where row.RowState <> DataRowState.Deleted AndAlso CType(row(doorIDColumnName), Guid) = doorID AndAlso row("Type") = type
                   Select row
        ' Takes the matching rows as a list now; the join against site.Groups runs only when the
        ' caller enumerates the result.
        Dim listOfGroupsInArea As New List(Of DataRow)(atgs)
        Return From group As Global.Valvivio.Group In site.Groups
               Join linkRow In listOfGroupsInArea On group.ID Equals linkRow(groupIDColumnName)
               Select group
    End Function

    ''' <summary>
    ''' Returns the existing row when the key is already cached, so adding a duplicate cannot raise
    ''' a constraint error. A new row enters the table in the Added state.
    ''' </summary>
    Public Shared Function Create(ByVal doorID As Guid, ByVal groupID As Guid, ByVal type As Integer) As DataRow
        Dim theRow As DataRow = Find(doorID, groupID, type)
        If theRow Is Nothing Then
            theRow = Common.ds.Tables(tableName).NewRow()
            theRow(doorIDColumnName) = doorID
            theRow(groupIDColumnName) = groupID
            theRow("Type") = type

            Common.ds.Tables(tableName).Rows.Add(theRow)
        End If
        Return theRow
    End Function

    Public Shared Function Find(ByVal DualCustodyID As Guid, ByVal groupID As Guid, ByVal type As Integer) As DataRow
        ' The key array must follow the table's primary key column order: door, group, type.
        Return Common.ds.Tables(tableName).Rows.Find(New Object() {DualCustodyID, groupID, type})
    End Function

    Public Shared Sub Save(ByVal rows() As DataRow, transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub ClearOldRangeFromDatabase(ByVal doorID As Guid, ByVal type As Integer, ByVal transaction As DbTransaction)
        If DbExtensions.DatabaseState.CanConnect Then
            ' Built on the caller's transaction connection and enlisted in that transaction, so
            ' the delete commits or rolls back with the rest of the save.
            Dim mycommand As DbCommand = transaction.Connection.CreateCommand()
            mycommand.CommandText = "Delete From DualCustodyGroups WHERE [Door_ID] = @Door_ID AND [Type] = @Type "
            mycommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
            mycommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, Data.ParameterDirection.Input))
            mycommand.Parameters("@Door_ID").Value = doorID
            mycommand.Parameters("@Type").Value = type
            mycommand.Transaction = transaction
            ' Deletes every link for this door and type, whatever the group, and leaves the cached
            ' rows untouched.
            mycommand.ExecuteNonQuery()
        End If
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        ' A row that is already attached, or whose key is already cached, is ignored without an
        ' error.
        If row.RowState = DataRowState.Detached And Not Common.ds.Tables(tableName).Rows.Contains(New Object() {row(doorIDColumnName), row(groupIDColumnName), row("Type")}) Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    ''' <summary>
    ''' Unlike Delete, this detaches the row, so a later save sends no delete to the database.
    ''' </summary>
    Public Shared Sub RemoveRowFromMemory(ByVal DualCustodyID As Guid, ByVal groupID As Guid, ByVal type As Integer)
        Dim theRow As DataRow = Find(DualCustodyID, groupID, type)
        If Not theRow Is Nothing Then
            Common.ds.Tables(tableName).Rows.Remove(theRow)
        End If
    End Sub

End Class
End Namespace
