' Keeps a shared in-memory table of recent device operations in step with the database and reports
' row changes through the OperationChanged event. The shared constructor builds a select-only
' adapter, adds the table and loads its schema, then hooks the table's RowChanged event.
' OperationsPopulate fills a clone of that table, drops cached rows missing from the new result
' and merges the rest in. GetOperations refreshes and then wraps each cached row. The Delete
' methods act on the database directly and leave the cached table alone, and every database step
' returns early while DatabaseState.CanConnect is False.
Imports System.Data
Imports System.Data.Common
Imports Valvivio.DAL.Common

Namespace DAL
Friend Class EPlexOperation

  'members and constructors.
  Private Shared theAdapter As DbDataAdapter
  Private Shared ReadOnly tableName As String = "EPlexOperation"
  ''' <summary>
  ''' Set by the shared constructor; it may exist with no columns if the schema load failed, which
  ''' OperationsPopulate and GetOperations test through Columns.Count.
  ''' </summary>
  Private Shared table As DataTable

  'adapters and commands.
  Shared Sub New()
    theAdapter = CreateServerPackageDataAdapter()
    OperationsCreateTableAndFillSchema()
    ' This must come after OperationsCreateTableAndFillSchema, because that call is what sets the
    ' table field that AddHandler reads.
    AddHandler EPlexOperation.table.RowChanged, AddressOf Row_Changed
  End Sub

