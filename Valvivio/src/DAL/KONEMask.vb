Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for KONEMask rows, cached by Panel_ID in the shared dataset. The rows of a elevator control unit are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class KONEMask

    Private Shared tableName As String = "KONEMask"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised with a copy of a row changed here that the server no longer returns.</summary>
    Public Shared Event ModifiedMaskDeleted(ByVal row As DataRow)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [KONEMask] WHERE Panel_ID = @Panel_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    ''' <summary>
    ''' Reads the elevator control unit's rows from the server and merges them into the shared table. Does nothing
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
        MergeFetchedRows(table, fetched, Function(row) Equals(row("Panel_ID"), parentID), keepChanges, AddressOf OnRemoved)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", parentID)
    End Function

    Public Shared Function GetKONEMasks(ByVal parent As Global.Valvivio.ECU) As IEnumerable(Of Global.Valvivio.KONEMask)
        Populate(parent.ID)
        Return (From row As DataRow In table.Rows
               Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Panel_ID"), parent.ID)
               Select New Global.Valvivio.KONEMask(row, parent)).ToList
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

    Private Shared Sub OnRemoved(ByVal row As DataRow)
        If row.RowState = DataRowState.Modified Then
            Dim copy As DataRow = table.NewRow
            copy.ItemArray = row.ItemArray
            RaiseEvent ModifiedMaskDeleted(copy)
        End If
    End Sub

End Class
End Namespace
