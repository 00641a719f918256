Imports System.Linq
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.Enums

Namespace DAL
    Friend Class JoinPresent3Groups

#Region "Declarations"
        Protected Shared tableName As String = "Present3Groups"
        Private Shared table As DataTable
        Protected Shared present3IDColumnName As String = "Present3_ID"
        Protected Shared groupIDColumnName As String = "Group_ID"
        Protected Shared groupTypeColumnName As String = "Type"
        ''' <summary>
        ''' Shared field initializers run before the Shared Sub New body, so the adapter exists
        ''' before the table schema is filled.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreatePresent3GroupsDataAdapter()
#End Region

#Region "Events"
        ''' <summary>
        ''' This event is fired when a group assignment is removed from the database
        ''' </summary>
        Friend Shared Event P3GroupAssignmentRemoved(p3ID As Guid, groupID As Guid, type As Integer)

        ''' <summary>
        ''' This event is fired when a group assignment is added to the database
        ''' </summary>
        Friend Shared Event P3GroupAssignmentAdded(p3ID As Guid, groupID As Guid, type As Integer)
#End Region

#Region "Constructors"
        ''' <summary>
        ''' If the schema cannot be filled here, the table stays without columns and Populate
        ''' retries.
        ''' </summary>
        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub
#End Region

#Region "Create Present3Groups DataAdapter"
        Private Shared Function CreatePresent3GroupsDataAdapter() As DbDataAdapter

            ' Create the DbDataAdapter
            Dim da As DbDataAdapter = Common.GetNewDataAdapter()

            ' Populate the SelectCommand
            Dim SelectCommand As DbCommand = Common.GetNewCommand()
            Dim InsertCommand As DbCommand = Common.GetNewCommand()
            Dim UpdateCommand As DbCommand = Common.GetNewCommand()
            Dim DeleteCommand As DbCommand = Common.GetNewCommand()

            ' Select command
            SelectCommand.CommandText = "SELECT * FROM Present3Groups " & _
                "WHERE Present3_ID = @Present3_ID AND Type = @Type"
            ' Only the select command gets its own connection. Every Populate call shares it,
            ' which is why Populate locks the command.
            SelectCommand.Connection = Common.GetNewConnection()
            SelectCommand.Parameters.Add(Common.CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            SelectCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            da.SelectCommand = SelectCommand

            ' Insert command
            InsertCommand.CommandText = "InsertPresent3Groups"
            InsertCommand.CommandType = CommandType.StoredProcedure
            InsertCommand.Parameters.Add(Common.CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(Common.CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            da.InsertCommand = InsertCommand

            ' Update command
            UpdateCommand.CommandText = "UpdatePresent3Groups"
            UpdateCommand.CommandType = CommandType.StoredProcedure
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The current values and, as Original_*, the values last loaded or accepted are both
            ' passed.
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Type", DbDataType.Int, 4, "Type", DataRowVersion.Original, False, ParameterDirection.Input))
            da.UpdateCommand = UpdateCommand

            ' Delete command
            DeleteCommand.CommandText = "DELETE FROM Present3Groups " & _
                "WHERE Present3_ID = @Original_Present3_ID AND Group_ID = @Original_Group_ID " & _
                "AND Type = @Original_Type"
            ' Binds the Original version because a Deleted row has no current values.
            DeleteCommand.Parameters.Add(Common.CreateParameter("@Original_Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            DeleteCommand.Parameters.Add(Common.CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            DeleteCommand.Parameters.Add(Common.CreateParameter("@Original_Type", DbDataType.Int, 4, "Type", DataRowVersion.Original, False, ParameterDirection.Input))
            da.DeleteCommand = DeleteCommand

            Return da
        End Function
#End Region

#Region "Populate"
        Public Shared Function GetPresent3Groups(present3 As Global.Valvivio.Present3, type As Integer) As IEnumerable(Of Global.Valvivio.Group)

            'Populate the local table with the group assignments from the database
            Populate(present3.ID, type, False, False)

            ' The schema could not be loaded, so there are no columns to filter on.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Global.Valvivio.Group)()
            End If

            Dim present3GroupRows = From dr As DataRow In Common.ds.Tables(tableName) _
                                          Where dr.RowState <> DataRowState.Deleted AndAlso _
                                          CType(dr("Present3_ID"), Guid) = present3.ID AndAlso _
                                          dr("Type") = type _
                                          Select dr

            ' Both queries are deferred: rows and groups are matched when the result is
            ' enumerated, not when it is returned, so later table changes show in it. The groups
            ' come from the Site three parents above the Present3.
            Return From gr As Global.Valvivio.Group In CType(present3.Parent.Parent.Parent, Global.Valvivio.Site).Groups _
                   Join joinRow As DataRow In present3GroupRows _
                   On gr.ID Equals joinRow("Group_ID") _
                   Select gr

        End Function

        ''' <summary>
        ''' Fetches the links for one Present3 and type, removes local rows the database no longer
        ''' has, then merges in the database rows. Removed events are raised before added events.
        ''' Returns quietly when the database cannot be reached.
        ''' </summary>
        Public Shared Sub Populate(p3ID As Guid, type As Integer, Optional keepChanges As Boolean = False, _
                                   Optional wasModified As Boolean = False)

            If Not DbExtensions.DatabaseState.CanConnect Then
                Exit Sub
            End If

            'This will make it so the table schema gets attempted to be filled again if it was not filled successfully when it was first created
            If table.Columns.Count = 0 Then
                ' The shared constructor may have failed to load the schema and left no columns.
                ' This retries it, because nothing can be fetched without columns.
                If Not Common.FillSchema(table) Then
                    Exit Sub
                End If
            End If

            Dim dt As DataTable = Common.ds.Tables(tableName).Clone
            ' The select command and its parameters are one shared instance. The lock stops
            ' another thread from changing the parameter values or the connection between setting
            ' them and Fill.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Present3_ID").Value = p3ID
                theAdapter.SelectCommand.Parameters("@Type").Value = type
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' From now on this and later calls return at the first check without querying,
                    ' until other code sets the flag again.
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(dt)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Get a list of the original versions of the rows in the local table
            Dim addedLocalRows As New List(Of DataRow)(table.Select(String.Format("Present3_ID = '{0}' AND Type = '{1}'", p3ID, type), Nothing, DataViewRowState.OriginalRows))

            'Get any rows that have been marked as deleted in the local table
            addedLocalRows.AddRange(table.Select(String.Format("Present3_ID = '{0}' AND Type = '{1}'", p3ID, type), Nothing, DataViewRowState.Deleted))

            ' Remove unchanged/modified rows in the database table that have been deleted from the sql table
            ' Note: .Net doesn't raise the RowDeleted/ing events in this fashion because there is nothing
            '       the data access layer can do with the information.
            '       Leaving out the raising of the event seems very reasonable. In our case though, it is actually
            '       significant. The application must be kept synchronized with the data in the database. Rows
            '       deleted in the data will not sync with the application without explicity raising this event.
            '       Synchronization with the database and application is not possible without this event because then
            '       the application has no knowledge of a row being deleted from the data.
            For Each diffRow As DataRow In addedLocalRows
                ' Deleted rows match both selects above, so one can be listed twice. Once its
                ' first entry has been removed the row is Detached and reading it would throw, so
                ' the second entry is skipped here.
                If diffRow.RowState <> DataRowState.Detached Then

                    'If the row being compared is a declaredly deleted or modified row we must use the original version of the 
                    'row to find the corresponding row in the database table.
                    Dim rowVer As DataRowVersion = If(diffRow.RowState = DataRowState.Deleted Or diffRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)

                    ' rowVer is Original for Deleted and Modified rows: a Deleted row has no
                    ' current version, and a Modified row's original values are what the database
                    ' still holds. dt can be searched by key because Clone copied the primary key.
                    If dt.Rows.Find(New Object() {diffRow("Present3_ID", rowVer), _
                                           diffRow("Group_ID", rowVer), _
                                           diffRow("Type", rowVer)}) Is Nothing And _
                    Not diffRow.RowState = DataRowState.Added Then   'Don't remove rows that have not been saved to the db yet.

                        'If we were asked to keep changes in certain situations and the situation has happened lets do that instead
                        If keepChanges And wasModified And diffRow.RowState = DataRowState.Unchanged Then
                            'Find the equivalent row in the real dataset and set it's state to added
                            Dim equivalentRow As DataRow = Common.ds.Tables(tableName).Rows.Find(New Object() {diffRow("Present3_ID", rowVer), _
                                                                                                        diffRow("Group_ID", rowVer), _
                                                                                                        diffRow("Type", rowVer)})

                            ' With keepChanges and wasModified, an unchanged local row missing
                            ' from the database is kept and marked Added, so a later save inserts
                            ' it again. It is not removed and no removed event is raised. SetAdded
                            ' throws for any state other than Unchanged.
                            If equivalentRow IsNot Nothing Then
                                equivalentRow.SetAdded()
                            End If

                            Continue For
                        End If


                        ' Raised before the removal, so handlers still find the row in the table.
                        RaiseEvent P3GroupAssignmentRemoved(diffRow(present3IDColumnName, rowVer), _
                                                            diffRow(groupIDColumnName, rowVer), _
                                                            CType(diffRow(groupTypeColumnName, rowVer), Integer))

                        ' Rows.Remove detaches the row rather than marking it Deleted, so no later
                        ' save sends a delete for a row the database no longer has.
                        SyncLock Common.ds.Tables(tableName)
                        Common.ds.Tables(tableName).Rows.Remove(diffRow)
                        End SyncLock
                    End If
                End If
            Next

            ' Find rows that should be added to the local table
            Dim addP3GroupRowsToTable As New List(Of DataRow)
            ' dt.Rows enumerates as Object, hence the casts below.
            For Each dtRow In dt.Rows
                Dim dtType As Integer = DirectCast(dtRow("Type"), Integer)
                Dim dtGroupID As Object = dtRow("Group_ID")
                ' A database row counts as new only when no local row, matched by its original
                ' values, has the same key. Rows deleted locally but still in the database
                ' therefore raise no added event.
                If addedLocalRows.FirstOrDefault(Function(localRow)
                                                     Dim localVer As DataRowVersion = If(localRow.RowState = DataRowState.Deleted Or localRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                     ' Rows removed in the loop above are Detached, and
                                                     ' reading their values would throw.
                                                     Return localRow.RowState <> DataRowState.Detached AndAlso _
                                                         (Object.Equals(localRow("Present3_ID", localVer), p3ID) And _
                                                          Object.Equals(localRow("Group_ID", localVer), dtGroupID) And _
                                                          DirectCast(localRow("Type", localVer), Integer) = dtType)
                                                 End Function) Is Nothing Then
                    addP3GroupRowsToTable.Add(CType(dtRow, DataRow))
                End If
            Next

            ' Merge the new data from the database
            SyncLock Common.ds.Tables(tableName)
                ' With preserveChanges False, database values replace local values for rows with
                ' the same key.
                Common.ds.Tables(tableName).Merge(dt, False, MissingSchemaAction.Ignore)
            End SyncLock

            'Raise the added event.
            For Each addedP3 In addP3GroupRowsToTable
                ' Raised only after the merge, so handlers can already find the new rows in the
                ' table.
                RaiseEvent P3GroupAssignmentAdded(addedP3(present3IDColumnName), _
                                                  addedP3(groupIDColumnName), _
                                                  addedP3(groupTypeColumnName))
            Next
        End Sub

#End Region

#Region "Create"
        ''' <summary>
        ''' Adds a new record to the local datatable.
        ''' </summary>
        ''' <param name="p3ID">The P3 ID</param>
        ''' <param name="groupID">The group ID</param>
        Public Shared Function Create(p3ID As Guid, groupID As Guid, groupType As Integer) As DataRow

            ' Check to see if the item is already in the list
            Dim r As DataRow = Find(p3ID, groupID, groupType)

            ' Only add the item if it is not already in the list
            If r Is Nothing Then
                ' Adding a second row with the same key would throw a constraint error, so an
                ' existing row is returned instead.
                r = Common.ds.Tables(tableName).NewRow
                r(present3IDColumnName) = p3ID
                r(groupIDColumnName) = groupID
                r(groupTypeColumnName) = groupType
                ' The row exists only locally until Save writes it.
                table.Rows.Add(r)
            End If

            Return r
        End Function
#End Region

#Region "Attach and detach"
        Public Shared Function Find(firstColumnID As Guid, secondColumnID As Guid, thirdColumnType As Integer) As DataRow
            ' The key values follow the primary key column order this class always uses: Present3
            ' ID, group ID, type. Returns Nothing when no row matches.
            Return Common.ds.Tables(tableName).Rows.Find(New Object() {firstColumnID, secondColumnID, thirdColumnType})
        End Function
#End Region

#Region "Delete"
        Public Shared Sub Delete(row As DataRow)
            Common.DeleteRow(row)
        End Sub
#End Region

#Region "Save"
        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub
#End Region

#Region "Clear old ranges from the database"
        'called after a create/edit P3. This method deletes old ranges.
        Public Shared Sub ClearOldRangeFromDatabase(p3id As Guid, type As Integer, transaction As DbTransaction)

            ' Without a database connection nothing is deleted and no error is raised.
            If Not DbExtensions.DatabaseState.CanConnect Then
                Exit Sub
            End If

            Dim oldEntriesCmd As DbCommand = transaction.Connection.CreateCommand

            ' Deletes straight in the database: the local table is not changed and no removed
            ' events are raised here.
            oldEntriesCmd.CommandText = "Delete From Present3Groups WHERE [Present3_ID] = @Present3_ID AND [Type] = @Type "
            oldEntriesCmd.Parameters.Add(Common.CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            oldEntriesCmd.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            oldEntriesCmd.Parameters("@Present3_ID").Value = p3id
            oldEntriesCmd.Parameters("@Type").Value = type
            ' A SqlClient command on a connection with an open local transaction must be given
            ' that transaction, or it fails to run. This also makes the delete roll back together
            ' with the rest.
            oldEntriesCmd.Transaction = transaction

            oldEntriesCmd.ExecuteNonQuery()
        End Sub
#End Region

#Region "Add"
        Public Shared Sub Add(row As DataRow)
            Common.AddRow(row, tableName)
        End Sub
#End Region

#Region "Accept Changes"
        Public Shared Sub AcceptChanges(rows As DataRow())
            Common.AcceptChanges(rows)
        End Sub
#End Region

    End Class

End Namespace
