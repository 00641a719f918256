Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' The open anti-passback transactions of a site (access denied by anti-passback, or granted with
''' an anti-passback violation), read from the Alarm table and cached in the shared dataset.
''' </summary>
Friend Class AntiPassbackAlarms

    Delegate Sub TransactionDeletedEventHandler(ByVal row As DataRow)
    Delegate Sub TransactionAddedEventHandler(ByVal row As DataRow)
    Public Shared Event TransactionDeleted As TransactionDeletedEventHandler
    Public Shared Event TransactionAdded As TransactionAddedEventHandler

    Private Shared tableName As String = "AntiPassbackAlarms"
    Private Shared table As DataTable

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName, "Alarm")
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
    End Sub

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Add
                If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent TransactionAdded(e.Row)
            Case DataRowAction.Delete
                RaiseEvent TransactionDeleted(e.Row)
        End Select
    End Sub

    ''' <summary>
    ''' Fetches the rows with the given select and parameters and merges them into the cached
    ''' table; cached rows of the same filter that the fetch no longer returns are deleted.
    ''' </summary>
    Private Shared Sub Fetch(ByVal sql As String, ByVal parameters As DbParameter(), ByVal ofFilter As Func(Of DataRow, Boolean), ByVal keepChanges As Boolean)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table, "Alarm") Then Exit Sub
        Dim fetched As DataTable = table.Clone
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter(sql, conn)
                For Each parameter As DbParameter In parameters
                    adapter.SelectCommand.Parameters.Add(parameter)
                Next
                If Not OpenConnection(conn) Then Exit Sub
                adapter.Fill(fetched)
            End Using
        End Using
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows Where r.RowState = DataRowState.Unchanged AndAlso ofFilter(r)).ToArray
                If fetched.Rows.Find(row("ID")) Is Nothing Then
                    row.Delete()
                    row.AcceptChanges()
                End If
            Next
            table.Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    Public Shared Sub AntiPassbackPopulate(ByVal siteID As Guid)
        Fetch("SELECT TOP 50 * FROM Alarm WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TransType IN (@Denied, @Violation) AND Status IN ('N', 'H') ORDER BY TransNumber DESC",
              {CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID),
               CreateParameterWithValue("@Denied", DbDataType.Int, CInt(DoorTransactions.AccessDeniedAntipassback)),
               CreateParameterWithValue("@Violation", DbDataType.Int, CInt(DoorTransactions.AccessGrantedwithAntipassbackViolation))},
              Function(row) Equals(row("Site_ID"), siteID), False)
    End Sub

    Public Shared Function GetAntiPassbackAlarms(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.Transaction)
        AntiPassbackPopulate(site.ID)
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), site.ID)
                Select New Global.Valvivio.Transaction(row)).ToList
    End Function

End Class
End Namespace
