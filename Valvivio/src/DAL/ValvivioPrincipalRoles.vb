Imports System.Data.Common
Imports Valvivio.Engine.Extensions.DbExtensions
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Access to table 'ValvivioPrincipalRoles'
''' </summary>
''' <remarks>
''' The code is almost same as in 'ValvivioUsers.vb' file. See comments in this file
''' </remarks>
Friend Class ValvivioPrincipalRoles

    ''' <summary>
    ''' Delegate the event 'NewRoleAddedToPrincipal'
    ''' </summary>
    ''' <param name="row"></param>
    Friend Delegate Sub NewRoleAddedToPrincipalEventHandler(row As DataRow)

    ''' <summary>
    ''' Event is called when we have got new 'Role' for some principal
    ''' </summary>
    Friend Shared Event NewRoleAddedToPrincipal As NewRoleAddedToPrincipalEventHandler

    ''' <summary>
    ''' Delegate the event 'RoleRemovedFromPrincipal'
    ''' </summary>
    ''' <param name="row"></param>
    Friend Delegate Sub RoleRemovedFromPrincipalEventHandler(row As DataRow)

    ''' <summary>
    ''' Event is called when some 'Role' for principal has been removed from the server
    ''' </summary>
    Friend Shared Event RoleRemovedFromPrincipal As RoleRemovedFromPrincipalEventHandler

    ''' <summary>
    ''' Data adapter for this table
    ''' </summary>
    ''' <remarks>
    ''' 'daPrincipalRoles' should always be locked before usage as it is the only
    ''' instance for data adapter in the program
    ''' </remarks>
    Private Shared ReadOnly daPrincipalRoles As DbDataAdapter = CreatePrincipalRolesDataAdapter()

    ''' <summary>
    ''' The name of DB table associated with this class
    ''' </summary>
    ''' <remarks></remarks>
    Private Const tableName As String = "ValvivioPrincipalRoles"

    Private Shared ReadOnly table As DataTable = CreateTableAndFillSchema(tableName)

    Private Shared Function CreatePrincipalRolesDataAdapter() As DbDataAdapter
        ' For description see examples in 'ValvivioUsers.vb' file
        Dim daPrincipalRoles = GetNewDataAdapter()
        Dim selCommand = GetNewCommand()
        Dim insCommand = GetNewCommand()
        Dim delCommand = GetNewCommand()
        ' Each Fill returns only one principal's roles, which is why the comparison below looks
        ' only at that principal's cached rows.
        selCommand.CommandText = "SELECT * FROM ValvivioPrincipalRoles WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
        selCommand.Connection = GetNewConnectionNoSQLServerCheck()
        selCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16,
                                                  "ValvivioPrincipal_ID", DataRowVersion.Current,
                                                  False, ParameterDirection.Input))
        daPrincipalRoles.SelectCommand = selCommand
        insCommand.CommandText = "InsertValvivioPrincipalRoles"
        insCommand.CommandType = CommandType.StoredProcedure
        insCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16,
                                                  "ValvivioPrincipal_ID", DataRowVersion.Current,
                                                  False, ParameterDirection.Input))
        insCommand.Parameters.Add(CreateParameter("@Role", DbDataType.NVarChar, 50,
                                                  "Role", DataRowVersion.Current,
                                                  False, ParameterDirection.Input))
        daPrincipalRoles.InsertCommand = insCommand
        delCommand.CommandText =
            "DELETE FROM ValvivioPrincipalRoles WHERE ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID AND Role = @Original_Role"
        ' Deletion matches the Original row version, so the stored key is used even if the row was
        ' edited.
        delCommand.Parameters.Add(
            CreateParameter("@Original_ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16,
                            "ValvivioPrincipal_ID",
                            DataRowVersion.Original, True, ParameterDirection.Input))
        delCommand.Parameters.Add(
            CreateParameter("@Original_Role", DbDataType.NVarChar, 50, "Role",
                            DataRowVersion.Original, True, ParameterDirection.Input))
        daPrincipalRoles.DeleteCommand = delCommand
        CreatePrincipalRolesDataAdapter = daPrincipalRoles
    End Function

    Friend Shared Sub Populate(principalID As Guid, preserveChanges As Boolean)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        ' Clone copies only the structure, so the server rows land in a separate table that can be
        ' compared with the cache.
        Dim tableCopy As DataTable = ds.Tables(tableName).Clone
        SyncLock daPrincipalRoles.SelectCommand
            ' The command is shared by all callers, so the parameter is set only while holding the
            ' lock.
            daPrincipalRoles.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID
            Try
                daPrincipalRoles.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Marks the database unreachable; later calls then exit at the first check until
                ' CanConnect is set again.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                daPrincipalRoles.Fill(tableCopy)
            Finally
                daPrincipalRoles.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        SyncLock ds.Tables(tableName)
        ' Select returns an array, so removing rows from the cached table inside this loop does
        ' not disturb the iteration.
        For Each oldRow As DataRow In ds.Tables(tableName).Select(
            String.Format("ValvivioPrincipal_ID = '{0}'", principalID))
            ' Find with a two-value key needs a primary key of (ValvivioPrincipal_ID, Role); Clone
            ' copied it from the cached table, so both tables are searched by the same key.
            If tableCopy.Rows.Find({oldRow!ValvivioPrincipal_ID, oldRow!Role}) Is Nothing Then ' if role has been deleted on the server
                ' Raised before the removal, so handlers get the row while it is still in the
                ' cached table.
                RaiseEvent RoleRemovedFromPrincipal(oldRow)
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(oldRow)
                End SyncLock
            End If
        Next

        ' This comparison must run before the Merge below; after merging, every fetched row would
        ' already be found and no addition would be reported.
        For Each newRow As DataRow In tableCopy.Rows
            If ds.Tables(tableName).Rows.Find({newRow!ValvivioPrincipal_ID, newRow!Role}) Is Nothing Then
                ' Handlers get the row from the fetched copy, not a row of the cached table.
                RaiseEvent NewRoleAddedToPrincipal(newRow)
            End If
        Next

            ' Merge matches rows by primary key; with preserveChanges True, pending local edits on
            ' cached rows are kept over the fetched values.
            ds.Tables(tableName).Merge(tableCopy, preserveChanges)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Get roles for the given principal ID
    ''' </summary>
    ''' <param name="principalID"></param>
    ''' <returns></returns>
    ''' <remarks>Only 'Role' values (type string) are returned</remarks>
    Public Shared Function GetRoles(principalID As Guid) As IEnumerable(Of String)
        Populate(principalID, False)
        ' The query is deferred and reads the cache when enumerated, not when returned.
        Return ds.Tables(tableName).AsEnumerable.Where(Function(row) CType(row!ValvivioPrincipal_ID, Guid) = principalID) _
               .Select(Function(row) CStr(row!Role))
    End Function

    Public Shared Function NewRole(principalID As Guid, role As String) As DataRow
        Dim newR = ds.Tables(tableName).NewRow
        newR("ValvivioPrincipal_ID") = principalID
        newR("Role") = role
        NewRole = newR
    End Function

    Public Shared Sub Save(rows As ICollection(Of DataRow), transaction As DbTransaction)
        For Each row In rows
            ' Only never-attached rows whose key is not cached yet are added; adding a duplicate
            ' key would throw.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) _
                AndAlso ds.Tables(tableName).Rows.Find({row!ValvivioPrincipal_ID, row!Role}) Is Nothing _
            Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        Common.Save(rows.ToArray, daPrincipalRoles, transaction)
    End Sub

    Public Shared Sub RemovePrincipalRolesFromTable(principalID As Guid)
        ' Principal roles are removed in two cases:
        ' a) when the principal isn't monitored anymore
        ' b) when user software connection to server has been lost
        ' Do not remove roles while a principal is monitored to continue monitoring of the principal status
        ' (of the principal, not of user software actually)
        If SoftwareConnections.PrincipalSoftwareConnectionsCount(principalID) <> 0 Then
            Exit Sub
        End If
        ' Matching rows are copied to a list first, since removing from Rows while enumerating it
        ' would throw.
        Dim rowsToDelete = New List(Of DataRow)(From row As DataRow In table.Rows
                                                Where CType(row!ValvivioPrincipal_ID, Guid) = principalID
                                                Select row)
        For Each row In rowsToDelete
            table.Rows.Remove(row)
        Next
    End Sub

End Class
End Namespace
