Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for DoorGroup rows, cached by Site_ID in the shared dataset. The rows of a site are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class DoorGroup

    Private Shared tableName As String = "DoorGroup"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised for rows that arrive from the server (added already accepted).</summary>
    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)
    ''' <summary>Raised with a copy of a row changed here that the server no longer returns.</summary>
    Public Shared Event RemovedFromDatabase(ByVal row As DataRow)
    Public Shared Event DoorGroupDeleted(ByVal id As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [DoorGroup] WHERE Site_ID = @Site_ID AND Deleted = 0"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent RowChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Reads the site's rows from the server and merges them into the shared table. Does nothing
    ''' when the server cannot be reached. modifiedIDs is accepted for the callers' form; with
    ''' keepChanges, local edits are kept.
    ''' </summary>
    Public Shared Sub Populate(ByVal parentID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = parentID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) Equals(row("Site_ID"), parentID), keepChanges, AddressOf OnRemoved)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Site_ID", parentID)
    End Function

    Public Shared Function GetDoorGroups(ByVal parent As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.DoorGroup)
        Populate(parent.ID)
        Return (From row As DataRow In table.Rows
               Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), parent.ID)
               Select New Global.Valvivio.DoorGroup(row, parent)).ToList
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Save(New DataRow() {row}, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        SyncLock theAdapter
            BuildWriteCommands(theAdapter, transaction)
            Common.Save(rows, theAdapter, transaction)
        End SyncLock
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Sub RejectChanges(ByVal row As DataRow)
        If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then row.RejectChanges()
    End Sub

    Public Shared Function GetDoorGroupName(ByVal id As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return String.Empty
            Return GetName(id, conn)
        End Using
    End Function

    ''' <summary>The caller owns the connection and passes it open.</summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Using comm As DbCommand = GetNewCommand("SELECT Name FROM [DoorGroup] WHERE ID = @ID", connection)
            comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
            Dim name As Object = comm.ExecuteScalar
            Return If(name Is Nothing OrElse IsDBNull(name), String.Empty, CStr(name))
        End Using
    End Function

    Private Shared Sub OnRemoved(ByVal row As DataRow)
        If row.RowState = DataRowState.Modified Then
            Dim copy As DataRow = table.NewRow
            copy.ItemArray = row.ItemArray
            RaiseEvent RemovedFromDatabase(copy)
        End If
        RaiseEvent DoorGroupDeleted(CType(row("ID"), Guid))
    End Sub

    ''' <summary>Reloads one door group from the server into the shared table.</summary>
    Public Shared Sub Refresh(ByVal id As Guid, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter("SELECT * FROM DoorGroup WHERE ID = @ID AND Deleted = 0", conn)
                adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
                If Not OpenConnection(conn) Then Exit Sub
                adapter.Fill(fetched)
            End Using
        End Using
        MergeFetchedRows(table, fetched, Function(row) Equals(row("ID"), id), keepChanges, AddressOf OnRemoved)
    End Sub

    ''' <summary>True when a door of the group that is not deleted is still assigned to a gateway.</summary>
    Public Shared Function HasDoorsAssignedToGateway(ByVal doorGroup As Global.Valvivio.DoorGroup) As Boolean
        Return Count("SELECT COUNT(*) FROM EPlexDoor WHERE DoorGroup_ID = @ID AND Gateway_ID IS NOT NULL AND Deleted = 0", doorGroup.ID) > 0
    End Function

    ''' <summary>True when any door group that is not deleted exists.</summary>
    Public Shared Function HasDoorGroups() As Boolean
        Return Count("SELECT COUNT(*) FROM DoorGroup WHERE Deleted = 0 AND ID <> @ID", Guid.Empty) > 0
    End Function

    Private Shared Function Count(ByVal sql As String, ByVal id As Guid) As Integer
        If Not DatabaseState.CanConnect Then Return 0
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand(sql, conn)
                comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
                If Not OpenConnection(conn) Then Return 0
                Return CInt(comm.ExecuteScalar)
            End Using
        End Using
    End Function

End Class
End Namespace
