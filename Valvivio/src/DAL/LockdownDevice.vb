Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for LockdownDevice rows, cached by Lockdown_ID in the shared dataset. The rows of a lockdown are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class LockdownDevice

    Private Shared tableName As String = "LockdownDevice"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Public Shared Event LockdownDeviceAdded(ByVal row As DataRow)
    Public Shared Event LockdownDeviceRemoved(ByVal id As Guid, ByVal lockdownID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowAdded
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [LockdownDevice] WHERE Lockdown_ID = @Lockdown_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Lockdown_ID", DbDataType.UniqueIdentifier, 16, "Lockdown_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    ''' <summary>
    ''' Reads the lockdown's rows from the server and merges them into the shared table. Does nothing
    ''' when the server cannot be reached. modifiedIDs is accepted for the callers' form; with
    ''' keepChanges, local edits are kept.
    ''' </summary>
    Public Shared Sub Populate(ByVal parentID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Lockdown_ID").Value = parentID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) Equals(row("Lockdown_ID"), parentID), keepChanges, AddressOf OnRemoved)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Lockdown_ID", parentID)
    End Function

    Public Shared Function GetLockdownDevices(ByVal lockdownID As Guid, ByVal deviceType As LockdownDeviceType) As IEnumerable(Of Global.Valvivio.LockdownDevice)
        Populate(lockdownID)
        Return (From row As DataRow In table.Rows
               Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Lockdown_ID"), lockdownID) AndAlso CInt(row("DeviceType")) = CInt(deviceType)
               Select New Global.Valvivio.LockdownDevice(row)).ToList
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

    Public Shared Sub RejectChanges(ByVal id As Guid)
        Dim row As DataRow = table.Rows.Find(id)
        If row IsNot Nothing Then row.RejectChanges()
    End Sub

    Private Shared Sub OnRemoved(ByVal row As DataRow)
        RaiseEvent LockdownDeviceRemoved(CType(row("ID"), Guid), CType(row("Lockdown_ID"), Guid))
    End Sub

    Private Shared Sub OnRowAdded(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent LockdownDeviceAdded(e.Row)
    End Sub

End Class
End Namespace
