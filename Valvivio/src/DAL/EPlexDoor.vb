Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared data access for EPlexDoor rows, cached by DoorGroup_ID in the shared dataset. The rows of a door group are read with one parameterized select; inserts, updates and deletes are built from the table schema on the first save.
''' </summary>
Friend Class EPlexDoor

    Private Shared tableName As String = "EPlexDoor"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised for rows that arrive from the server (added already accepted).</summary>
    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)
    ''' <summary>Raised with a door row whose gateway changed.</summary>
    Public Shared Event GatewayChanged(ByVal row As DataRow)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
        AddHandler table.RowChanged, AddressOf OnGatewayChanged
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [EPlexDoor] WHERE DoorGroup_ID = @DoorGroup_ID AND Deleted = 0"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent RowChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Reads the door group's rows from the server and merges them into the shared table. Does nothing
    ''' when the server cannot be reached. modifiedIDs is accepted for the callers' form; with
    ''' keepChanges, local edits are kept.
    ''' </summary>
    Public Shared Sub Populate(ByVal parentID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@DoorGroup_ID").Value = parentID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        MergeFetchedRows(table, fetched, Function(row) Equals(row("DoorGroup_ID"), parentID), keepChanges, Nothing)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal parentID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "DoorGroup_ID", parentID)
    End Function

    Public Shared Function GetEPlexDoors(ByVal parent As Global.Valvivio.DoorGroup) As IEnumerable(Of Global.Valvivio.EPlexDoor)
        Populate(parent.ID)
        Return (From row As DataRow In table.Rows
               Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("DoorGroup_ID"), parent.ID)
               Select New Global.Valvivio.EPlexDoor(row, parent)).ToList
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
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

    Public Shared Function GetEplexDoorName(ByVal id As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return String.Empty
            Return GetName(id, conn)
        End Using
    End Function

    ''' <summary>The caller owns the connection and passes it open.</summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Using comm As DbCommand = GetNewCommand("SELECT Name FROM [EPlexDoor] WHERE ID = @ID", connection)
            comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
            Dim name As Object = comm.ExecuteScalar
            Return If(name Is Nothing OrElse IsDBNull(name), String.Empty, CStr(name))
        End Using
    End Function

    Private Shared Sub OnGatewayChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change AndAlso e.Row.HasVersion(DataRowVersion.Original) AndAlso
           Not Equals(e.Row("Gateway_ID", DataRowVersion.Original), e.Row("Gateway_ID")) Then RaiseEvent GatewayChanged(e.Row)
    End Sub

