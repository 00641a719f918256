' Keeps the shared dataset's EPlexPresent3Groups table, which links doors to groups, in step with
' the database one door at a time. A single shared adapter reads a door's rows and writes changes
' through stored procedures and a keyed delete. Populate loads the door's links into an empty copy
' of the table and compares them with the rows already held. It drops links that have vanished,
' raises removed and added events, and then merges. GetPresent3Groups, Save and
' ClearOldRangeFromDatabase rely on that loaded state and on a caller-supplied transaction, and
' rows are found by the Door_ID and Group_ID pair.
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.Extensions


Namespace DAL
Friend Class JoinEPlexPresent3Groups
    Protected Shared tableName As String = "EPlexPresent3Groups"
    ''' <summary>
    ''' Set by the shared constructor; Populate fills its schema later if it still has no columns.
    ''' </summary>
    Private Shared table As DataTable
    Protected Shared doorIDColumnName As String = "Door_ID"
    Protected Shared groupIDColumnName As String = "Group_ID"

    ''' <summary>
    ''' Built once when the class is first used, so every caller shares one select command and one
    ''' connection, which Populate guards with a lock.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateEPlexPresent3GroupsDataAdapter()

    ''' <summary>
    ''' The select reads one door's rows, insert and update go through stored procedures, and delete
    ''' matches on the key values as originally loaded.
    ''' </summary>
    Private Shared Function CreateEPlexPresent3GroupsDataAdapter() As DbDataAdapter
        Dim Adapter As DbDataAdapter = Common.GetNewDataAdapter
        Dim SelectCommand As DbCommand = Common.GetNewCommand()
        Dim InsertCommand As DbCommand = Common.GetNewCommand()
        Dim UpdateCommand As DbCommand = Common.GetNewCommand()
        Dim DeleteCommand As DbCommand = Common.GetNewCommand()

        SelectCommand.CommandText = "SELECT * FROM EPlexPresent3Groups WHERE Door_ID = @Door_ID"
        SelectCommand.Connection = Common.GetNewConnection()

        ' The size 16 is the byte length of a Guid.
        SelectCommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        Adapter.SelectCommand = SelectCommand


        InsertCommand.CommandText = "InsertEPlexPresent3Groups"
        InsertCommand.CommandType = CommandType.StoredProcedure
        InsertCommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(Common.CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        Adapter.InsertCommand = InsertCommand

        UpdateCommand.CommandText = "UpdateEPlexPresent3Groups"
        UpdateCommand.CommandType = CommandType.StoredProcedure
        UpdateCommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(Common.CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update receives both the edited key values and the loaded ones, so it can locate a
        ' row whose Door_ID or Group_ID changed.
        UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        Adapter.UpdateCommand = UpdateCommand

        ' A deleted row keeps only its Original version, so both delete parameters read that
        ' version.
        DeleteCommand.CommandText = "DELETE FROM EPlexPresent3Groups WHERE Door_ID = @Original_Door_ID AND Group_ID = @Original_Group_ID"
        DeleteCommand.Parameters.Add(Common.CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        DeleteCommand.Parameters.Add(Common.CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        Adapter.DeleteCommand = DeleteCommand

        Return Adapter
    End Function

    ''' <summary>
    ''' keepChanges and wasModified only take effect together, and only for unchanged local rows
    ''' that the database no longer returns.
    ''' </summary>
    Public Shared Sub Populate(Door_ID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
        ' A failed Open below clears this flag, so later calls return at once without touching
        ' memory.
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then Exit Sub
        ' Clone copies the schema and primary key but no rows, so Fill lands in an empty table and
        ' Rows.Find works on it below.
        Dim freshData As DataTable = Common.ds.Tables(tableName).Clone()
        ' The door parameter and connection are shared, so setting the value, opening, filling and
        ' closing must not interleave between threads.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Door_ID").Value = Door_ID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(freshData)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock


        ' This code is used to ensure that rows added by the user are not deleted by the query

        Dim oldRows As New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("Door_ID = '{0}' ", Door_ID), Nothing, DataViewRowState.OriginalRows))
        ' OriginalRows excludes Added rows, so rows the user created locally are never candidates
        ' for removal.
        oldRows.AddRange(ds.Tables(tableName).Select(String.Format("Door_ID = '{0}' ", Door_ID), Nothing, DataViewRowState.Deleted))

        For Each row In oldRows
            ' A row removed earlier in this loop becomes Detached, and reading its values would
            ' throw.
            If row.RowState = DataRowState.Detached Then Continue For
            ' Deleted rows have no Current version, and Modified rows are matched by their key as
            ' loaded, so both read Original.
            Dim version = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
            If freshData.Rows.Find({row("Door_ID", version), row("Group_ID", version)}) Is Nothing And row.RowState <> DataRowState.Added Then
                ' For example, when a door was edited and a link still shows Unchanged but is gone
                ' from the database, it is re-marked Added so the next Save inserts it again
                ' instead of losing it.
                If keepChanges And wasModified And row.RowState = DataRowState.Unchanged Then
                    Dim oldRow = ds.Tables(tableName).Rows.Find({row("Door_ID", version), row("Group_ID", version)})
                    If oldRow IsNot Nothing Then oldRow.SetAdded()
                Else
                    ' The event fires before Remove, while the row's values can still be read.
                    RaiseEvent EPlexPresent3GroupRemoved(Door_ID, row(groupIDColumnName, version))
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            End If
        Next

        ' New links are only collected here; their events fire after the merge, so handlers see
        ' the merged table.
        Dim addedLinks As New List(Of Guid)
        For Each linkRow In freshData.Rows

            Dim link_ID = linkRow("Group_ID")

            ' A fetched link counts as new when no surviving old row has the same door and group,
            ' read with the same version rule as above.
            If oldRows.FirstOrDefault(Function(x) x.RowState <> DataRowState.Detached AndAlso
                                          (Equals(x("Door_ID", If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)), Door_ID) And
                                          Equals(x("Group_ID", If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)), link_ID))) Is Nothing Then
                addedLinks.Add(link_ID)
            End If
        Next


        SyncLock ds.Tables(tableName)
            ' With preserveChanges False, fetched values overwrite local rows that have the same
            ' key, and columns the local table lacks are ignored.
            ds.Tables(tableName).Merge(freshData, False, MissingSchemaAction.Ignore)
        End SyncLock
        For Each link In addedLinks
            RaiseEvent EPlexPresent3GroupAdded(Door_ID, link)
        Next
    End Sub

    ''' <summary>
    ''' Populate raises both events, passing the door and group IDs.
    ''' </summary>
    Friend Shared Event EPlexPresent3GroupRemoved(door_id As Guid, group_id As Guid)
    Friend Shared Event EPlexPresent3GroupAdded(door_id As Guid, group_id As Guid)

    ''' <summary>
    ''' Runs before any shared member is used, so the table exists before Populate reads its
    ''' columns.
    ''' </summary>
    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)

    End Sub


    ''' <summary>
    ''' This reloads the door's links first and then joins them to the site's groups. Groups without
    ''' a live link row, and link rows with no matching group, are left out.
    ''' </summary>
    Public Shared Function GetPresent3Groups(Door_ID As Guid, site As Global.Valvivio.Site) As IEnumerable(Of Valvivio.Group)
        Populate(Door_ID)
        Dim doorRows = From row As DataRow In ds.Tables(tableName).Rows
                       Where row.RowState <> DataRowState.Deleted AndAlso CType(row(doorIDColumnName), Guid) = Door_ID
        Return From group In site.Groups
               Join linkRow In doorRows
               On group.ID _
               Equals linkRow(groupIDColumnName)
               Select group
    End Function

    ''' <summary>
    ''' Returns the existing row when the pair is already held, so repeated calls never add a second
    ''' row with the same key.
    ''' </summary>
    Public Shared Function Create(door_id As Guid, grpID As Guid) As DataRow
        Dim r As DataRow = Find(door_id, grpID)
        If r Is Nothing Then
            r = ds.Tables(tableName).NewRow()
            r(doorIDColumnName) = door_id
            r(groupIDColumnName) = grpID
            table.Rows.Add(r)
        End If
        Return r
    End Function

    Public Shared Function Find(door_id As Guid, groupID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find({door_id, groupID})
    End Function


    ''' <summary>
    ''' A Detached row with no Original version has never been attached, so adding it first lets the
    ''' adapter treat it as an insert. Rows detached after acceptance are left as they are.
    ''' </summary>
    Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' This deletes every database row for the door inside the caller's transaction and does not
    ''' touch the in-memory table. The transaction's connection must already be open.
    ''' </summary>
    Public Shared Sub ClearOldRangeFromDatabase(door_ID As Guid, transaction As DbTransaction)
        If Not DatabaseState.CanConnect Then Exit Sub
        Dim command = transaction.Connection.CreateCommand()
        command.CommandText = "Delete From EPlexPresent3Groups WHERE Door_ID = @Door_ID "
        command.Parameters.Add(Common.CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", door_ID))
        command.Transaction = transaction
        command.ExecuteNonQuery()
    End Sub

    Public Shared Sub Delete(row As DataRow)
        Common.DeleteRow(row)
    End Sub

    Public Shared Sub Add(row As DataRow)
        ' Skipping a pair that is already present avoids the primary-key violation that Rows.Add
        ' would throw.
        If row.RowState = DataRowState.Detached And Not ds.Tables(tableName).Rows.Contains({row(doorIDColumnName), row(groupIDColumnName)}) Then ds.Tables(tableName).Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Rows.Remove detaches the row instead of marking it Deleted, so a later Save issues no
    ''' database delete for it.
    ''' </summary>
    Public Shared Sub RemoveRowFromMemory(door_ID As Guid, groupID As Guid)
        Dim row As DataRow = Find(door_ID, groupID)
        If row IsNot Nothing Then ds.Tables(tableName).Rows.Remove(row)

    End Sub

End Class
End Namespace
