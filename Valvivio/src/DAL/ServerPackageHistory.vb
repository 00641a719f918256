Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Packages the comms services have finished with, kept in ServerPackageHistory. The rows of a
''' panel are cached in the shared dataset for its history list.
''' </summary>
Friend Class ServerPackageHistory

    Private Shared tableName As String = "ServerPackageHistory"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Public Shared Event PackageHistoryAdded(ByVal row As DataRow)
    Public Shared Event PackageHistoryDeleted(ByVal row As DataRow)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Deleted
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM ServerPackageHistory WHERE Panel_ID = @Panel_ID ORDER BY DateCreated DESC"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent PackageHistoryAdded(e.Row)
    End Sub

    Private Shared Sub Row_Deleted(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        RaiseEvent PackageHistoryDeleted(e.Row)
    End Sub

    ''' <summary>
    ''' Reloads the panel's history; rows gone from the server are deleted, new ones added and the
    ''' rest updated. Returns False when the server cannot be read.
    ''' </summary>
    Public Shared Function PanelPackagesHistoryPopulate(ByVal panelID As Guid) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return False
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return False
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows Where r.RowState = DataRowState.Unchanged AndAlso Equals(r("Panel_ID"), panelID)).ToArray
                If fetched.Rows.Find(row("ID")) Is Nothing Then
                    row.Delete()
                    row.AcceptChanges()
                End If
            Next
            table.Merge(fetched, False, MissingSchemaAction.Ignore)
        End SyncLock
        Return True
    End Function

    Public Shared Function GetPanelPackagesHistory(ByVal panelID As Guid) As IEnumerable(Of Global.Valvivio.PendingPackage)
        PanelPackagesHistoryPopulate(panelID)
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Panel_ID"), panelID)
                Order By CDate(row("DateCreated")) Descending
                Select New Global.Valvivio.PendingPackage(row)).ToList
    End Function

    ''' <summary>The finished package with this ID, read from the server; Nothing if there is none.</summary>
    Public Shared Function GetServerPackageHistory(ByVal id As Guid) As Global.Valvivio.PendingPackage
        If Not DatabaseState.CanConnect Then Return Nothing
        Dim found As New DataTable(tableName)
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter("SELECT * FROM ServerPackageHistory WHERE ID = @ID", conn)
                adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
                If Not OpenConnection(conn) Then Return Nothing
                adapter.Fill(found)
            End Using
        End Using
        If found.Rows.Count = 0 Then Return Nothing
        found.AcceptChanges()
        Return New Global.Valvivio.PendingPackage(found.Rows(0))
    End Function

End Class
End Namespace
