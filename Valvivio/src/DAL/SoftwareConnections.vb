' Keeps a shared, in-memory cache of software connections in step with the SoftwareConnections
' database table and writes local row changes back to it. Each connection is keyed by principal,
' machine and software name. The shared constructor builds the adapter and cache table and routes
' row change and delete events through a filter that re-raises them as SoftwareConnectionChanged.
' Populate refreshes the whole cache. CreateSoftwareConnection finds or adds the row for the
' running application and saves it; UpdateConnection touches LastSeen and RemoveSoftwareConnection
' deletes the row. Most methods return early while DatabaseState.CanConnect is False, and a failed
' connection open sets it to False, so later calls skip the database.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.BCL.ValviVioDB
Imports Valvivio.DAL.Common
Imports Valvivio.Design.MVP
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.Enums
Imports Valvivio.DAL.Utils

Namespace DAL

    ''' <summary>
    ''' Shared-only class: all state lives in the shared fields below, so every caller in the
    ''' process sees the same cached rows.
    ''' </summary>
    Friend Class SoftwareConnections

#Region "Private members"

        ''' <summary>
        ''' Used by Populate only. Its SelectCommand object also serves as the lock that serialises
        ''' opening, filling and closing that command's connection.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "SoftwareConnections"
        ''' <summary>
        ''' Cache of connection rows. The Rows.Find calls with three values rely on its primary key
        ''' being PrincipalID, MachineName and SoftwareName, in that order.
        ''' </summary>
        Private Shared table As DataTable

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised from OnRowChanged for the subset of row events it lets through; sender is the
        ''' cache table.
        ''' </summary>
        Friend Shared Event SoftwareConnectionChanged As DataRowChangeEventHandler

#End Region

#Region "Ctor"

        ''' <summary>
        ''' Runs once, before the first use of any shared member. Both RowChanged and RowDeleted go
        ''' to the same handler, which tells them apart by e.Action.
        ''' </summary>
        Shared Sub New()

            theAdapter = CreatePrincipalDataAdapter()
            table = CreateTableAndFillSchema(tableName)
            AddHandler table.RowChanged, AddressOf OnRowChanged
            AddHandler table.RowDeleted, AddressOf OnRowChanged

        End Sub

#End Region

#Region "Non-Public Methods"

        ''' <summary>
        ''' The select joins ValvivioPrincipal, so a connection whose PrincipalID has no matching
        ''' principal never reaches the cache. Insert and update go through stored procedures and
        ''' delete uses inline SQL. Only the select command gets a connection here; callers pass
        ''' their own open connection to Save with the adapter.
        ''' </summary>
        Private Shared Function CreatePrincipalDataAdapter() As DbDataAdapter

            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim selectCommand As DbCommand = GetNewCommand()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()
            selectCommand.CommandText = "SELECT DISTINCT sc.PrincipalID, sc.MachineName, sc.PrincipalName, sc.LastSeen, sc.LastLogIn, sc.SoftwareVersion, sc.SoftwareName, kp.GivenName as GivenName, kp.Surname as Surname FROM SoftwareConnections sc Join ValvivioPrincipal kp on sc.PrincipalID=kp.ID "
            selectCommand.Connection = GetNewConnectionNoSQLServerCheck()
            da.SelectCommand = selectCommand
            insertCommand.CommandText = "InsertSoftwareConnections"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@MachineName", DbDataType.NVarChar, 50, "MachineName", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@PrincipalName", DbDataType.NVarChar, 255, "PrincipalName", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastSeen", DbDataType.DateTime, 8, "LastSeen", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastLogIn", DbDataType.DateTime, 8, "LastLogIn", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SoftwareVersion", DbDataType.NVarChar, 50, "SoftwareVersion", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
            da.InsertCommand = insertCommand
            updateCommand.CommandText = "UpdateSoftwareConnections"
            updateCommand.CommandType = CommandType.StoredProcedure
            ' The three key parameters read the Original row version, so the update still targets
            ' the stored row if a key column was edited locally. The remaining columns send
            ' Current values.
            updateCommand.Parameters.Add(CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@MachineName", DbDataType.NVarChar, 50, "MachineName", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@PrincipalName", DbDataType.NVarChar, 255, "PrincipalName", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastSeen", DbDataType.DateTime, 8, "LastSeen", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastLogIn", DbDataType.DateTime, 8, "LastLogIn", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SoftwareVersion", DbDataType.NVarChar, 50, "SoftwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Original, False, ParameterDirection.Input))
            da.UpdateCommand = updateCommand
            ' Parameters read Original values because a row in Deleted state has no Current
            ' version to read.
            deleteCommand.CommandText = "DELETE FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"
            deleteCommand.Parameters.Add(CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@MachineName", DbDataType.NVarChar, 50, "MachineName", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Original, False, ParameterDirection.Input))
            da.DeleteCommand = deleteCommand
            Return da

        End Function

#End Region

#Region "Friend Methods"

        ''' <summary>
        ''' Reloads the whole cache from the database. It does nothing when CanConnect is False, or
        ''' when the table has no columns and FillSchema returns False.
        ''' </summary>
        Public Shared Sub Populate()

            If Not DatabaseState.CanConnect Then
                Return
            End If

            If table.Columns.Count <> 0 OrElse FillSchema(table) Then
                ' Fills a copy with the same schema, so the live table stays untouched until the
                ' merge below.
                Dim temp As DataTable = ds.Tables(tableName).Clone()
                SyncLock theAdapter.SelectCommand
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try
                    Try
                        ' The Finally closes the connection even when Fill throws; the exception
                        ' itself still reaches the caller.
                        theAdapter.Fill(temp)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock
                ' First get rid of all connections that don't belong anymore
                SyncLock table
                ' Takes a snapshot array first, because removing rows from table.Rows while
                ' enumerating it would break the enumeration.
                Dim rows As DataRow() = table.AsEnumerable().ToArray()
                For Each row As DataRow In rows
                    ' A cached row is kept only if its key is in the fresh result. For example, a
                    ' cached row keyed (P, M, S) with no matching (P, M, S) in temp is removed.
                    ' Rows.Remove drops the row locally and does not queue a database delete.
                    If temp.Rows.Find(New Object() {row("PrincipalID"), row("MachineName"), row("SoftwareName")}) Is Nothing Then
                        table.Rows.Remove(row)
                    End If
                Next
                End SyncLock

                ' Now add/update
                SyncLock table
                    ' With preserveChanges False, incoming values overwrite the matching cached
                    ' rows, including any pending local edits. Keys not yet cached are added.
                    table.Merge(temp, False)
                End SyncLock
            End If

        End Sub

        ''' <summary>
        ''' Refreshes first. Select is lazy, so each SoftwareConnection is built from the cache only
        ''' when the result is enumerated. An empty sequence means no schema could be obtained.
        ''' </summary>
        Public Shared Function GetAllLogIns() As IEnumerable(Of SoftwareConnection)

            Populate()
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of SoftwareConnection)()
            Else
                Return table.Rows.Cast(Of DataRow)().[Select](Function(row) New SoftwareConnection(row))
            End If

        End Function

        ''' <summary>
        ''' Updates the LastSeen entry
        ''' </summary>
        Friend Shared Function UpdateConnection(row As DataRow) As Boolean

            If Not DatabaseState.CanConnect Then
                Return False
            End If

            ' Uses its own connection and adapter rather than the shared ones. The WHERE clause
            ' matches on the row's Original key values and writes only LastSeen.
            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using updateCmd As DbCommand = connection.CreateCommand()
                    updateCmd.CommandText = "UPDATE SoftwareConnections " & "SET    LastSeen = @LastSeen " & "WHERE  PrincipalID = @PrincipalID AND " & "       MachineName = @MachineName AND " & "       SoftwareName = @SoftwareName"
                    updateCmd.Parameters.Add(CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", DataRowVersion.Original, False, ParameterDirection.Input))
                    updateCmd.Parameters.Add(CreateParameter("@MachineName", DbDataType.NVarChar, 50, "MachineName", DataRowVersion.Original, False, ParameterDirection.Input))
                    updateCmd.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Original, False, ParameterDirection.Input))
                    updateCmd.Parameters.Add(CreateParameter("@LastSeen", DbDataType.DateTime, 8, "LastSeen", DataRowVersion.Current, True, ParameterDirection.Input))

                    Using updateAdapter As DbDataAdapter = GetNewDataAdapter()
                        updateAdapter.UpdateCommand = updateCmd
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                        End Try
                        ' If the open failed, CanConnect is now False and the row is left
                        ' unchanged.
                        If connection.State = ConnectionState.Open Then
                            SyncLock row
                                ' Locking the row keeps another thread from editing it between
                                ' setting LastSeen and accepting or rejecting that change. A
                                ' result of 0 means no database row matched the key, so the local
                                ' edit is rolled back.
                                row("LastSeen") = ConvertDateToUTCDate(Now)
                                Dim result = Save(row, updateAdapter, connection)
                                If result = 0 Then
                                    ' concurrency violation: the row was not updated in the db
                                    row.RejectChanges()
                                    Return False
                                Else
                                    row.AcceptChanges()
                                    Return True
                                End If
                            End SyncLock
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Looks up the row for this principal, machine and the running application, adding it to
        ''' the cache if absent, then saves it with LastSeen and LastLogIn both set to one timestamp
        ''' taken on entry. Returns Nothing when it cannot connect or the save fails.
        ''' </summary>
        Public Shared Function CreateSoftwareConnection(pid As Guid, principalName As String, machineName As String) As SoftwareConnection

            Dim lastSeen As DateTime = ConvertDateToUTCDate(Now)
            ' This lookup queries the database and merges the result into the cache before
            ' anything else happens.
            Dim connectionRow As DataRow = GetExistingSoftwareConnection(pid, machineName)

            ' Counts add attempts; the loop below stops after five.
            Dim i As Integer = 0

            If Not DatabaseState.CanConnect Then
                Return Nothing
            End If

            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using adapter As DbDataAdapter = CreatePrincipalDataAdapter()
                    adapter.AcceptChangesDuringUpdate = True
                    adapter.AcceptChangesDuringFill = True

                    ' - Check if a connection to the Software already exists
                    ' - Add the software to the table if it doesn't exists
                    While connectionRow Is Nothing AndAlso i < 5
                        If connectionRow Is Nothing Then
                            ' Each pass builds a fresh row. If the add throws ConstraintException
                            ' because the key is already cached, the loop falls back to finding
                            ' that row. If Find also returns Nothing, the next pass tries again.
                            connectionRow = CreateConnectionDataRow(pid, principalName, machineName)
                            ' If another instance is running it might already added that row
                            Try
                                table.Rows.Add(connectionRow)
                            Catch ex As ConstraintException
                                ' check if the row has been added by the previous instance
                                connectionRow = Nothing
                                connectionRow = table.Rows.Find(New Object() {pid, machineName, Global.Valvivio.ApplicationSettings.ApplicationName})
                            End Try
                            i += 1
                        End If
                    End While

                    ' - Update the adapater
                    If connectionRow Is Nothing OrElse connectionRow.RowState = DataRowState.Detached Then
                        Throw New ValvivioDatabaseException("Unable to obtain a software connection")
                    End If

                    SyncLock connectionRow
                        ' A newly added row is still in Added state, so saving it inserts. A row
                        ' found in the cache becomes Modified, so saving it updates.
                        connectionRow("LastSeen") = lastSeen
                        connectionRow("LastLogIn") = lastSeen

                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Return Nothing
                        End Try
                        Try
                            ' When 0 rows are saved, RejectChanges on an Added row removes it from
                            ' the table, and on a Modified row restores the earlier values.
                            Dim rowsUpdated = Save(connectionRow, adapter, connection)
                            If rowsUpdated = 0 Then
                                If connectionRow IsNot Nothing AndAlso connectionRow.RowState <> DataRowState.Detached Then
                                    connectionRow.RejectChanges()
                                End If
                                Return Nothing
                            End If
                            ' We need to accept changes to remove the concurrency flag from that row
                            If connectionRow IsNot Nothing AndAlso connectionRow.RowState = DataRowState.Added Then
                                connectionRow.AcceptChanges()
                            End If
                            Return New SoftwareConnection(connectionRow)
                        Catch exc As SqlException
                            If connectionRow IsNot Nothing AndAlso connectionRow.RowState <> DataRowState.Detached Then
                                connectionRow.RejectChanges()
                            End If
                            Return Nothing
                        End Try
                    End SyncLock
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Returns a detached row that is not yet in the table. SoftwareName and SoftwareVersion
        ''' come from the application settings, so the third key part is always the running
        ''' application. LastSeen and LastLogIn are left for the caller to set.
        ''' </summary>
        Private Shared Function CreateConnectionDataRow(pid As Guid, principalName As String, machineName As String) As DataRow

            Dim connectionRow As DataRow = table.NewRow()
            connectionRow("PrincipalID") = pid
            connectionRow("PrincipalName") = principalName
            connectionRow("MachineName") = machineName
            connectionRow("SoftwareName") = Global.Valvivio.ApplicationSettings.ApplicationName
            connectionRow("SoftwareVersion") = Global.Valvivio.ApplicationSettings.ApplicationVersion
            Return connectionRow

        End Function

        Public Shared Sub RemoveSoftwareConnection(row As DataRow)

            If Not DatabaseState.CanConnect Then
                Return
            End If

            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using adapter As DbDataAdapter = CreatePrincipalDataAdapter()
                    ' Change acceptance is left to the code below, so the row's state after Save
                    ' depends only on the result checked there.
                    adapter.AcceptChangesDuringUpdate = False

                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try

                    ' Marked for deletion only after the open succeeds, so a failed open leaves
                    ' the row untouched.
                    row.Delete()

                    Dim result = Save(row, adapter, connection)
                    ' 0 rows deleted: RejectChanges brings the row back to its prior state.
                    ' Otherwise AcceptChanges completes the removal and detaches the row. Both
                    ' calls are skipped once the row is already detached.
                    If result = 0 Then
                        If row.RowState <> DataRowState.Detached Then
                            row.RejectChanges()
                        End If
                    Else
                        If row.RowState <> DataRowState.Detached Then
                            row.AcceptChanges()
                        End If
                    End If
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Queries the database for one key and merges the result into the cache. If the database
        ''' returns no row, the cached row for that key is removed. Then it returns the cached row,
        ''' or Nothing. When CanConnect is False, only the existing cache is searched.
        ''' </summary>
        Private Shared Function GetExistingSoftwareConnection(pid As Guid, machineName As String) As DataRow
            If DatabaseState.CanConnect Then
                If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                    Return Nothing
                End If

                ' A schema copy to receive the single-row query result before it is merged.
                Dim localTable As DataTable = table.Clone()

                Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                    Using cmd As DbCommand = connection.CreateCommand()
                        cmd.CommandText = "SELECT sc.PrincipalID, sc.MachineName, sc.PrincipalName, sc.LastSeen, sc.LastLogIn, sc.SoftwareVersion, sc.SoftwareName, kp.GivenName as GivenName, kp.Surname as Surname FROM SoftwareConnections sc Join ValvivioPrincipal kp on sc.PrincipalID=kp.ID WHERE sc.[PrincipalID] = @PrincipalID AND sc.[MachineName] = @MachineName AND sc.[SoftwareName] = @SoftwareName"
                        cmd.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", pid))
                        cmd.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, 50, "MachineName", machineName))
                        cmd.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", Global.Valvivio.ApplicationSettings.ApplicationName))

                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                        End Try

                        If connection.State = ConnectionState.Open Then
                            Using adapter As DbDataAdapter = GetNewDataAdapter(cmd)
                                adapter.Fill(localTable)
                            End Using
                        End If
                    End Using
                End Using

                SyncLock table
                    Try
                        ' A ConstraintException from the merge is swallowed, and the lookup below
                        ' still runs.
                        table.Merge(localTable, False)
                    Catch exc As ConstraintException
                    End Try

                    If localTable.Rows.Count = 0 Then
                        ' the row has been removed from the database
                        Dim concurrentRow As DataRow = table.Rows.Find(New Object() {pid, machineName, Global.Valvivio.ApplicationSettings.ApplicationName})
                        If concurrentRow IsNot Nothing Then
                            table.Rows.Remove(concurrentRow)
                        End If
                    End If
                End SyncLock
                If localTable IsNot Nothing Then
                    localTable.Dispose()
                End If
            End If

            ' Needed when CanConnect was False, because the schema check above was skipped.
            If table.Columns.Count = 0 Then
                Return Nothing
            End If

            Return table.Rows.Find(New Object() {pid, machineName, Global.Valvivio.ApplicationSettings.ApplicationName})

        End Function

        ''' <summary>
        ''' Builds a text listing of the other connections: every row except those matching both
        ''' userID and softwareName. Returns an empty string when there are none or when it cannot
        ''' connect.
        ''' </summary>
        Friend Shared Function GetSoftwareConnections(userID As Guid, softwareName As String) As String

            If Not DatabaseState.CanConnect Then
                Return String.Empty
            End If

            Dim results As String = String.Empty
            Dim count As Integer = 0

            ' NOT (A AND B) still returns the same user's connections from other software, and
            ' other users' connections from the same software.
            Dim sqlString As String = "SELECT PrincipalName, SoftwareName " & "FROM SoftwareConnections " & "WHERE NOT (PrincipalID = @PrincipalID AND SoftwareName = @SoftwareName)"

            Using cn As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand(sqlString, cn)
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return String.Empty
                End Try

                cmd.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, userID))
                cmd.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, 50, softwareName))

                Using reader As System.Data.Common.DbDataReader = cmd.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            ' Lists at most ten lines but counts every row read. For example, 13
                            ' rows give 10 listed lines, and the overflow text below receives 3.
                            If count < 10 AndAlso reader("PrincipalName") IsNot Nothing AndAlso reader("SoftwareName") IsNot Nothing Then
                                results = String.Format("{0}{1}     {2} - {3}", results, Environment.NewLine, reader("SoftwareName"), reader("PrincipalName"))
                            End If
                            count += 1
                        End While
                    End If
                End Using
            End Using

            If results <> String.Empty Then
                ' The resource text is used as a format string, with the collected lines as
                ' argument 0.
                results = String.Format(GetResource("ConnectedApplicationsUsers"), results)
                If count > 10 Then
                    results &= String.Format(GetResource("ConnectedApplicationsUsersOver10"), count - 10)
                End If
            End If
            Return results

        End Function

        ''' <summary>
        ''' Empties the database table for all principals, without checking CanConnect first. The
        ''' in-memory cache is not touched until the next Populate.
        ''' </summary>
        Public Shared Sub ClearAllConnections()

            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using cmd As DbCommand = GetNewCommand("TRUNCATE TABLE [SoftwareConnections]", connection)
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' Lets through Delete, Rollback and Commit, and Add only when the row is already
        ''' Unchanged, as with merged or filled rows. A row added through Rows.Add is in Added
        ''' state, so it is reported later by the Commit from AcceptChanges. Change events are
        ''' dropped.
        ''' </summary>
        Private Shared Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)

            If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse e.Action = DataRowAction.Delete OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit Then
                RaiseEvent SoftwareConnectionChanged(sender, e)
            End If

        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Counts from the cache only, without querying the database. The GUID text goes into a
        ''' DataTable filter expression, and Deleted or Detached rows are left out of the count.
        ''' </summary>
        Public Shared Function PrincipalSoftwareConnectionsCount(principalID As Guid) As Integer

            Return table.[Select]([String].Format("PrincipalID='{0}'", principalID.ToString())).Where(Function(r) r.RowState = DataRowState.Unchanged Or r.RowState = DataRowState.Modified Or r.RowState = DataRowState.Added).Count()

        End Function

        ''' <summary>
        ''' Runs an independent query into a new table, not the shared cache. The local name table
        ''' hides the shared field inside this method. Returns Nothing when OpenConnection fails.
        ''' </summary>
        Public Shared Function GetSoftwareConnections() As DataTable

            ' UserName is GivenName and Surname joined by one space. Connections without a
            ' matching principal are excluded by the join.
            Dim sqlString As String = "SELECT GivenName + ' ' + Surname AS UserName, MachineName, LastLogIn, LastSeen, SoftwareName, SoftwareVersion " & "FROM SoftwareConnections JOIN ValvivioPrincipal " & "ON SoftwareConnections.PrincipalID = ValvivioPrincipal.ID "

            Dim table As New DataTable()
            Using cn As DbConnection = GetNewConnection()
                If Not OpenConnection(cn) Then
                    Return Nothing
                End If
                Using cmd As DbCommand = GetNewCommand(sqlString, cn)
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(table)
                    End Using
                End Using
            End Using

            For Each row As DataRow In table.Rows
                ' Dates are stored in UTC and converted here for display. The DirectCast expects a
                ' DateTime in every row.
                row("LastSeen") = ConvertDateFromUTCDate(DirectCast(row("LastSeen"), DateTime))
                row("LastLogIn") = ConvertDateFromUTCDate(DirectCast(row("LastLogIn"), DateTime))
            Next

            Return table

        End Function

#End Region

    End Class

End Namespace