#Region "Doors in no door group"

    ''' <summary>Reads the doors that belong to no door group and merges them into the shared table.</summary>
    Public Shared Sub PopulateUnassignedEPlexDoors(ByVal principal As Global.Valvivio.ValvivioPrincipal, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter("SELECT * FROM [EPlexDoor] WHERE DoorGroup_ID IS NULL AND Deleted = 0", conn)
                If Not OpenConnection(conn) Then Exit Sub
                adapter.Fill(fetched)
            End Using
        End Using
        MergeFetchedRows(table, fetched, Function(row) IsDBNull(row("DoorGroup_ID")), keepChanges, Nothing)
    End Sub

    Public Shared Function GetUnassignedMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName, Function(row) row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(row("RowVersion", DataRowVersion.Original)) AndAlso IsDBNull(row("DoorGroup_ID", DataRowVersion.Original)))
    End Function

    Public Shared Function GetUnassignedEPlexDoors(ByVal principal As Global.Valvivio.ValvivioPrincipal) As IEnumerable(Of Global.Valvivio.EPlexDoor)
        PopulateUnassignedEPlexDoors(principal)
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso IsDBNull(row("DoorGroup_ID"))
                Select New Global.Valvivio.EPlexDoor(row, Nothing)).ToList
    End Function

#End Region

#Region "ZAC"

    ''' <summary>True when no other door that is not deleted uses the ZAC value.</summary>
    Public Shared Function ZACAvailable(ByVal zac As Integer, ByVal door As Global.Valvivio.EPlexDoor) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("SELECT COUNT(*) FROM [EPlexDoor] WHERE ZAC = @ZAC AND ID <> @ID AND Deleted = 0", conn)
                comm.Parameters.Add(CreateParameterWithValue("@ZAC", DbDataType.Int, zac))
                comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, door.ID))
                If Not OpenConnection(conn) Then Return False
                Return CInt(comm.ExecuteScalar) = 0
            End Using
        End Using
    End Function

    ''' <summary>Writes the door's ZAC straight to the server and into the cached row.</summary>
    Public Shared Sub SetZACDirect(ByVal door As Global.Valvivio.EPlexDoor, ByVal zac As Integer)
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("UPDATE [EPlexDoor] SET ZAC = @ZAC WHERE ID = @ID", conn)
                comm.Parameters.Add(CreateParameterWithValue("@ZAC", DbDataType.Int, zac))
                comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, door.ID))
                If Not OpenConnection(conn) Then Exit Sub
                comm.ExecuteNonQuery()
            End Using
        End Using
        Dim row As DataRow = table.Rows.Find(door.ID)
        If row IsNot Nothing AndAlso row.RowState <> DataRowState.Deleted Then
            row("ZAC") = zac
            If row.RowState = DataRowState.Modified AndAlso row.GetColumnsInError.Length = 0 Then row.AcceptChanges()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Moves the door to another door group on the server, dropping the access levels that named
    ''' it in its old group. Returns True when the door was moved.
    ''' </summary>
    Public Shared Function MoveToNewDoorGroup(ByVal door As Global.Valvivio.EPlexDoor, ByVal newDoorGroup As Global.Valvivio.DoorGroup) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return False
            Using transaction As DbTransaction = conn.BeginTransaction
                Using comm As DbCommand = GetNewCommand("DELETE FROM EPlexGroupAccessLevel WHERE EPlexDoor_ID = @ID; UPDATE [EPlexDoor] SET DoorGroup_ID = @DoorGroup_ID WHERE ID = @ID", conn)
                    comm.Transaction = transaction
                    comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, door.ID))
                    comm.Parameters.Add(CreateParameterWithValue("@DoorGroup_ID", DbDataType.UniqueIdentifier, newDoorGroup.ID))
                    Dim moved As Boolean = comm.ExecuteNonQuery() > 0
                    transaction.Commit()
                    If moved Then
                        Dim row As DataRow = table.Rows.Find(door.ID)
                        If row IsNot Nothing AndAlso row.RowState <> DataRowState.Deleted Then
                            row("DoorGroup_ID") = newDoorGroup.ID
                            row.AcceptChanges()
                        End If
                    End If
                    Return moved
                End Using
            End Using
        End Using
    End Function

#Region "Lock capacity"

    ''' <summary>
    ''' The credentials a lock of the site already holds: those whose groups in the site have an
    ''' access level on it.
    ''' </summary>
    Private Const CredentialsInLock As String =
        "(SELECT COUNT(DISTINCT csg.Credential_ID) FROM CredentialSiteGroups csg " &
        "INNER JOIN [Credential] cred ON cred.ID = csg.Credential_ID AND cred.Deleted = 0 " &
        "INNER JOIN EPlexGroupAccessLevel held ON held.Group_ID = csg.Group_ID AND held.Site_ID = csg.Site_ID " &
        "WHERE held.EPlexDoor_ID = gal.EPlexDoor_ID AND csg.Site_ID = @Site_ID{0})"

    Private Const LockName As String =
        "SELECT DISTINCT dg.Name AS DoorGroupName, door.Name AS LockName, {0} AS CredentialsInLock " &
        "FROM EPlexGroupAccessLevel gal INNER JOIN [EPlexDoor] door ON door.ID = gal.EPlexDoor_ID AND door.Deleted = 0 " &
        "INNER JOIN DoorGroup dg ON dg.ID = door.DoorGroup_ID "

    ''' <summary>True when giving the credential the group would put a lock of the group over its limit.</summary>
    Public Shared Function PushingEPlexDoorOverCap(ByVal site As Global.Valvivio.Site, ByVal credentialID As Guid, ByVal groupID As Guid) As Boolean
        Dim sql As String = String.Format(LockName, String.Format(CredentialsInLock, " AND csg.Credential_ID <> @Credential_ID")) &
                            "WHERE gal.Site_ID = @Site_ID AND gal.Group_ID = @Group_ID AND " &
                            String.Format(CredentialsInLock, " AND csg.Credential_ID <> @Credential_ID") & " + 1 > @Max"
        Return OverCapLocks(sql, site.ID, {CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, credentialID),
                                           CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, groupID)}).Count > 0
    End Function

    ''' <summary>The locks the groups reach that numberOfCredentials more credentials would put over the limit.</summary>
    Public Shared Function BlockLoadOverLocks(ByVal siteID As Guid, ByVal groups As List(Of Global.Valvivio.Group), ByVal numberOfCredentials As Integer) As List(Of String)
        Dim sql As String = String.Format(LockName, String.Format(CredentialsInLock, "")) &
                            "WHERE gal.Site_ID = @Site_ID AND gal.Group_ID IN (SELECT ID FROM @Groups) AND " &
                            String.Format(CredentialsInLock, "") & " + @Added > @Max"
        Return OverCapLocks(sql, siteID, {CreateParameterWithValue("@Groups", Enums.SqlDbType.Structured, "IDsTable", IDsTable(groups.Select(Function(g) g.ID))),
                                          CreateParameterWithValue("@Added", DbDataType.Int, numberOfCredentials)})
    End Function

    ''' <summary>The locks the groups reach that would hold more than the limit once the credentials get the groups.</summary>
    Public Shared Function BulkUpdateOverLocks(ByVal siteID As Guid, ByVal groupIDs As List(Of Guid), ByVal credentialIDs As List(Of Guid)) As List(Of String)
        Dim added As String = " AND csg.Credential_ID NOT IN (SELECT ID FROM @Credentials)"
        Dim sql As String = String.Format(LockName, String.Format(CredentialsInLock, added) & " + (SELECT COUNT(*) FROM @Credentials)") &
                            "WHERE gal.Site_ID = @Site_ID AND gal.Group_ID IN (SELECT ID FROM @Groups) AND " &
                            String.Format(CredentialsInLock, added) & " + (SELECT COUNT(*) FROM @Credentials) > @Max"
        Return OverCapLocks(sql, siteID, {CreateParameterWithValue("@Groups", Enums.SqlDbType.Structured, "IDsTable", IDsTable(groupIDs)),
                                          CreateParameterWithValue("@Credentials", Enums.SqlDbType.Structured, "IDsTable", IDsTable(credentialIDs))})
    End Function

    Private Shared Function IDsTable(ByVal ids As IEnumerable(Of Guid)) As DataTable
        Dim result As New DataTable
        result.Columns.Add("ID", GetType(Guid))
        For Each id As Guid In ids
            result.Rows.Add(id)
        Next
        Return result
    End Function

    ''' <summary>Runs a capacity query; each row found reads "(door group) lock: credentials".</summary>
    Private Shared Function OverCapLocks(ByVal sql As String, ByVal siteID As Guid, ByVal parameters As DbParameter()) As List(Of String)
        Dim locks As New List(Of String)
        If Not DatabaseState.CanConnect Then Return locks
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand(sql, conn)
                comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                comm.Parameters.Add(CreateParameterWithValue("@Max", DbDataType.Int, Global.Valvivio.EPlexDoor.MaxCredentialsPerLock))
                For Each parameter As DbParameter In parameters
                    comm.Parameters.Add(parameter)
                Next
                If Not OpenConnection(conn) Then Return locks
                Using reader As DbDataReader = comm.ExecuteReader
                    While reader.Read
                        locks.Add(String.Format("({0}) {1}: {2}", reader("DoorGroupName"), reader("LockName"), reader("CredentialsInLock")))
                    End While
                End Using
            End Using
        End Using
        Return locks
    End Function

#End Region

#Region "Lock files"

    ''' <summary>The door's holidays for its offline lock file, as the GetOffLineHolidays procedure gives them.</summary>
    Public Shared Function GetOffLineHolidays(ByVal door As Global.Valvivio.EPlexDoor) As DataTable
        Return OffLineData("GetOffLineHolidays", door)
    End Function

    ''' <summary>The door's schedules for its offline lock file, as the GetOffLineSchedules procedure gives them.</summary>
    Public Shared Function GetOffLineSchedules(ByVal door As Global.Valvivio.EPlexDoor) As DataTable
        Return OffLineData("GetOffLineSchedules", door)
    End Function

    ''' <summary>The door's users for its offline lock file, as the GetOffLineUsers procedure gives them.</summary>
    Public Shared Function GetOffLineUsers(ByVal door As Global.Valvivio.EPlexDoor) As DataTable
        Return OffLineData("GetOffLineUsers", door)
    End Function

    Private Shared Function OffLineData(ByVal procedure As String, ByVal door As Global.Valvivio.EPlexDoor) As DataTable
        Dim result As New DataTable
        If Not DatabaseState.CanConnect Then Return result
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter(procedure, conn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@EPlexDoor_ID", DbDataType.UniqueIdentifier, door.ID))
                If OpenConnection(conn) Then adapter.Fill(result)
            End Using
        End Using
        Return result
    End Function

    ''' <summary>The name and ZAC of every door of the site that is not deleted.</summary>
    Public Shared Function GetZACs(ByVal site As Global.Valvivio.Site) As DataTable
        Dim result As New DataTable
        If Not DatabaseState.CanConnect Then Return result
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter("SELECT door.Name, door.ZAC FROM [EPlexDoor] door INNER JOIN DoorGroup dg ON dg.ID = door.DoorGroup_ID WHERE dg.Site_ID = @Site_ID AND door.Deleted = 0 ORDER BY door.Name", conn)
                adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, site.ID))
                If OpenConnection(conn) Then adapter.Fill(result)
            End Using
        End Using
        Return result
    End Function

    ''' <summary>The door with this number and lock model that is not deleted; Guid.Empty when there is none.</summary>
    Public Shared Function GetDoorID(ByVal number As Integer, ByVal model As EPlexLocks) As Guid
        If Not DatabaseState.CanConnect Then Return Guid.Empty
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("SELECT TOP 1 ID FROM [EPlexDoor] WHERE Number = @Number AND LockModel = @LockModel AND Deleted = 0", conn)
                comm.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, number))
                comm.Parameters.Add(CreateParameterWithValue("@LockModel", DbDataType.Int, CInt(model)))
                If Not OpenConnection(conn) Then Return Guid.Empty
                Dim id As Object = comm.ExecuteScalar
                Return If(id Is Nothing OrElse IsDBNull(id), Guid.Empty, CType(id, Guid))
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
