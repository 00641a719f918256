Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for IntrusionArea rows, cached by Panel_ID in the shared dataset. The rows of a panel are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class IntrusionArea

    Private Shared tableName As String = "IntrusionArea"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Friend Shared Event AreaChanged As EventHandler(Of DataRowChangeEventArgs)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnAreaChanged
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [IntrusionArea] WHERE Panel_ID = @Panel_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    ''' <summary>
    ''' Reads the panel's rows from the server and merges them into the shared table. Does nothing
    ''' when the server cannot be reached. modifiedIDs is accepted for the callers' form; with
    ''' keepChanges, local edits are kept.
    ''' </summary>
    Public Shared Sub Populate(ByVal parentID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = parentID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) Equals(row("Panel_ID"), parentID), keepChanges, Nothing)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", parentID)
    End Function

    Public Shared Function GetIntrusionAreas(ByVal parent As Global.Valvivio.ICU) As IEnumerable(Of Global.Valvivio.IntrusionArea)
        Populate(parent.ID)
        Return (From row As DataRow In table.Rows
               Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Panel_ID"), parent.ID)
               Select item = New Global.Valvivio.IntrusionArea(row, parent)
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

    Public Shared Function GetAreaName(ByVal id As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return String.Empty
            Return GetName(id, conn)
        End Using
    End Function

    ''' <summary>The caller owns the connection and passes it open.</summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Using comm As DbCommand = GetNewCommand("SELECT Name FROM [IntrusionArea] WHERE ID = @ID", connection)
            comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
            Dim name As Object = comm.ExecuteScalar
            Return If(name Is Nothing OrElse IsDBNull(name), String.Empty, CStr(name))
        End Using
    End Function

    Private Shared Sub OnAreaChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        RaiseEvent AreaChanged(sender, e)
    End Sub

    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return table.Rows.Find(id)
    End Function

    ''' <summary>True when no area of the panel has a device status other than Disarmed.</summary>
    Public Shared Function AllDisarmed(ByVal panelID As Guid) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("SELECT COUNT(*) FROM IntrusionArea INNER JOIN DeviceStatus ON DeviceStatus.Device_ID = IntrusionArea.ID WHERE IntrusionArea.Panel_ID = @Panel_ID AND DeviceStatus.ArmedStatus <> @Disarmed", conn)
                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, panelID))
                comm.Parameters.Add(CreateParameterWithValue("@Disarmed", DbDataType.Int, CInt(ArmedStatus.Disarmed)))
                If Not OpenConnection(conn) Then Return False
                Return CInt(comm.ExecuteScalar) = 0
            End Using
        End Using
    End Function

End Class
End Namespace