#Region "TTable Adapter Creation"

  Private Shared Function CreateServerPackageDataAdapter() As DbDataAdapter

    Dim theServerDataAdapter As DbDataAdapter = GetNewDataAdapter()

    'select, insert, update, delete commands.
    Dim theSelectCommand As DbCommand = GetNewCommand()
    Dim theInsertCommand As DbCommand = GetNewCommand()
    Dim theUpdateCommand As DbCommand = GetNewCommand()
    Dim theDeleteCommand As DbCommand = GetNewCommand()

    '***SELECT***.
    theSelectCommand.CommandText = "SELECT TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, EPlexDoor.ID AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress " &
                                   "FROM TRANSACTIONS Trans WITH (NOLOCK) " &
                                   "INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID " &
                                   "INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID " &
                                   "INNER JOIN EPlexDoor WITH (NOLOCK) ON EPlexDoor.Device_ID = TD.DeviceID " &
                                   "INNER JOIN DoorGroup DG WITH (NOLOCK) ON DG.ID = EPlexDoor.DoorGroup_ID " &
                                   "INNER JOIN ValvivioPrincipalWorkingSites KPS WITH (NOLOCK) ON KPS.Site_ID = DG.Site_ID " &
                                   "WHERE EPlexDoor.Deleted = 0 " &
                                   "AND TD.ResponseDateTime > @DateTime " &
                                   "AND Trans.OPERATIONID >= 72 " &
                                   "AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " &
                                   "AND KPS.Session_ID = @Session_ID " &
                                   "UNION " &
                                   "SELECT TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, NULL AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress " &
                                   "FROM TRANSACTIONS Trans WITH (NOLOCK) " &
                                   "INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID " &
                                   "INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID " &
                                   "WHERE td.DeviceID = 0 " &
                                   "AND Trans.OPERATIONID >= 72 " &
                                   "AND TD.ResponseDateTime > @DateTime " &
                                   "ORDER BY TD.TransactionDeviceID DESC"
    ' The first UNION branch keeps non-deleted doors whose door group's site is linked to the
    ' current principal and session; the second takes transactions with DeviceID 0, which have no
    ' door and so return NULL for EPlexDoor_ID. Both need OPERATIONID of at least 72 and a
    ' response newer than @DateTime, and UNION drops repeated rows.
    theSelectCommand.Connection = GetNewConnection()
    theSelectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    theSelectCommand.Parameters.Add(CreateParameter("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    theSelectCommand.Parameters.Add(CreateParameter("@DateTime", Enums.DbDataType.DateTime, 8, "[DateTime]", DataRowVersion.Current, False, ParameterDirection.Input))
    theServerDataAdapter.SelectCommand = theSelectCommand

    'insert, update, delete commands.

    'Return.
    Return theServerDataAdapter

  End Function

#End Region 'ServerPackage

#Region "Off Server Package"

  Public Shared Event OperationChanged(ByVal e As DataRowChangeEventArgs)

  ''' <summary>
  ''' Returns True once the cached table is refreshed. False means the cached table is left as it
  ''' was, because the server was unreachable, the schema could not be loaded, the connection failed
  ''' or Fill threw.
  ''' </summary>
  Public Shared Function OperationsPopulate(Optional ByVal KeepChanges As Boolean = False) As Boolean

    'if the server is unavailable or during server login we cannot try to populate, so return false.
    If DatabaseState.CanConnect = False Then Return False

    'if the table has no columns, try to fill the schema.
    If table.Columns.Count = 0 AndAlso OperationsFillSchema() = False Then Return False

    'initialize the new table.
    Dim newTable As DataTable = ds.Tables(tableName).Clone
    ' The command and its parameters are shared by every caller, so the lock stops one thread from
    ' overwriting parameter values before another thread's Fill runs. Returning inside the block
    ' releases the lock.
    SyncLock theAdapter.SelectCommand

      'fill newtable using adapter.
      theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
      ' Both casts fail unless the thread's current principal is a ValvivioPrincipal.
      theAdapter.SelectCommand.Parameters("@Session_ID").Value = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).SessionID
      ' Looks back five minutes in UTC: at 14:30:00 UTC the value holds 14:25:00, so only device
      ' responses after 14:25:00 are read.
      theAdapter.SelectCommand.Parameters("@DateTime").Value = Format(Date.UtcNow.AddMinutes(-5), "yyyy-MM-dd HH:mm:ss")
      If OpenConnection(theAdapter.SelectCommand.Connection) = False Then Return False
      Try
        theAdapter.Fill(newTable)
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString)
        Return False
      Finally
        ' Closing in Finally frees the shared connection even when Fill throws, so the next call
        ' can open it again.
        theAdapter.SelectCommand.Connection.Close()
      End Try

    End SyncLock

    ' Holding the table lock over both removal and merge keeps GetOperations from reading the
    ' table between the two steps.
    SyncLock ds.Tables(tableName)
    'remove rows from ds if they don't exist in newTable.
    For Each row As DataRow In ds.Tables(tableName).AsEnumerable.ToArray
      If newTable.Rows.Find(row("TransactionDeviceID")) Is Nothing Then
        ' This is raised before removal, so handlers still get the row with its values.
        ' Row_Changed does not forward the Delete action, so listeners learn of dropped rows here.
        RaiseEvent OperationChanged(New DataRowChangeEventArgs(row, DataRowAction.Delete))
        ' Taking the same lock again is allowed because SyncLock is reentrant for the thread that
        ' holds it.
        SyncLock ds.Tables(tableName)
        ds.Tables(tableName).Rows.Remove(row)
        End SyncLock
      End If
    Next

    'merge updated values into ds.
      ' With preserveChanges False, incoming values overwrite cached ones. Rows are matched on
      ' TransactionDeviceID, and unmatched rows are added.
      ds.Tables(tableName).Merge(newTable, False)
    End SyncLock

    'return.
    Return True

  End Function

  ''' <summary>
  ''' Refreshes first but ignores whether the refresh succeeded, so stale rows may be returned. The
  ''' result is a snapshot taken under the table lock.
  ''' </summary>
  Public Shared Function GetOperations() As IEnumerable(Of Valvivio.EPlexOperation)

    'update the table.
    OperationsPopulate()

    'if table doesn't have any columns, return an empty enumerable.
    If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.EPlexOperation)()

    'if it does, return the proper values.
    SyncLock ds.Tables(tableName)
      Return (From row In ds.Tables(tableName).Rows Select New Valvivio.EPlexOperation(row)).ToArray
    End SyncLock

  End Function

  'methods-sources.
  Private Shared Sub OperationsCreateTableAndFillSchema()
    table = ds.Tables.Add(tableName)
    OperationsFillSchema()
  End Sub
  ''' <summary>
  ''' OperationsPopulate calls this again while the table has no columns. TOP 0 returns column
  ''' metadata without rows.
  ''' </summary>
  Friend Shared Function OperationsFillSchema() As Boolean

    'init.
    If DatabaseState.CanConnect = False Then Return False

    'fill schema of table.
    Using table_Connection As DbConnection = GetNewConnectionNoSQLServerCheck(), _
      table_Adapter As DbDataAdapter = GetNewDataAdapter("SELECT TOP 0 TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, EPlexDoor.ID AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress FROM TRANSACTIONS Trans WITH (NOLOCK) INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID INNER JOIN EPlexDoor WITH (NOLOCK) ON EPlexDoor.Device_ID = TD.DeviceID FOR BROWSE ", table_Connection)

      'open connection.
      Try
        table_Connection.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString)
        ' Clearing CanConnect makes later populate, schema and delete calls return at once while
        ' it stays False.
        DatabaseState.CanConnect = False
        Return False
      End Try

      'fill the schema.
      Try
        ' A failure here returns False without logging and leaves CanConnect unchanged.
        table_Adapter.FillSchema(table, SchemaType.Source)
        Dim pkeys(1) As DataColumn
        pkeys(0) = table.Columns("TransactionDeviceID")
        ' TransactionDeviceID becomes the key that Rows.Find and Merge use to match rows.
        table.PrimaryKey = pkeys
        ' The schema query joins EPlexDoor with INNER JOIN, so this column loads as non-nullable.
        ' The select's second branch returns NULL there, and Fill would reject those rows without
        ' this change.
        table.Columns("EPlexDoor_ID").AllowDBNull = True
      Catch ex As Exception
        Return False
      End Try

    End Using

    'return.
    Return True

  End Function

  Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
    ' Add passes only when the new row is already Unchanged. Change, Commit and Rollback always
    ' pass. Other actions, Delete among them, do not.
    If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit OrElse e.Action = DataRowAction.Change Then
      RaiseEvent OperationChanged(e)
    End If
  End Sub

#End Region

#Region "Database Only Edit"

  ''' <summary>
  ''' Empties all three transaction tables without a filter. Only a failure to open the connection
  ''' is caught; an error from ExecuteNonQuery reaches the caller.
  ''' </summary>
  Friend Shared Sub Delete()

    'if we cannot connect then exit.
    If DatabaseState.CanConnect = False Then Return

    'variables.
    Dim commandText As String = "DELETE FROM TRANSACTIONS; " & _
                                "DELETE FROM TransactionRequest; " & _
                                "DELETE FROM TransactionDevice;"

    Using connection As DbConnection = GetNewConnection(), _
          command As DbCommand = GetNewCommand(commandText, connection)

      'open connection.
      Try
        connection.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString)
        DatabaseState.CanConnect = False
        Return
      End Try

      'execute the command.
      command.ExecuteNonQuery()

    End Using

  End Sub

  ''' <summary>
  ''' The device rows are deleted last because the first two statements find their targets by
  ''' joining through TransactionDevice. Deleting those rows first would leave the other rows in
  ''' place.
  ''' </summary>
  Friend Shared Sub Delete(ByVal door As Valvivio.EPlexDoor)

    'if we cannot connect then exit.
    If DatabaseState.CanConnect = False Then Return

    'variables.
    Dim commandText As String = "DELETE FROM Trans " & _
                                "FROM TRANSACTIONS Trans " & _
                                "INNER JOIN TransactionDevice TD ON TD.TransactionRequestID = Trans.TransactionRequestID " & _
                                "WHERE TD.DeviceID = @DeviceID; " & _
                                "DELETE FROM TR " & _
                                "FROM TransactionRequest TR " & _
                                "INNER JOIN TransactionDevice TD ON TD.TransactionRequestID = TR.TransactionRequestID " & _
                                "WHERE TD.DeviceID = @DeviceID; " & _
                                "DELETE FROM TransactionDevice WHERE DeviceID = @DeviceID;"

    Using connection As DbConnection = GetNewConnection(), _
          command As DbCommand = GetNewCommand(commandText, connection)

      ' door.DeviceID is the value the select matches to EPlexDoor.Device_ID, so these are the
      ' transactions the select's first branch reports for that door.
      command.Parameters.Add(CreateParameterWithValue("@DeviceID", Enums.DbDataType.Int, 4, door.DeviceID))

      'open connection.
      Try
        connection.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString)
        DatabaseState.CanConnect = False
        Return
      End Try

      'execute the command.
      command.ExecuteNonQuery()

    End Using

  End Sub

#End Region

End Class
End Namespace
