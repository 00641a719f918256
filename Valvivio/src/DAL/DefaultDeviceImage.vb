' Loads the DefaultDeviceImage table into a shared DataTable and returns its rows as
' Valvivio.DefaultDeviceImage objects. The shared constructor builds the table once,
' GetDefaultDeviceImages refills it through Populate on every call, and added or edited rows are
' passed on through the class's own RowChanged event.
Imports System.Data
Imports System.Data.Common

Namespace DAL
Friend Class DefaultDeviceImage

#Region "Variable Declarations"

    Private Shared tableName As String = "DefaultDeviceImage"
    Private Shared table As DataTable

#End Region

#Region "Constructors"

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
    End Sub

#End Region

#Region "Methods"

    Friend Shared Sub Populate()
        ' Does nothing if the schema still can't be loaded or the database is already marked
        ' unreachable. A failed Open logs the error and clears DatabaseState.CanConnect, so later
        ' calls skip the query until that flag is set again.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        If Not DatabaseState.CanConnect Then Exit Sub
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = GetNewCommand("SELECT * FROM DefaultDeviceImage ORDER BY Type", cn)
                Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                    Try
                        cn.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                    End Try
                    If cn.State = ConnectionState.Open Then da.Fill(table)
                End Using
            End Using
        End Using
    End Sub

    Public Shared Function GetDefaultDeviceImages() As IEnumerable(Of Valvivio.DefaultDeviceImage)
        Populate()
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.DefaultDeviceImage)
        Return ds.Tables(tableName).AsEnumerable.Select(Function(row) New Valvivio.DefaultDeviceImage(row))
    End Function

    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)

    Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Only Add and Change actions are forwarded. Deletions, commits and rollbacks raise
        ' nothing.
        If e.Action = DataRowAction.Add Or e.Action = DataRowAction.Change Then RaiseEvent RowChanged(sender, e)
    End Sub

    Private Shared theAdapter As DbDataAdapter

#End Region

End Class
End Namespace
