' Loads the DeviceStatusImage table, ordered by Status, into a shared DataTable and returns as
' Valvivio.DeviceStatusImage objects only the rows whose Status matches a defined
' Enums.DeviceStatusImages value. Loading, schema handling and the connection-failure flag work
' the same way as in the other image tables. Added or changed rows are passed on through
' RowChanged.
Imports System.Data
Imports System.Data.Common

Namespace DAL
Friend Class DeviceStatusImage

#Region "Variable Declarations"

    Private Shared tableName As String = "DeviceStatusImage"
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
        ' Both guards must pass before any query runs. An Open failure turns off further loads
        ' through DatabaseState.CanConnect.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        If Not DatabaseState.CanConnect Then Exit Sub
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = GetNewCommand("SELECT * FROM DeviceStatusImage ORDER BY Status", cn)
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


    Public Shared Function GetDeviceStatusImages() As IEnumerable(Of Valvivio.DeviceStatusImage)
        Populate()
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.DeviceStatusImage)
        ' Enum.IsDefined only keeps a row whose Status value is one of the enum's values. For
        ' example, a Status with no matching member is left out of the result but stays in the
        ' table.
        Return table.Rows.Cast(Of DataRow).Where(Function(row) [Enum].IsDefined(GetType(Enums.DeviceStatusImages), row("Status"))).Select(Function(row) New Valvivio.DeviceStatusImage(row))
    End Function

    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)

    Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Only Add and Change actions are forwarded. Deletions and commits raise nothing.
        If e.Action = DataRowAction.Add Or e.Action = DataRowAction.Change Then RaiseEvent RowChanged(sender, e)
    End Sub

    Private Shared theAdapter As DbDataAdapter

#End Region

End Class
End Namespace
