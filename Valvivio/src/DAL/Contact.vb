' Keeps a cache of the Contact rows linked to one response instruction in the shared dataset, and
' writes changes back through one shared adapter. The shared constructor builds that adapter: a
' join-based select, stored-procedure insert and update, and a SQL delete. Populate fetches one
' instruction's contacts into an empty clone. It drops cached contacts the server no longer
' returns, together with their link rows, and raises events for removed and new rows. Then it
' merges only the new rows into the dataset. Save first adds never-attached detached rows to the
' table, then hands them to Common with the shared adapter.
Imports System.Data.SqlClient
Imports System.Data.Common
Namespace DAL
Friend Class Contact

    ''' <summary>
    ''' The default table name, this is the same as the wrapper table name but can be changed
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared tableName As String = "Contact"

    ' Create the table, adapter, and commands
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared by every Populate and Save call; Populate locks its SelectCommand while it sets the
    ''' parameter and fills, because the command and its connection are reused.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter

    ''' <summary>
    ''' Runs once, before any shared member is first used, so every method can count on both fields
    ''' being set.
    ''' </summary>
    Shared Sub New()

        theAdapter = CreateDataAdapter()

        'Create the primary DataTable if it doesn't exist
        table = Common.CreateTableAndFillSchema(tableName)

    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
        Dim selectCommand As DbCommand = Common.GetNewCommand()
        Dim insertCommand As DbCommand = Common.GetNewCommand()
        Dim updateCommand As DbCommand = Common.GetNewCommand()
        Dim deleteCommand As DbCommand = Common.GetNewCommand()

        ' Going through the link table returns only contacts attached to the given response
        ' instruction; Populate supplies the parameter value.
        selectCommand.CommandText = "SELECT Contact.* FROM   Contact INNER JOIN ResponseInstructionContacts ON Contact.ID = ResponseInstructionContacts.Contact_ID WHERE  ResponseInstructionContacts.ResponseInstruction_ID = @ResponseInstruction_ID"

        'Set up the select command
        selectCommand.Connection = Common.GetNewConnection()
        ' Only the select gets a connection here, and Populate opens and closes it around each
        ' Fill; the write commands are given none.
        selectCommand.Parameters.Add(Common.CreateParameter("@ResponseInstruction_ID", Enums.DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        adapter.SelectCommand = selectCommand

        'Set  up the insert command
        insertCommand.CommandText = "InsertContact"
        insertCommand.CommandType = CommandType.StoredProcedure
        ' Insert sends the current ID and Person_ID values of the row being saved.
        insertCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        adapter.InsertCommand = insertCommand

        'Set  up the update command
        updateCommand.CommandText = "UpdateContact"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Update sends both current and original values of ID and Person_ID, so the procedure also
        ' receives the key values as they were last loaded, even if they were edited since.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = updateCommand

        'Set  up the delete command
        deleteCommand.CommandText = "DELETE FROM Contact WHERE ID = @Original_ID AND Person_ID = @Original_Person_ID"
        ' Delete matches on the originally loaded ID and Person_ID; if the stored row differs in
        ' either value, nothing is deleted.
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.DeleteCommand = deleteCommand

        Return adapter

    End Function

    ''' <summary>
    ''' Raised by Populate for each new fetched row before the merge, so handlers get the row from
    ''' the fresh table, not the dataset copy.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal responseInstructionID As Guid, ByVal row As DataRow, ByVal e As EventArgs)

    ''' <summary>
    ''' Raised by Populate before a cached contact and its link row are removed, so handlers can
    ''' still look the contact up by id.
    ''' </summary>
    Public Shared Event RowDeletedEvent(ByVal responseInstructionID As Guid, ByVal id As Guid, ByVal e As EventArgs)

    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

    ''' <summary>
    ''' Does nothing while DatabaseState reports no connection. keepChanges is passed to Merge; when
    ''' keepChanges and wasModified are both true, the method returns before any fetch.
    ''' </summary>
    Public Shared Sub Populate(ByVal responseInstructionID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

        If (DatabaseState.CanConnect() = True) Then

            'Start fresh
            If table.Columns.Count = 0 Then
                ' If the schema can't be loaded, the method stops rather than work on a table
                ' without columns or key.
                If (Common.FillSchema(table) = False) Then
                    Return
                End If
            End If

            'Never populate if you keep changes and the row was modified
            If (keepChanges = True And wasModified = True) Then
                Return
            End If

            ' A clone copies columns and key but no rows, so freshTable holds only this fetch and
            ' Rows.Find below can look rows up by key.
            Dim freshTable As DataTable = Common.ds.Tables(tableName).Clone()

            ' The lock keeps two concurrent calls from overwriting each other's parameter or
            ' sharing the open connection.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@ResponseInstruction_ID").Value = responseInstructionID

                Try
                    ' An open failure marks the database unreachable, which starts the tracker's
                    ' retry timer, and leaves the cache untouched.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return
                End Try

                'Execute the command and close the connection
                Try
                    theAdapter.Fill(freshTable)
                Finally
                    ' Closed in Finally so a failed Fill doesn't leave the shared connection open;
                    ' the Fill exception still propagates.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Remove deleted rows 
            Dim query = From row In Common.ds.Tables(tableName)
                Join riRow In Common.ds.Tables("ResponseInstructionContacts")
                        On row("ID") Equals riRow("Contact_ID")
                        Where Equals(riRow("ResponseInstruction_ID"), responseInstructionID)
                        Select row

            ' ToArray takes a snapshot of the join first, because rows are removed from the same
            ' tables inside the loop. A cached contact of this instruction that is missing from
            ' the fetch is treated as deleted on the server.
            For Each row As DataRow In query.ToArray

                If freshTable.Rows.Find(row("ID")) Is Nothing Then

                    RaiseEvent RowDeletedEvent(responseInstructionID, row("ID"), New EventArgs())
                    ' The link row is looked up while the contact row is still present, and both
                    ' are then removed.
                    Dim riRow As DataRow = JoinResponseInstructionContacts.Find(responseInstructionID, row("ID"))
                    SyncLock (Common.ds.Tables(tableName))
                    Common.ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                    Common.ds.Tables("ResponseInstructionContacts").Rows.Remove(riRow)
                End If

            Next

            'Get all rows that are new 
            Dim nonQuery = From row As DataRow In freshTable.Rows
                           Where query.FirstOrDefault(Function(x) Equals(x("Person_ID"), row("Person_ID"))) Is Nothing

            'Get a list of all the things we actually added
            Dim actuallyAddedRows As New List(Of DataRow)(From row In nonQuery)

            ' query is deferred, so the Person_ID test is re-run against the cache as it stands
            ' after the removals. Example: cache holds persons A and B, server returns B and C; A
            ' is removed, and only C is raised and merged.
            For Each row In actuallyAddedRows
                RaiseEvent RowAddedEvent(responseInstructionID, row, New EventArgs())
            Next

            SyncLock (Common.ds.Tables(tableName))
                ' Only new rows are merged, so rows already cached are not refreshed here. Ignore
                ' drops columns the dataset table lacks.
                Common.ds.Merge(actuallyAddedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

        End If

    End Sub

    Public Shared Function Create() As DataRow

        Return Common.CreateRow(tableName)

    End Function

    ''' <summary>
    ''' Add the given DataRow to the table
    ''' </summary>
    ''' <param name="row">The DataRow to add to the table</param>
    ''' <remarks></remarks>
    Public Shared Sub Add(ByVal row As DataRow)

        Common.AddRow(row, tableName)

    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)

        Common.DeleteRow(row)

    End Sub

    ''' <summary>
    ''' A detached row with no original version has never been in the table, so it is added before
    ''' saving; a detached row that has an original version is not re-added.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        If (row.RowState = DataRowState.Detached AndAlso
            row.HasVersion(DataRowVersion.Original) = False) Then

            'Add the row to the tbl if it was detached and not deleted.
            Common.ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' Applies the same rule to each row, then saves all rows in one call within the same
    ''' transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

        For Each row As DataRow In rows
            If (row.RowState = DataRowState.Detached AndAlso
            row.HasVersion(DataRowVersion.Original) = False) Then

                'Add the row to the tbl if it was detached and not deleted.
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        Common.Save(rows, theAdapter, transaction)

    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

        Common.AcceptChanges(rows)

    End Sub

    ''' <summary>
    ''' Searches the cached table by primary key only and returns Nothing when the id isn't cached.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return Common.ds.Tables(tableName).Rows.Find(id)
    End Function

End Class
End Namespace
