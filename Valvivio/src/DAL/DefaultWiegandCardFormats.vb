' Reads the card formats flagged Available from DefaultWiegandCardFormats, either with every
' column or with only ID, Name and Valvivio_Enum sorted by Name. Both return a table keyed by ID,
' and the shared Guid fields hold fixed format IDs.
Imports System.Data.Common

Namespace DAL
Friend Class DefaultWiegandCardFormats

    Public Shared Standard26BitID As New Guid("10301000-1030-1030-1030-103010000000")
    Public Shared Corporate100035ID As New Guid("10003500-0035-0035-1000-100035000000")
    Public Shared Valvivio36Bit As New Guid("36000000-0036-0036-1030-003600000000")
    Private Shared H10304ID As New Guid("10304000-1030-1030-1030-103040000000")
    Public Shared Corporate100048ID As New Guid("10004800-0048-0048-1000-100048000000")

    Public Shared Function GetDetailedDefaultWiegandCardFormats() As DataTable

        ' Returns Nothing rather than an empty table when the connection is marked unavailable or
        ' cannot be opened, so callers must check for Nothing.
        If DatabaseState.CanConnect = False Then Return Nothing

        Dim selectQuery As String
        selectQuery = "SELECT * FROM [DefaultWiegandCardFormats]  WHERE Available = 1 "

        Dim table As New DataTable
        ' Each call uses its own connection; the Using blocks dispose the connection, command and
        ' adapter even when Fill throws.
        Using connection As DbConnection = GetNewConnection()
            If OpenConnection(connection) = False Then Return Nothing
            Using command As DbCommand = GetNewCommand(selectQuery, connection)
                Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                    adapter.Fill(table)
                    ' With ID as the key, callers can use Rows.Find; no ORDER BY is given, so rows
                    ' come in database order.
                    table.PrimaryKey = New DataColumn() {table.Columns("ID")}
                End Using
            End Using
        End Using
        Return table

    End Function
    ''' <summary>
    ''' Returns only ID, Name and Valvivio_Enum, sorted by Name, and is also keyed by ID.
    ''' </summary>
    Public Shared Function GetDefaultWeigandCardFormats() As DataTable

        If DatabaseState.CanConnect = False Then Return Nothing

        Dim selectQuery As String
        selectQuery = "SELECT ID, Name, Valvivio_Enum FROM [DefaultWiegandCardFormats] WHERE Available = 1 ORDER BY Name "

        Dim table As New DataTable
        Using connection As DbConnection = GetNewConnection()
            If OpenConnection(connection) = False Then Return Nothing
            Using command As DbCommand = GetNewCommand(selectQuery, connection)
                Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                    adapter.Fill(table)
                    table.PrimaryKey = New DataColumn() {table.Columns("ID")}
                End Using
            End Using
        End Using
        Return table

    End Function

End Class
End Namespace
