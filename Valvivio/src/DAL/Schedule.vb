Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for Schedule rows, cached by TimeZone_ID in the shared dataset. The rows of a time zone are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class Schedule

    Private Shared tableName As String = "Schedule"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Public Shared Event ScheduleAdded(ByVal row As DataRow)
    Public Shared Event ScheduleDeleted(ByVal id As Guid, ByVal timeZoneID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowAdded
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [Schedule] WHERE TimeZone_ID = @TimeZone_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    ''' <summary>
    ''' Reads the time zone's rows from the server and merges them into the shared table. Does nothing
    ''' when the server cannot be reached. modifiedIDs is accepted for the callers' form; with
    ''' keepChanges, local edits are kept.
    ''' </summary>
    Public Shared Sub Populate(ByVal parentID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@TimeZone_ID").Value = parentID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) Equals(row("TimeZone_ID"), parentID), keepChanges, AddressOf OnRemoved)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "TimeZone_ID", parentID)
    End Function

    ''' <summary>Reloads the time zone's schedules; modifiedIDs names the ones changed here.</summary>
    Public Shared Function GetSchedules(ByVal parent As Global.Valvivio.TimeZone, ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid)) As IEnumerable(Of Global.Valvivio.Schedule)
        Populate(parent.ID, keepChanges, modifiedIDs)
        Return (From row As DataRow In table.Rows
               Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("TimeZone_ID"), parent.ID) AndAlso Not (Not IsDBNull(row("Deleted")) AndAlso CBool(row("Deleted")))
               Select New Global.Valvivio.Schedule(row, parent)).ToList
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

    Public Shared Sub RejectChanges(ByVal row As DataRow)
        If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then row.RejectChanges()
    End Sub

    ''' <summary>Schedules are kept and flagged Deleted rather than removed.</summary>
    Public Shared Sub MarkAsDeleted(ByVal row As DataRow)
        row("Deleted") = True
    End Sub

    Private Shared Sub OnRemoved(ByVal row As DataRow)
        RaiseEvent ScheduleDeleted(CType(row("ID"), Guid), CType(row("TimeZone_ID"), Guid))
    End Sub

    Private Shared Sub OnRowAdded(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent ScheduleAdded(e.Row)
    End Sub

End Class
End Namespace
