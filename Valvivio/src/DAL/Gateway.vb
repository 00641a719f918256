' Keeps a locally cached set of gateway rows in step with the database's Gateway table, and
' answers one-off questions about gateways. One shared data adapter holds the select, insert,
' update and delete commands. Populate fills a fresh copy through that adapter, drops local rows
' the server no longer returns, and merges in rows whose RowVersion is newer than the local ones.
' Save hands single rows to Common.Save with the same adapter. The query helpers open their own
' short-lived connections; when a connection fails they log it, set DatabaseState.CanConnect to
' False and return a fallback result, except UpdateDuringConfig, which rethrows.
Imports System.Data.Common
Imports System.Data.SqlClient


Imports Valvivio.Enums
Imports Valvivio.Config

Namespace DAL
Friend Class Gateway

    ''' <summary>
    ''' Built once, when the class is first used, and shared by every caller. Populate serializes
    ''' its fills by locking on the select command.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateGatewayDataAdapter()
    ''' <summary>
    ''' Shared fields initialize in textual order, so this must stay above table; otherwise
    ''' CreateTableAndFillSchema would receive Nothing.
    ''' </summary>
    Private Shared tableName As String = "Gateway"
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

    ''' <summary>
    ''' Runs after the shared field initializers, so table already exists when the handlers are
    ''' attached. RowDeleted goes to the same handler, but Row_Changed only acts on Add actions.
    ''' </summary>
    Shared Sub New()
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
    End Sub

    ''' <summary>
    ''' Only the select command gets a connection here. The insert, update and delete commands are
    ''' left without one and are used through Common.Save.
    ''' </summary>
    Private Shared Function CreateGatewayDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()

        'Create Select Command.
        Dim cmd As DbCommand = Common.GetNewCommand()
        ' The select returns only rows flagged IsGateway = 1, so Populate treats Gateway rows with
        ' IsGateway = 0 as absent from the server.
        cmd.CommandText = "SELECT * FROM Gateway WHERE IsGateway = 1 ORDER BY Name"
        cmd.Connection = Common.GetNewConnection()
        adapter.SelectCommand = cmd

        'Create Insert Command.
        cmd = Common.GetNewCommand()
        cmd.CommandText = "InsertGateway"
        cmd.CommandType = CommandType.StoredProcedure
        ' Insert parameters read each row's Current values. Among them, only the four
        ' firmware-version columns pass True as the sixth argument.
        cmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@MACAddress", DbDataType.NVarChar, 50, "MACAddress", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@Channels", DbDataType.Int, 4, "Channels", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@IsGateway", DbDataType.Bit, 1, "IsGateway", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ServerName", DbDataType.NVarChar, 50, "ServerName", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ServerIP", DbDataType.NVarChar, 50, "ServerIP", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ServerListeningPort", DbDataType.Int, 4, "ServerListeningPort", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ConnectionType", DbDataType.Int, 4, "ConnectionType", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@DHCP", DbDataType.Bit, 1, "DHCP", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@IPAddress", DbDataType.NVarChar, 50, "IPAddress", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@SubnetMask", DbDataType.NVarChar, 50, "SubnetMask", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@DNSServer", DbDataType.NVarChar, 50, "DNSServer", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@DefaultGateway", DbDataType.NVarChar, 50, "DefaultGateway", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@AVRBootVersion", DbDataType.NVarChar, 10, "AVRBootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@AVRVersion", DbDataType.NVarChar, 10, "AVRVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@EmberVersion", DbDataType.NVarChar, 10, "EmberVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ControllerVersion", DbDataType.NVarChar, 10, "ControllerVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = cmd

        'Create Update Command.
        cmd = Common.GetNewCommand()
        cmd.CommandText = "UpdateGateway"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@MACAddress", DbDataType.NVarChar, 50, "MACAddress", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@Channels", DbDataType.Int, 4, "Channels", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ServerName", DbDataType.NVarChar, 50, "ServerName", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ServerIP", DbDataType.NVarChar, 50, "ServerIP", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ServerListeningPort", DbDataType.Int, 4, "ServerListeningPort", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ConnectionType", DbDataType.Int, 4, "ConnectionType", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@DHCP", DbDataType.Bit, 1, "DHCP", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@IsGateway", DbDataType.Bit, 1, "IsGateway", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@IPAddress", DbDataType.NVarChar, 50, "IPAddress", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@SubnetMask", DbDataType.NVarChar, 50, "SubnetMask", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@DNSServer", DbDataType.NVarChar, 50, "DNSServer", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@DefaultGateway", DbDataType.NVarChar, 50, "DefaultGateway", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@AVRBootVersion", DbDataType.NVarChar, 10, "AVRBootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@AVRVersion", DbDataType.NVarChar, 10, "AVRVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@EmberVersion", DbDataType.NVarChar, 10, "EmberVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@ControllerVersion", DbDataType.NVarChar, 10, "ControllerVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The ID and RowVersion are read from DataRowVersion.Original, so the procedure gets the
        ' values as last loaded or accepted, not any local edits. The update command has no
        ' parameter for the current ID.
        cmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        cmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = cmd

        'Create Delete Command.
        cmd = Common.GetNewCommand()
        cmd.CommandText = "sp_deleteGateway"
        cmd.CommandType = CommandType.StoredProcedure
        ' CommandTimeout is in seconds, so the delete procedure may run for up to five minutes.
        cmd.CommandTimeout = 300
        ' Deleted rows expose only their Original version, which is why the ID is bound to
        ' Original here.
        cmd.Parameters.Add(CreateParameter("@gatewayID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = cmd

        Return adapter
    End Function

    Public Delegate Sub GatewayDeletedEventHandler(ByVal row As DataRow)
    Public Shared Event GatewayDeleted As GatewayDeletedEventHandler

    Public Delegate Sub GatewayAddedEventHandler(ByVal row As DataRow)
    Public Shared Event GatewayAdded As GatewayAddedEventHandler

    ''' <summary>
    ''' modifiedIDs is accepted but never read. When KeepChanges is True, local rows with pending
    ''' edits keep their current values during the merge.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal KeepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' With no reachable database, Populate returns at once and leaves the cached rows
        ' untouched.
        If DatabaseState.CanConnect = False Then
            Return
        End If
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Return
            End If
        End If

        ' Clone copies the schema, including the primary key, but no rows. The Rows.Find call
        ' below relies on that key.
        Dim newTable As DataTable = ds.Tables(tableName).Clone()
        ' Locking the shared select command stops two threads from opening and filling through the
        ' same connection at once.
        SyncLock theAdapter.SelectCommand
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return
            End Try
            Try
                ' If Fill throws, the Finally block still closes the connection and the exception
                ' reaches the caller before any local rows change.
                theAdapter.Fill(newTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        'Remove rows that are not part of the newly downloaded data
        Dim engRows = From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted

        ' engRows is a deferred LINQ query. ToArray takes a snapshot, so removing rows inside the
        ' loop is allowed. Later uses of engRows run the query again and see the table after these
        ' removals.
        For Each r As DataRow In engRows.ToArray
            'if row no longer exists on the server then remove it from ds
            If newTable.Rows.Find(r("ID")) Is Nothing And r.RowState <> DataRowState.Added Then
                ' The event is raised before the row is removed, so handlers can still read its
                ' values.
                RaiseEvent GatewayDeleted(r)
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(r)
                End SyncLock
            End If
        Next

        ' This is evaluated over the surviving local rows. Each server row is compared with the
        ' result, and only rows that compare greater go on. For example, if the result is 500, a
        ' server row with RowVersion 510 is processed and one with 480 is skipped.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(engRows)
        Dim modifiedRows As New List(Of DataRow)(From row In newTable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)

        'Process the changes
        Dim changes As DataTable = ds.Tables(tableName).Clone()
        Dim stagnantRows As DataTable = ds.Tables(tableName).Clone()

        'split data rows into two sets: stagnant and modified
        For Each r As DataRow In modifiedRows.ToArray
            ' Rows are imported into separate holding tables rather than merged one by one, so the
            ' shared table is locked only once, for the two merges.
            Dim id As Object = r("ID")
            Dim eng_r = engRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), id))
            ' A server row with no local match is new, so it always goes into changes, whatever
            ' KeepChanges is.
            If eng_r Is Nothing Then 'It is a new record, so simply add it to the dataset.
                changes.ImportRow(r)
                modifiedRows.Remove(r)
            ElseIf KeepChanges AndAlso eng_r.RowState = DataRowState.Unchanged Then
                stagnantRows.ImportRow(r)
            Else
                ' Reached when KeepChanges is False, or when the local row has pending edits.
                changes.ImportRow(r)
            End If
        Next


        SyncLock ds.Tables(tableName)
            'add or merge new records
            If stagnantRows.Rows.Count > 0 Then
                ' Merge matches rows by primary key. preserveChanges False replaces the local
                ' values with the server's.
                ds.Tables(tableName).Merge(stagnantRows, False, MissingSchemaAction.Ignore)
            End If

            If changes.Rows.Count > 0 Then
                ' When KeepChanges is True, preserveChanges keeps the current values of edited
                ' local rows and updates only their Original version from the server.
                ds.Tables(tableName).Merge(changes, KeepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Calls Populate first, so each call can hit the database. The returned query is lazy: rows
    ''' are wrapped only when the caller enumerates it, and it reflects the table at that moment.
    ''' </summary>
    Public Shared Function GetGateways() As IEnumerable(Of Global.Valvivio.Gateway)
        Populate()
        ' A table with no columns means its schema could never be loaded, so there is nothing to
        ' wrap.
        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Global.Valvivio.Gateway)()
        End If

        Dim eng = From row In ds.Tables(tableName)
                  Select New Global.Valvivio.Gateway(row)
        Return eng
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    ''' <summary>
    ''' The row is written through the shared adapter, so the insert, update or delete command is
    ''' chosen by the row's state.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    Public Shared Function Find(ByVal Name As String) As DataRow
        ' Deleted rows are skipped because reading their current values throws. Returns the first
        ' row whose Name matches exactly, or Nothing.
        Return (From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Name"), Name)).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Reports whether any EPlexDoor row not marked Deleted references this gateway. If the
    ''' database is unreachable it reports False, the opposite fallback to MACExists.
    ''' </summary>
    Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
        If DatabaseState.CanConnect = False Then Return False
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT * FROM EPlexDoor WHERE Gateway_ID = @ID AND Deleted = 0 "
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))

                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return False
                End Try

                ' Only the open is guarded; an error while executing the query propagates to the
                ' caller.
                Using reader As DbDataReader = cmd.ExecuteReader()
                    Return reader.HasRows
                End Using
            End Using
        End Using
    End Function
    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Add
                ' A row added locally in the Added state has no Original version, so it raises
                ' nothing. Only rows that arrive already carrying an Original version, such as
                ' merged or imported unchanged rows, raise GatewayAdded.
                If e.Row.HasVersion(DataRowVersion.Original) Then
                    RaiseEvent GatewayAdded(e.Row)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Unlike the other helpers, this does not check DatabaseState.CanConnect before trying to
    ''' connect.
    ''' </summary>
    Public Shared Sub UpdateDuringConfig(ByVal ID As Guid, ByVal IsLegacy As Boolean, ByVal MACAddress As String)
        Using cn As DbConnection = GetNewConnection()
            Try
                cn.Open()
                Using cmd As DbCommand = GetNewCommand("sp_UpdateGatewayTypeAndMAC", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@IsLegacy", DbDataType.Bit, 1, IsLegacy))
                    cmd.Parameters.Add(CreateParameterWithValue("@MACAddress", DbDataType.NVarChar, 255, MACAddress))
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The query excludes the gateway's own ID, so resaving a gateway with its current MAC is not
    ''' reported as a clash.
    ''' </summary>
    Public Shared Function MACExists(ByVal ID As Guid, ByVal MAC As String) As Boolean
        ' When the database can't be reached it reports True, so callers treat the MAC as already
        ' taken.
        If DatabaseState.CanConnect = False Then Return True
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT TOP 1 * FROM Gateway WHERE ID != @ID AND MACAddress = @MACAddress "
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                cmd.Parameters.Add(CreateParameterWithValue("@MACAddress", DbDataType.NVarChar, 50, MAC))

                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return True
                End Try

                Using reader As DbDataReader = cmd.ExecuteReader()
                    Return reader.HasRows
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks whether any gateway's DeviceStatus row has ArmedStatus equal to JoinMode.JoinOn. An
    ''' unreachable database reports True here as well.
    ''' </summary>
    Public Shared Function AnyGatewaysInJoinOn() As Boolean
        If DatabaseState.CanConnect = False Then Return True
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = cn.CreateCommand
                cmd.CommandText = "SELECT TOP 1 * FROM Gateway INNER JOIN DeviceStatus ON Device_ID = ID WHERE Gateway.IsGateway = 1 AND ArmedStatus = @JoinMode"
                cmd.Parameters.Add(CreateParameterWithValue("@JoinMode", DbDataType.Int, 4, JoinMode.JoinOn))

                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return True
                End Try

                Using reader As DbDataReader = cmd.ExecuteReader
                    Return reader.HasRows
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Returns Nothing when the database can't be reached, and an empty table when no gateway is in
    ''' JoinOn, so callers can tell the two apart.
    ''' </summary>
    Public Shared Function GetGatewaysInJoinOn() As DataTable
        If DatabaseState.CanConnect = False Then Return Nothing
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT Gateway.* FROM Gateway INNER JOIN DeviceStatus ON Device_ID = ID WHERE Gateway.IsGateway = 1 AND ArmedStatus = @JoinMode"
                cmd.Parameters.Add(CreateParameterWithValue("@JoinMode", DbDataType.Int, 4, JoinMode.JoinOn))

                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                ' This local table shadows the shared table field. It is a fresh, standalone table
                ' filled straight from the reader.
                Dim table As New DataTable()
                Using reader As DbDataReader = cmd.ExecuteReader()
                    table.Load(reader)
                End Using
                Return table

            End Using
        End Using
    End Function

End Class
End Namespace
