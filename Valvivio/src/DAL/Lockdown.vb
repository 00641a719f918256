Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for the Lockdown table. All lockdowns are read with one select and cached
''' in the shared dataset; writes are built from the table's schema on the first save.
''' </summary>
Friend Class Lockdown

    Private Shared tableName As String = "Lockdown"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateLockdownDataAdapter()

    Public Shared Event LockdownAdded(ByVal row As DataRow, ByVal e As EventArgs)
    Public Shared Event LockdownRemoved(ByVal id As Guid, ByVal e As EventArgs)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

    Private Shared Function CreateLockdownDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM Lockdown"
        selectCommand.Connection = GetNewConnection()
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent LockdownAdded(e.Row, EventArgs.Empty)
    End Sub

    Private Shared Sub OnRemoved(ByVal row As DataRow)
        RaiseEvent LockdownRemoved(CType(row("ID"), Guid), EventArgs.Empty)
    End Sub

    ''' <summary>Reads every lockdown and merges the ones newer than the cache; keepChanges keeps local edits.</summary>
    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) True, keepChanges, AddressOf OnRemoved)
    End Sub

    Public Shared Function GetLockdowns() As IEnumerable(Of Global.Valvivio.Lockdown)
        Populate()
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted
                Select New Global.Valvivio.Lockdown(row)).ToList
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
        SyncLock theAdapter
            BuildWriteCommands(theAdapter, transaction)
            Common.Save(row, theAdapter, transaction)
        End SyncLock
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

End Class
End Namespace
