Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for IOCB rows, cached by Panel_ID in the shared dataset. The rows of a panel are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class IOCB

    Private Shared tableName As String = "IOCB"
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
        selectCommand.CommandText = "SELECT * FROM [IOCB] WHERE Panel_ID = @Panel_ID AND [Type] = @Type"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent RowChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Reads the panel's rows from the server and merges them into the shared table. Does nothing
    ''' when the server cannot be reached. modifiedIDs is accepted for the callers' form; with
    ''' keepChanges, local edits are kept.
    ''' </summary>
    Public Shared Sub Populate(ByVal parentID As Guid, ByVal type As Integer, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = parentID
            theAdapter.SelectCommand.Parameters("@Type").Value = type
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) Equals(row("Panel_ID"), parentID) AndAlso Equals(CInt(row("Type")), type), keepChanges, Nothing)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid, ByVal type As Integer) As Long
        Return Common.GetMaxRowVersion(tableName, Function(row) row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(row("RowVersion", DataRowVersion.Original)) AndAlso Equals(row("Panel_ID", DataRowVersion.Original), parentID) AndAlso Equals(CInt(row("Type", DataRowVersion.Original)), type))
    End Function

    Public Shared Function GetIOCBs(ByVal parent As Global.Valvivio.Panel, ByVal type As IOCBType) As IEnumerable(Of Global.Valvivio.IOCB)
        Populate(parent.ID, CInt(type))
        Return (From row As DataRow In table.Rows
               Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Panel_ID"), parent.ID) AndAlso Equals(CInt(row("Type")), CInt(type))
               Select item = New Global.Valvivio.IOCB(row, CType(parent, Global.Valvivio.ACU))
               Order By item.Number).ToList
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

    Public Shared Function GetIOCBName(ByVal id As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return String.Empty
            Return GetName(id, conn)
        End Using
    End Function

    ''' <summary>The caller owns the connection and passes it open.</summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Using comm As DbCommand = GetNewCommand("SELECT Name FROM [IOCB] WHERE ID = @ID", connection)
            comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
            Dim name As Object = comm.ExecuteScalar
            Return If(name Is Nothing OrElse IsDBNull(name), String.Empty, CStr(name))
        End Using
    End Function

    ''' <summary>
    ''' An output that an IOCB rule drives follows that rule, so only an output that no rule names
    ''' can be pulsed by hand.
    ''' </summary>
    Public Shared Function CanManuallyPulse(ByVal id As Guid) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("SELECT COUNT(*) FROM IOCBRule WHERE Output_ID = @Output_ID", conn)
                comm.Parameters.Add(CreateParameterWithValue("@Output_ID", DbDataType.UniqueIdentifier, id))
                If Not OpenConnection(conn) Then Return False
                Return CInt(comm.ExecuteScalar) = 0
            End Using
        End Using
    End Function

End Class
End Namespace
