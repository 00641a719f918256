Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for TransactionResponse rows, cached by Transaction_ID in the shared dataset. The rows of a transaction are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class TransactionResponse

    Private Shared tableName As String = "TransactionResponse"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised for rows that arrive from the server (added already accepted).</summary>
    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [TransactionResponse] WHERE Transaction_ID = @Transaction_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Transaction_ID", DbDataType.UniqueIdentifier, 16, "Transaction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent RowChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Reads the transaction's rows from the server and merges them into the shared table. Does nothing
    ''' when the server cannot be reached. modifiedIDs is accepted for the callers' form; with
    ''' keepChanges, local edits are kept.
    ''' </summary>
    Public Shared Sub Populate(ByVal parentID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Transaction_ID").Value = parentID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) Equals(row("Transaction_ID"), parentID), keepChanges, Nothing)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Transaction_ID", parentID)
    End Function

    Public Shared Function GetTransactionResponse(ByVal trans As Global.Valvivio.Transaction) As Global.Valvivio.TransactionResponse
        Populate(trans.ID)
        Dim row As DataRow = (From r As DataRow In table.Rows Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("Transaction_ID"), trans.ID)).FirstOrDefault
        Return If(row Is Nothing, Nothing, New Global.Valvivio.TransactionResponse(row, trans))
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

    ''' <summary>
    ''' Marks every open (new or on hold) alarm of the site completed, by the current principal.
    ''' Returns True when the update ran.
    ''' </summary>
    Public Shared Function ClearAllAlarms(ByVal siteID As Guid) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("UPDATE Alarm SET Status = 'C', OperatorDone = @OperatorDone, DateTimeDone = GETUTCDATE() WHERE Site_ID = @Site_ID AND Status IN ('N', 'H')", conn)
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                comm.Parameters.Add(CreateParameterWithValue("@OperatorDone", DbDataType.NVarChar, 50, Threading.Thread.CurrentPrincipal.Identity.Name))
                If Not OpenConnection(conn) Then Return False
                comm.ExecuteNonQuery()
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Searches the alarm table. alarmStatus is 0 new, 1 on hold, 2 completed, 3 any status within
    ''' the dates; alarmType is 0 all, 1 alarms (anything not record-only), 2 events (record-only).
    ''' Empty IDs, a deviceType of -1, an empty name and a zero transaction type leave that filter out.
    ''' </summary>
    Public Shared Function GetTransactions(ByVal alarmStatus As Integer, ByVal startTime As Date, ByVal endTime As Date, ByVal siteID As Guid, ByVal panelID As Guid, ByVal deviceType As DeviceType, ByVal deviceName As String, ByVal transactionType As TransactionType, ByVal alarmType As Integer) As List(Of Global.Valvivio.Transaction)
        Dim result As New List(Of Global.Valvivio.Transaction)
        If Not DatabaseState.CanConnect Then Return result
        Dim sql As New Text.StringBuilder("SELECT TOP 1000 * FROM Alarm WHERE 1 = 1")
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter("", conn)
                Dim parameters As DbParameterCollection = adapter.SelectCommand.Parameters
                Select Case alarmStatus
                    Case 0 : sql.Append(" AND Status = 'N'")
                    Case 1 : sql.Append(" AND Status = 'H'")
                    Case 2 : sql.Append(" AND Status = 'C'")
                End Select
                If startTime <> Nothing Then
                    sql.Append(" AND [DateTime] >= @StartTime")
                    parameters.Add(CreateParameterWithValue("@StartTime", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startTime)))
                End If
                If endTime <> Nothing Then
                    sql.Append(" AND [DateTime] <= @EndTime")
                    parameters.Add(CreateParameterWithValue("@EndTime", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endTime)))
                End If
                If siteID <> Guid.Empty Then
                    sql.Append(" AND Site_ID = @Site_ID")
                    parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                End If
                If panelID <> Guid.Empty Then
                    sql.Append(" AND Panel_ID = @Panel_ID")
                    parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, panelID))
                End If
                If deviceType <> Enums.DeviceType.None Then
                    sql.Append(" AND DeviceType = @DeviceType")
                    parameters.Add(CreateParameterWithValue("@DeviceType", DbDataType.Int, CInt(deviceType)))
                End If
                If Not String.IsNullOrEmpty(deviceName) Then
                    sql.Append(" AND Location LIKE @Location")
                    parameters.Add(CreateParameterWithValue("@Location", DbDataType.NVarChar, "%" & deviceName & "%"))
                End If
                If CInt(transactionType) <> 0 Then
                    sql.Append(" AND TransType = @TransType")
                    parameters.Add(CreateParameterWithValue("@TransType", DbDataType.Int, CInt(transactionType)))
                End If
                Select Case alarmType
                    Case 1 : sql.Append(" AND Status <> 'R'")
                    Case 2 : sql.Append(" AND Status = 'R'")
                End Select
                sql.Append(" ORDER BY [DateTime] DESC")
                adapter.SelectCommand.CommandText = sql.ToString
                Dim found As New DataTable
                If Not OpenConnection(conn) Then Return result
                adapter.Fill(found)
                For Each row As DataRow In found.Rows
                    result.Add(New Global.Valvivio.Transaction(row))
                Next
            End Using
        End Using
        Return result
    End Function

End Class
End Namespace
