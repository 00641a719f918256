Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for the Group table. A site's groups are the ones SiteGroups links to it
''' (see JoinSiteGroups); they are read with one parameterized select and cached in the shared
''' dataset. Writes are built from the Group table's schema on the first save.
''' </summary>
Friend Class Group

    Private Shared tableName As String = "Group"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateGroupDataAdapter()
    Private Shared writeAdapter As DbDataAdapter = CreateWriteAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateGroupDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT [Group].* FROM [Group] INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID WHERE SiteGroups.Site_ID = @Site_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    ''' <summary>Its select names the one table, so the write commands can be built from it.</summary>
    Private Shared Function CreateWriteAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [Group] WHERE ID = @ID"
        selectCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    ''' <summary>
    ''' Reads the site's groups from the server and merges the ones newer than the cache.
    ''' keepChanges keeps local edits; modifiedIDs is accepted for the callers' form.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) False, keepChanges, Nothing)
    End Sub

    ''' <summary>The newest row version among the cached groups that SiteGroups links to the site.</summary>
    Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
        If Not ds.Tables.Contains("SiteGroups") OrElse ds.Tables("SiteGroups").Columns.Count = 0 Then Return -1
        Dim groupIDs As New HashSet(Of Object)(From link As DataRow In ds.Tables("SiteGroups").Rows
                                               Where link.RowState <> DataRowState.Deleted AndAlso Equals(link("Site_ID"), siteID)
                                               Select link("Group_ID"))
        Return Common.GetMaxRowVersion(tableName, Function(row) row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(row("RowVersion", DataRowVersion.Original)) AndAlso groupIDs.Contains(row("ID", DataRowVersion.Original)))
    End Function

    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return table.Rows.Find(id)
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Save(New DataRow() {row}, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        SyncLock writeAdapter
            BuildWriteCommands(writeAdapter, transaction)
            Common.Save(rows, writeAdapter, transaction)
        End SyncLock
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Creates a new site's groups in the caller's transaction: numbers 1 to maxGroups, each named
    ''' namePrefix and its number, active, and linked to the site through SiteGroups.
    ''' </summary>
    Public Shared Sub CreateGroups(ByVal transaction As DbTransaction, ByVal siteID As Guid, ByVal principalID As Guid, ByVal namePrefix As String, ByVal maxGroups As Integer)
        Using command As DbCommand = GetNewCommand("INSERT INTO [Group] (ID, Number, Name, Active) VALUES (@ID, @Number, @Name, 1); EXEC InsertSiteGroups @Site_ID = @Site_ID, @Group_ID = @ID", transaction.Connection)
            command.Transaction = transaction
            command.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16))
            command.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4))
            command.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 255))
            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
            For number As Integer = 1 To maxGroups
                command.Parameters("@ID").Value = Guid.NewGuid
                command.Parameters("@Number").Value = number
                command.Parameters("@Name").Value = namePrefix & number
                command.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>The door and elevator access levels that name the group, one table each.</summary>
    Public Shared Function GetGroupAccessLevels(ByVal groupID As Guid) As DataSet
        Dim result As New DataSet
        If Not DatabaseState.CanConnect Then Return result
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return result
            For Each accessTable As String In {"DoorGroupAccessLevel", "ElevatorGroupAccessLevel"}
                Using adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM [{0}] WHERE Group_ID = @Group_ID", accessTable), conn)
                    adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, groupID))
                    adapter.Fill(result, accessTable)
                End Using
            Next
        End Using
        Return result
    End Function

End Class
End Namespace
