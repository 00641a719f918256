Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Panel memory that the comms services read back for a principal (MemoryViewer: ID, Principal_ID,
''' MemoryLocation, MemoryData), cached in the shared dataset.
''' </summary>
Friend Class MemoryView

    Private Shared tableName As String = "MemoryViewer"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Public Shared Event RowAdded(ByVal row As DataRow)
    Public Shared Event RowDeleted(ByVal row As DataRow)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Deleted
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM MemoryViewer WHERE Principal_ID = @Principal_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Principal_ID", DbDataType.UniqueIdentifier, 16, "Principal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add Then RaiseEvent RowAdded(e.Row)
    End Sub

    Private Shared Sub Row_Deleted(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        RaiseEvent RowDeleted(e.Row)
    End Sub

    ''' <summary>Reloads the principal's rows: rows gone from the server are deleted, new ones added.</summary>
    Public Shared Sub MemoryViewerPopulate(ByVal principalID As Guid, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Principal_ID").Value = principalID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows Where r.RowState = DataRowState.Unchanged AndAlso Equals(r("Principal_ID"), principalID)).ToArray
                If fetched.Rows.Find(row("ID")) Is Nothing Then
                    row.Delete()
                    row.AcceptChanges()
                End If
            Next
            table.Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    Public Shared Function GetMemoryView(ByVal principalID As Guid) As IEnumerable(Of Global.Valvivio.MemoryView)
        MemoryViewerPopulate(principalID)
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Principal_ID"), principalID)
                Select New Global.Valvivio.MemoryView(row)).ToList
    End Function

    ''' <summary>Deletes the principal's rows on the server and from the cache.</summary>
    Public Shared Sub RemoveAll(ByVal principalID As Guid)
        If DatabaseState.CanConnect Then
            Using conn As DbConnection = GetNewConnection()
                Using comm As DbCommand = GetNewCommand("DELETE FROM MemoryViewer WHERE Principal_ID = @Principal_ID", conn)
                    comm.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
                    If OpenConnection(conn) Then comm.ExecuteNonQuery()
                End Using
            End Using
        End If
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("Principal_ID"), principalID)).ToArray
                row.Delete()
                row.AcceptChanges()
            Next
        End SyncLock
    End Sub

End Class
End Namespace
