' Keeps an in-memory table of links between a credential, a site and a group in step with the
' CredentialSiteGroups database table, and saves local changes back. Populate is the central path:
' it reads the database rows for one credential and site into a scratch copy, compares them with
' the shared table in ds, and removes, re-marks or merges rows. It then raises the shared events
' so listeners learn which links disappeared or appeared. A single shared adapter carries the
' select, insert, update and delete commands; callers lock on it while setting its select
' parameters and filling. Other helpers run one-off queries on their own connections or on a
' caller's transaction.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text

Namespace DAL
Friend Class JoinCredentialSiteGroups

    ''' <summary>
    ''' Raised by Populate for each local link that no longer exists in the database. Arguments come
    ''' in group, site, credential order, which differs from the order used by Find and Create.
    ''' </summary>
    Public Shared Event CredentialSiteGroupDeleted(GroupID As Guid, SiteID As Guid, CredentialID As Guid)
    ''' <summary>
    ''' Raised by Populate after the merge, once per database row with no matching local row. The
    ''' row passed belongs to Populate's scratch table, not to the shared table in ds.
    ''' </summary>
    Public Shared Event CredentialSiteGroupAdded(row As DataRow)

    Protected Shared tableName As String = "CredentialSiteGroups"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared by every caller, so its select parameters are set under SyncLock before each Fill.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateCredentialSiteGroupsDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub
    ''' <summary>
    ''' Builds the adapter used by Populate and Save. Each parameter names a source column and a row
    ''' version, so the adapter fills values from whichever row it is processing.
    ''' </summary>
    Private Shared Function CreateCredentialSiteGroupsDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter
        Dim cmdSelect As DbCommand
        Dim cmdInsert As DbCommand
        Dim cmdUpdate As DbCommand
        Dim cmdDelete As DbCommand

        adapter = GetNewDataAdapter()

        cmdSelect = GetNewCommand()
        cmdInsert = GetNewCommand()
        cmdUpdate = GetNewCommand()
        cmdDelete = GetNewCommand()

        ' 
        ' cmdSelect
        ' 
        cmdSelect.CommandText = "SELECT * FROM CredentialSiteGroups WHERE Site_ID = @Site_ID AND Credential_ID = @Credential_ID"
        ' Only the select command gets a connection here, and Populate opens and closes that
        ' connection itself.
        cmdSelect.Connection = GetNewConnection()
        cmdSelect.Parameters.Add(
            CreateParameter("@Site_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Site_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))
        cmdSelect.Parameters.Add(
            CreateParameter("@Credential_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Credential_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))

        ' 
        ' adapter
        ' 
        adapter.SelectCommand = cmdSelect

        ' 
        ' cmdInsert
        ' 
        cmdInsert.CommandText = "InsertCredentialSiteGroups"
        cmdInsert.CommandType = CommandType.StoredProcedure
        cmdInsert.Parameters.Add(
            CreateParameter("@Credential_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Credential_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))
        cmdInsert.Parameters.Add(
            CreateParameter("@Site_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Site_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))
        cmdInsert.Parameters.Add(
            CreateParameter("@Group_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Group_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))

        ' 
        ' adapter
        ' 
        adapter.InsertCommand = cmdInsert

        ' 
        ' cmdUpdate
        ' 
        cmdUpdate.CommandText = "UpdateCredentialSiteGroups"
        cmdUpdate.CommandType = CommandType.StoredProcedure
        cmdUpdate.Parameters.Add(
            CreateParameter("@Credential_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Credential_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))
        cmdUpdate.Parameters.Add(
            CreateParameter("@Site_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Site_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))
        cmdUpdate.Parameters.Add(
            CreateParameter("@Group_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Group_ID",
                            DataRowVersion.Current,
                            False,
                            ParameterDirection.Input))
        ' The Original_ parameters carry the key values as they were when loaded, alongside the
        ' current ones. This lets the update procedure find the row by its old key even when the
        ' key columns have been edited.
        cmdUpdate.Parameters.Add(
            CreateParameter("@Original_Credential_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Credential_ID",
                            DataRowVersion.Original,
                            False,
                            ParameterDirection.Input))
        cmdUpdate.Parameters.Add(
            CreateParameter("@Original_Site_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Site_ID",
                            DataRowVersion.Original,
                            False,
                            ParameterDirection.Input))
        cmdUpdate.Parameters.Add(
            CreateParameter("@Original_Group_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Group_ID",
                            DataRowVersion.Original,
                            False,
                            ParameterDirection.Input))

        ' 
        ' adapter
        ' 
        adapter.UpdateCommand = cmdUpdate

        ' 
        ' cmdDelete
        ' 
        cmdDelete.CommandText = "DELETE FROM CredentialSiteGroups WHERE " &
                                " Credential_ID = @Original_Credential_ID" &
                                " AND Site_ID = @Original_Site_ID" &
                                " AND Group_ID = @Original_Group_ID"
        ' A deleted row only exposes Original values, so every delete parameter reads
        ' DataRowVersion.Original.
        cmdDelete.Parameters.Add(
            CreateParameter("@Original_Credential_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Credential_ID",
                            DataRowVersion.Original,
                            False,
                            ParameterDirection.Input))
        cmdDelete.Parameters.Add(
            CreateParameter("@Original_Site_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16,
                            "Site_ID",
                            DataRowVersion.Original,
                            False,
                            ParameterDirection.Input))
        cmdDelete.Parameters.Add(
            CreateParameter("@Original_Group_ID",
                            Valvivio.Enums.DbDataType.UniqueIdentifier,
                            16, "Group_ID",
                            DataRowVersion.Original,
                            False,
                            ParameterDirection.Input))

        ' 
        ' adapter
        ' 
        adapter.DeleteCommand = cmdDelete

        Return adapter
    End Function
    ''' <summary>
    ''' keepChanges and wasmodified only matter together. When both are True, an unchanged local row
    ''' missing from the database is marked Added so a later save inserts it again. Otherwise such a
    ''' row is removed and reported through CredentialSiteGroupDeleted.
    ''' </summary>
    Friend Shared Sub Populate(credentialID As Guid, siteID As Guid, Optional keepChanges As Boolean = False, Optional wasmodified As Boolean = False)
        If DatabaseState.CanConnect = False Then
            Return
        End If
        ' theAdapter.selectcommand has a parameter for the credential_id and site_Id already created, we just need to set it.
        ' Populate the data table from the database
        If table.Columns.Count = 0 Then
            ' Without columns the schema is read first, and Populate gives up if that cannot be
            ' done.
            If FillSchema(table) = False Then Exit Sub
        End If
        ' Clone copies structure but not rows, including the three-column key that the Rows.Find
        ' calls below rely on.
        Dim tempTable = ds.Tables(tableName).Clone()

        ' Both fills happen under the adapter lock so another thread cannot change the two select
        ' parameters between setting them and filling.
        SyncLock (theAdapter)
            theAdapter.SelectCommand.Parameters("@Credential_ID").Value = credentialID
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            theAdapter.Fill(tempTable)
        End SyncLock

        SyncLock (theAdapter)
            theAdapter.SelectCommand.Parameters("@Credential_ID").Value = credentialID
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            Try
                ' A SqlException on open is logged and sets CanConnect to False, so later Populate
                ' calls return at once.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As SqlException
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' Fill the data table. The SqlDataAdapter will open the connection if it is not open,
            ' then close the connection after the fill operation is complete.
            Try
                theAdapter.Fill(tempTable)
            Finally
                ' Because the connection was opened explicitly, Fill leaves it open, so the
                ' Finally block closes it even if Fill throws.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        ' Rows are gathered into a list before the loop because the loop removes rows from the
        ' table, which cannot be done while enumerating Select results. Original and deleted rows
        ' are matched on their original key values.
        Dim currentRelatedRows As New List(Of DataRow)(ds.Tables(tableName).Select($"Credential_ID = '{credentialID}' AND Site_ID = '{siteID}'", Nothing, DataViewRowState.OriginalRows)) 'copies the reference to rows into a list, allows modification.
        currentRelatedRows.AddRange(ds.Tables(tableName).Select($"Credential_ID = '{credentialID}' AND Site_ID = '{siteID}'", Nothing, DataViewRowState.Deleted))
        'Delete or convert to added items in the table only held in memory 
        For Each row In currentRelatedRows
            ' A row removed earlier in this loop becomes Detached, so this check skips it if it is
            ' met again.
            If row.RowState <> DataRowState.Detached Then
                ' Deleted rows have no Current version, and a modified row's key may have changed.
                ' Both are therefore compared by the key they had when loaded.
                Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                ' A local row survives only if the database still has its exact credential, site
                ' and group triple. For example, with groups A and B held locally and only A in
                ' the database, B is handled here.
                If (tempTable.Rows.Find(New Object() {row("Credential_ID", version), row("Site_ID", version), row("Group_ID", version)}) Is Nothing) And row.RowState <> DataRowState.Added Then
                    If keepChanges And wasmodified And row.RowState = DataRowState.Unchanged Then
                        Dim oldRow = ds.Tables(tableName).Rows.Find(New Object() {row("Credential_ID", version), row("Site_ID", version), row("Group_ID", version)})
                        If oldRow IsNot Nothing Then
                            ' The row's values stay as they are. SetAdded changes only its state,
                            ' so the insert command sends it on the next save.
                            oldRow.SetAdded()
                        End If
                    Else
                        ' The event is raised before the row is removed, so handlers still see it
                        ' in the table.
                        RaiseEvent CredentialSiteGroupDeleted(row("Group_ID", version), row("Site_ID", version), row("Credential_ID", version))
                        SyncLock (ds.Tables(tableName))
                        ' Remove discards the row outright rather than marking it deleted, so no
                        ' DELETE is sent for it on save.
                        ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                End If
            End If
        Next
        ' A database row counts as new when no surviving local row, excluding Added ones, has the
        ' same credential, site and group. Its event is held back until after the merge.
        Dim addedGroups As New List(Of DataRow)
        For Each row In tempTable.Rows
            Dim group_ID = row("Group_ID")
            Dim findrow = currentRelatedRows.FirstOrDefault(Function(x)
                                                                Dim version = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                                                                Return x.RowState <> DataRowState.Detached AndAlso
                                                                       x.RowState <> DataRowState.Added AndAlso
                                                                       (Object.Equals(x("Credential_ID", version), credentialID) And
                                                                       Object.Equals(x("Site_ID", version), siteID) And
                                                                       Object.Equals(x("Group_ID", version), group_ID))
                                                            End Function)
            If findrow Is Nothing Then addedGroups.Add(row)
        Next
        SyncLock (ds.Tables(tableName))
            ' 
            ' Merge the fresh data with the existing data in the table
            ' 
            ds.Tables(tableName).BeginLoadData()
            ' With preserveChanges False, incoming values replace the values of local rows that
            ' share the key. Rows not yet present are appended. BeginLoadData and EndLoadData
            ' suspend notifications and constraint checks while this happens.
            ds.Tables(tableName).Merge(tempTable, False, MissingSchemaAction.Ignore)
            ds.Tables(tableName).EndLoadData()
        End SyncLock
        For Each row In addedGroups
            RaiseEvent CredentialSiteGroupAdded(row)
        Next
    End Sub
    ''' <summary>
    ''' Refreshes the pair from the database first. Rows whose Group_ID is not among site.Groups are
    ''' dropped by the join. The query is deferred, so it reads the table when the result is
    ''' enumerated, not when this returns.
    ''' </summary>
    Public Shared Function GetCredentialSiteGroups(credentialID As Guid, site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.Group)
        Populate(credentialID, site.ID)

        Dim joinedGroups =
            From row In ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted)
            Join group In site.Groups On row.Item("Group_ID") Equals group.ID
            Where (row.RowState <> DataRowState.Deleted AndAlso
                (row.Item("Credential_ID") = credentialID And
                row.Item("Site_ID") = site.ID))

        Return joinedGroups.Select(Function(joined) joined.group)
    End Function
    ''' <summary>
    ''' Returns the existing row for the same triple instead of adding a duplicate. A new row enters
    ''' the table in the Added state and is only written by Save.
    ''' </summary>
    Public Shared Function Create(credentialID As Guid, siteID As Guid, groupID As Guid) As DataRow
        Dim row = ds.Tables(tableName).Rows.Find(New Object() {credentialID, siteID, groupID})
        If row Is Nothing Then
            row = ds.Tables(tableName).NewRow

            row.Item("Credential_ID") = credentialID
            row.Item("Site_ID") = siteID
            row.Item("Group_ID") = groupID

            ds.Tables(tableName).Rows.Add(row)
        End If
        Return row
    End Function
    ''' <summary>
    ''' The key array must be in credential, site, group order to match the table's primary key.
    ''' </summary>
    Public Shared Function Find(credentialID As Guid, siteID As Guid, groupID As Guid) As DataRow
        Find = ds.Tables(tableName).Rows.Find(New Object() {credentialID, siteID, groupID})
    End Function
    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        ' Runs through the shared adapter, so inserts and updates go through the stored procedures
        ' and deletes use the original key values.
        Common.Save(row, theAdapter, transaction)
    End Sub
    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub
    ''' <summary>
    ''' Copies every column into a new row that is never attached, then removes the original
    ''' outright so no delete is queued for it. Returns the detached copy, or Nothing when the
    ''' triple is not in the table.
    ''' </summary>
    Public Shared Function CredModifiedDeleted(credentialID As Guid, siteID As Guid, groupID As Guid)
        Dim row = Find(credentialID, siteID, groupID)
        If row IsNot Nothing Then
            Dim newRow = ds.Tables(tableName).NewRow()
            For Each column In ds.Tables(tableName).Columns
                newRow(column) = row(column)
            Next
            ds.Tables(tableName).Rows.Remove(row)
            Return newRow
        End If
        Return Nothing
    End Function
    Friend Shared Function GetMaxRowVersion()
        Return Common.GetMaxRowVersion(tableName)
    End Function
    Public Shared Sub DeleteAssignedGroupsNotInMemory(transaction As DbTransaction, credentialID As Guid, siteID As Guid)
        ' Clears every database link for the credential and site inside the caller's transaction,
        ' whatever the group. The in-memory table is not touched.
        Using delcmd = GetNewCommand("DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID", transaction.Connection)
            delcmd.Parameters.Add(CreateParameterWithValue("@Credential_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, credentialID))
            delcmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, siteID))
            delcmd.Transaction = transaction
            delcmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Returns False both when no pair is over the limit and when the database cannot be reached or
    ''' the query fails; a failure also sets CanConnect to False.
    ''' </summary>
    Public Shared Function AnyCredentialHasOver30Groups() As Boolean
        If DatabaseState.CanConnect = False Then Return False

        Dim hasOver30 As Boolean = False

        Using connection = GetNewConnection()
            Using command = connection.CreateCommand
                ' The inner query counts groups per credential and site pair, and the outer query
                ' counts pairs above 30. For example, pairs holding 31 and 12 groups give Found =
                ' 1, so the result is True.
                command.CommandText = "SELECT Count(GroupCount) AS Found " &
                                      "FROM (SELECT Credential_ID, Site_ID, COUNT(*) AS GroupCount " &
                                            "FROM CredentialSiteGroups WITH (NOLOCK) " &
                                            "GROUP BY Credential_ID, Site_ID) AS Counts " &
                                            "WHERE GroupCount > 30"
                Try
                    connection.Open()
                    Using reader = command.ExecuteReader
                        If reader.HasRows Then
                            reader.Read()
                            If reader.Item("Found") > 0 Then hasOver30 = True
                        End If
                    End Using
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                End Try
            End Using
        End Using

        Return hasOver30

    End Function
    ''' <summary>
    ''' Looks up links and group details for many credentials in one batch. Each ID in
    ''' credentialRecords is inserted into a session temporary table, which is joined and then
    ''' dropped. The columns from [Group] are renamed where they would otherwise clash, as
    ''' Group_Name and Group_Deleted.
    ''' </summary>
    Public Shared Function GetCredentialSiteGroups(credentialRecords As DataTable) As DataTable
        Dim targetTable As DataTable = Nothing
        Dim filter As StringBuilder = New StringBuilder
        filter.AppendLine("Create Table #credentials(id uniqueidentifier not null ); ")
        For Each row In credentialRecords.Rows
            ' Single quotes are doubled before each value is placed inside a quoted SQL literal.
            ' Two input rows produce two Insert lines after the Create Table line.
            filter.AppendLine($"Insert Into #credentials (id) Values('{row("ID").ToString.Replace("'", "''")}'); ")
        Next

        Using connection = GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
            End Try

            ' The table is created before filling, so a caller gets an empty table rather than
            ' Nothing when the fill fails or there are no credentials.
            targetTable = New DataTable("CredentialSiteGroups")
            Using dataadapater = GetNewDataAdapter($"{filter.ToString}
                                                    SELECT [CredentialSiteGroups].[Credential_ID]
                                                          ,[CredentialSiteGroups].[Site_ID]
                                                          ,[CredentialSiteGroups].[Group_ID], 
                                                          [Group].[Number]
                                                          ,[Group].[Name] as Group_Name
                                                          ,[Group].[IsVisitor]
                                                          ,[Group].[Active]
                                                          ,[Group].[IsEPlex]
                                                          ,[Group].[IntrusionUserNumber]
                                                          ,[Group].[Deleted] As Group_Deleted
                                                           FROM [CredentialSiteGroups] 
                                                    JOIN #credentials On [CredentialSiteGroups].Credential_ID = #credentials.ID
                                                    JOIN [Group] On [CredentialSiteGroups].Group_ID = [Group].ID;

                                                    Drop Table #credentials;", connection)
                Try
                    ' Fill errors are logged and not rethrown; unlike the open failure above, they
                    ' do not change CanConnect.
                    dataadapater.Fill(targetTable)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                End Try
            End Using

        End Using
        Return targetTable
    End Function
End Class
End Namespace
