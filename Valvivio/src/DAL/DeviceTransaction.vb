' Keeps the DeviceTransaction rows of a shared data set in step with the database, one
' TransactionSettings ID at a time, and answers lookups about which settings a device and
' transaction type are attached to. A single shared data adapter, built once in the shared
' constructor, reads rows by settings ID and writes them through two stored procedures and a plain
' DELETE. Local deletions are remembered as detached copies in deletedTransactionDevices.
' Populate, Add, RejectChanges, AcceptChanges and the existence checks use them to tell a pending
' local delete from a row removed on the server. Populate merges server rows into the local table
' and reports removed and newly found rows through RowDeletedEvent and RowAddedEvent, and the
' methods that open their own connection first check DatabaseState.CanConnect and clear it when
' the open fails.
Imports System.Data.Common
Imports Valvivio.Controls
Imports Valvivio.Enums
Imports Valvivio.UserControls

Namespace DAL
    ''' <summary>
    ''' All members are Shared, so the adapter, the schema table and the pending-delete list exist
    ''' once and are shared by every caller of this class.
    ''' </summary>
    Friend Class DeviceTransaction

        ''' <summary>
        ''' Detached copies of rows passed to Delete, kept until Add, RejectChanges, AcceptChanges
        ''' or Populate drops them; while they sit here their RowState is Detached, so the RowState
        ''' &lt;&gt; Deleted filters applied to this list do not exclude them.
        ''' </summary>
        Protected Shared deletedTransactionDevices As List(Of DataRow)

        ''' <summary>
        ''' Built once by CreateDataAdapter; Populate locks its SelectCommand while setting the
        ''' parameter and filling, because the command and its connection are shared by all callers.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter

        ''' <summary>
        ''' Used both as the DataTable name inside ds and for the schema; the SQL strings below
        ''' spell the table name out literally, so renaming it means changing both.
        ''' </summary>
        Protected Shared tableName As String = "DeviceTransaction"

        ''' <summary>
        ''' Only its column count is checked, as a sign that the schema could be loaded; row data is
        ''' always read from ds.Tables(tableName) instead.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' Raised by Populate after the merge, once per newer server row whose device and
        ''' transaction type had no local row for that settings ID.
        ''' </summary>
        Public Shared Event RowAddedEvent(ByVal row As DataRow, e As EventArgs)
        ''' <summary>
        ''' Raised by Populate just before a local row or a pending-delete copy is dropped because
        ''' the server no longer has its key.
        ''' </summary>
        Public Shared Event RowDeletedEvent(ByVal id As Guid, transactionSettingsID As Guid, e As EventArgs)

        ''' <summary>
        ''' Runs once before the first use of any member; the adapter is built before the schema is
        ''' read, and the pending-delete list starts empty.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateDataAdapter()

            table = CreateTableAndFillSchema(tableName)

            deletedTransactionDevices = New List(Of DataRow)
        End Sub

        ''' <summary>
        ''' Only the select command gets its own connection here; insert and update go through
        ''' stored procedures, and delete is plain SQL keyed on the original ID.
        ''' </summary>
        Private Shared Function CreateDataAdapter() As DbDataAdapter
            Dim dataAdapter As DbDataAdapter = GetNewDataAdapter()

            Dim selectCommand As DbCommand = GetNewCommand()
            selectCommand.CommandText =
                "SELECT * FROM DeviceTransaction WHERE TransactionSettings_ID = @TransactionSettings_ID ORDER BY TransactionType"
            ' This connection is opened and closed around each Fill in Populate rather than kept
            ' open.
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(
                CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            dataAdapter.SelectCommand = selectCommand


            Dim insertCommand As DbCommand = GetNewCommand()
            insertCommand.CommandText = "InsertDeviceTransaction"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' Insert sends every column except RowVersion, taking each value from the row's
            ' Current version.
            insertCommand.Parameters.Add(
                CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Parent_ID", DbDataType.UniqueIdentifier, 16, "Parent_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TransactionType", DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, False, ParameterDirection.Input))
            dataAdapter.InsertCommand = insertCommand

            Dim updateCommand As DbCommand = GetNewCommand()
            updateCommand.CommandText = "UpdateDeviceTransaction"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Device_ID", DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Parent_ID", DbDataType.UniqueIdentifier, 16, "Parent_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@TransactionType", DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Original_ID and Original_RowVersion come from the row's Original version, so an
            ' update still targets the row as it was last accepted even if its ID changed locally;
            ' RowVersion travels as an 8-byte binary value.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            dataAdapter.UpdateCommand = updateCommand

            Dim deleteCommand As DbCommand = GetNewCommand()
            ' Delete matches on the original ID only; no RowVersion is sent for deletes.
            deleteCommand.CommandText = "DELETE FROM DeviceTransaction WHERE ID = @Original_ID"
            deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            dataAdapter.DeleteCommand = deleteCommand

            Return dataAdapter
        End Function

        ''' <summary>
        ''' Reconciles the local rows of one settings ID with the server in three steps: fetch into
        ''' a clone, drop local rows and pending-delete copies whose key the server no longer has,
        ''' then merge server rows newer than the highest local RowVersion. keepChanges together
        ''' with wasModifiedIDs spares locally modified rows from the drop step. Nothing happens
        ''' when CanConnect is False or the schema cannot be filled.
        ''' </summary>
        Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModifiedIDs As List(Of Guid) = Nothing)
            If (DatabaseState.CanConnect) Then

                ' FillSchema is retried only while the shared table still has no columns; if it
                ' fails the local data is left untouched.
                If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

                ' Clone copies the schema, including the primary key that Rows.Find relies on
                ' below, but none of the rows.
                Dim fetchedTable As DataTable = ds.Tables(tableName).Clone

                ' The lock spans setting the parameter, opening and filling, so two callers cannot
                ' swap each other's settings ID on the shared command.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ' An open failure marks the database unreachable, so this method and the
                        ' lookup methods return early until CanConnect is set again.
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    Try
                        theAdapter.Fill(fetchedTable)
                    Finally
                        ' Finally closes the connection even when Fill throws; the exception
                        ' itself still propagates to the caller.
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock


                Dim allDeviceTransactionDevicesDataRows As System.Collections.Generic.IEnumerable(Of System.Data.DataRow)
                ' These LINQ queries are deferred: each enumeration re-reads ds, so later uses see
                ' the rows removed in the loop below.
                allDeviceTransactionDevicesDataRows = From row As DataRow In ds.Tables(tableName).Rows
                Dim allMatchingDeviceTransactionDevicesDataRows As System.Collections.Generic.IEnumerable(Of System.Data.DataRow)
                allMatchingDeviceTransactionDevicesDataRows = From row In allDeviceTransactionDevicesDataRows
                                                              Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionSettings_ID"), transactionSettingsID)


                Dim allAddedDeviceTransactionDevicesDataRows As IEnumerable(Of DataRow)
                ' Rows.Find throws unless the key array matches the table's primary key, so that
                ' key must be TransactionSettings_ID, Device_ID and TransactionType in that order.
                ' Rows not in the Added state whose key the server lacks count as removed on the
                ' server; locally added rows are kept because they have not been saved yet.
                allAddedDeviceTransactionDevicesDataRows = From row In allMatchingDeviceTransactionDevicesDataRows
                                                           Where row.RowState <> DataRowState.Added AndAlso fetchedTable.Rows.Find(New Object() {transactionSettingsID,
                                                                                                                                               row("Device_ID"),
                                                                                                                                               row("TransactionType")}) Is Nothing

                Dim allRowsToRetain As System.Collections.Generic.List(Of DataRow)
                allRowsToRetain = New List(Of DataRow)(From row In allAddedDeviceTransactionDevicesDataRows Select row)


                ' Pending-delete copies are also dropped when the server has no row with this
                ' settings ID and the copy's device and type; the copy's own settings ID is not
                ' checked here.
                allRowsToRetain.AddRange(From allDeleteDeviceTransactionDevice As DataRow In deletedTransactionDevices
                                         Where fetchedTable.Rows.Find(New Object() {transactionSettingsID,
                                                                                 allDeleteDeviceTransactionDevice("Device_ID"),
                                                                                 allDeleteDeviceTransactionDevice("TransactionType")}) Is Nothing
                                         Select allDeleteDeviceTransactionDevice)
                For Each deviceTransactionDeviceDataRow In allRowsToRetain

                    Dim deviceTransactionDeviceDataRow1 = deviceTransactionDeviceDataRow
                    ' Finds a pending-delete copy with the same ID; for entries taken from
                    ' deletedTransactionDevices this is the entry itself.
                    Dim nextDeviceTransactionDeviceDataRow = deletedTransactionDevices.FirstOrDefault(Function(dt) Object.Equals(dt("ID"), deviceTransactionDeviceDataRow1("ID")))

                    ' check if keepChanges is true and if this device transaction device was changed


                    Dim wasModified As Boolean = If(Not wasModifiedIDs Is Nothing AndAlso wasModifiedIDs.Count, wasModifiedIDs.Contains(deviceTransactionDeviceDataRow("ID")), False)

                    ' A row is kept only when keepChanges is True, its ID is in wasModifiedIDs and
                    ' it has no pending-delete copy; every other row is reported through
                    ' RowDeletedEvent. wasModified is False when the list is Nothing or empty,
                    ' since its Count is read as a Boolean. Example: keepChanges True, ID listed,
                    ' no copy → kept with no event.
                    If Not (keepChanges AndAlso wasModified AndAlso nextDeviceTransactionDeviceDataRow Is Nothing) Then
                        RaiseEvent RowDeletedEvent(deviceTransactionDeviceDataRow("ID"), transactionSettingsID, New EventArgs)
                        ' When a copy exists only the copy is forgotten and any table row with
                        ' that ID stays as it is; otherwise the row itself is removed from the
                        ' table.
                        If Not nextDeviceTransactionDeviceDataRow Is Nothing Then
                            deletedTransactionDevices.Remove(nextDeviceTransactionDeviceDataRow)
                        Else
                            SyncLock ds.Tables(tableName)
                            ' Rows.Remove detaches the row instead of marking it Deleted, so no
                            ' DELETE is sent later for a row the server already lacks.
                            ds.Tables(tableName).Rows.Remove(deviceTransactionDeviceDataRow)
                            End SyncLock
                        End If

                    End If


                Next

                Dim rowVersion As Long
                ' allMatching is re-enumerated here, so the maximum covers only the rows left
                ' after the removals above.
                rowVersion = Common.GetMaxRowVersion(allMatchingDeviceTransactionDevicesDataRows)

                ' Only server rows whose RowVersion compares greater than that maximum are merged.
                ' Example: local rows at 100 and 103 and server rows at 103 and 107 give a maximum
                ' of 103, so only the 107 row is imported.
                Dim newAllDeviceTransactionDeficesDataRows As List(Of DataRow) = New List(Of DataRow)(From dtd In fetchedTable
                                                                                                      Where TimestampOperators.Compare(dtd.Item("RowVersion"), rowVersion) > 0)

                Dim newDataTable As DataTable = ds.Tables(tableName).Clone
                Dim idsFromTheServer As List(Of Guid) = New List(Of Guid)

                For Each t In newAllDeviceTransactionDeficesDataRows
                    ' A newer server row with no local row of the same device and transaction type
                    ' is new to this client, and its ID is kept for RowAddedEvent; one that
                    ' matches a local row just updates it through the merge by primary key.
                    If allMatchingDeviceTransactionDevicesDataRows.FirstOrDefault(Function(x) Object.Equals(t.Item("Device_ID"), x.Item("Device_ID")) AndAlso
                                                                                      Convert.ToInt32(t.Item("TransactionType")) = Convert.ToInt32(x.Item("TransactionType")) AndAlso
                                                                                      Object.Equals(t.Item("TransactionSettings_ID"), transactionSettingsID)) Is Nothing Then idsFromTheServer.Add(t.Item("ID"))
                    ' ImportRow keeps the row's state and values, so the merge treats it like any
                    ' other fetched row.
                    newDataTable.ImportRow(t)
                Next

                SyncLock ds.Tables(tableName)
                    ' With preserveChanges False, server values overwrite local ones for rows with
                    ' the same primary key; columns absent from ds are ignored.
                    If newDataTable.Rows.Count > 0 Then ds.Merge(newDataTable, False, MissingSchemaAction.Ignore)

                End SyncLock

                If idsFromTheServer.Count > 0 Then


                    ' Looked up after the merge so the events carry the rows that now live in ds,
                    ' not the copies in newDataTable.
                    Dim addedDeviceTransactions As IEnumerable(Of DataRow) = From r As DataRow In ds.Tables(tableName).Rows
                                                                             Where r.RowState <> DataRowState.Deleted AndAlso idsFromTheServer.Contains(r.Item("ID"))
                                                                             Select r


                    For Each row In addedDeviceTransactions

                        RaiseEvent RowAddedEvent(row, New EventArgs)

                    Next
                End If


            End If


        End Sub

        ''' <summary>
        ''' Highest RowVersion stored for the settings ID, as computed by Common.GetMaxRowVersion
        ''' for this table and column.
        ''' </summary>
        Public Shared Function GetMaxRowVersion(ByVal transactionsettingsID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "TransactionSettings_ID", transactionsettingsID)
        End Function

        ''' <summary>
        ''' Calls Populate first so the result reflects the server; returns an empty sequence when
        ''' CanConnect is False or the schema never loaded. Each item wraps one table row together
        ''' with the given settings object.
        ''' </summary>
        Public Shared Function GetDeviceTransactions(ByVal transactionSettings As Valvivio.TransactionSettings) As IEnumerable(Of Valvivio.DeviceTransaction)
            If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Valvivio.DeviceTransaction)
            Populate(transactionSettings.ID)

            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.DeviceTransaction)


            Dim allDeviceTransactionDevicesDataRows As System.Data.EnumerableRowCollection(Of System.Data.DataRow) = From row As DataRow In ds.Tables(tableName)
                                                                                                                      Where row.RowState <> DataRowState.Deleted
            Dim allMatchingDeviceTransactionDevicesDataRows As System.Data.EnumerableRowCollection(Of System.Data.DataRow) = From row In allDeviceTransactionDevicesDataRows
                                                                                                                              Where Object.Equals(row("TransactionSettings_ID"), transactionSettings.ID)

            ' The query is deferred, so each enumeration builds new Valvivio.DeviceTransaction
            ' objects from the table as it is at that moment.
            Dim allDeviceTransactionsDataRow As IEnumerable(Of Valvivio.DeviceTransaction) = From row In allMatchingDeviceTransactionDevicesDataRows
                                                                                            Select New Valvivio.DeviceTransaction(row, transactionSettings)


            Return allDeviceTransactionsDataRow
        End Function

        ''' <summary>
        ''' Returns a detached row with a fresh ID; it is not in the table until Add is called, and
        ''' DeviceType and Parent_ID are left unset.
        ''' </summary>
        Public Shared Function Create(ByVal transactionSettingsID As Guid, deviceID As Guid, transaction As [Enum]) As DataRow
            Dim newRow As DataRow = ds.Tables(tableName).NewRow()
            newRow("ID") = Guid.NewGuid
            newRow("TransactionSettings_ID") = transactionSettingsID
            newRow("Device_ID") = deviceID
            newRow("TransactionType") = transaction


            Return newRow
        End Function

        ''' <summary>
        ''' Copies every column into a new detached row before DeleteRow runs, since a deleted row's
        ''' current values can no longer be read; the copy lets later calls match the device, type
        ''' and settings ID of the pending delete.
        ''' </summary>
        Public Shared Sub Delete(ByVal row As DataRow)


            Dim copiedRow = ds.Tables(tableName).NewRow()


            For Each col In ds.Tables(tableName).Columns
                copiedRow(col) = row(col)
            Next

            deletedTransactionDevices.Add(copiedRow)


            DeleteRow(row)

        End Sub

        ''' <summary>
        ''' Deletes every row of one settings ID on the server inside the caller's transaction,
        ''' using its connection, and returns the number of rows affected; the local data set is not
        ''' changed.
        ''' </summary>
        Public Shared Function Delete(transaction As DbTransaction, ByVal transactionSettingsID As Guid) As Integer
            Dim ret As Integer

            Using command = GetNewCommand("DELETE FROM DeviceTransaction WHERE TransactionSettings_ID = @TransactionSettings_ID",
                                          transaction.Connection)
                ' The command must be enlisted in the transaction that already holds this
                ' connection, or executing it fails.
                command.Transaction = transaction

                command.Parameters.Add(CreateParameterWithValue("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16,
                                                                transactionSettingsID))

                ret = command.ExecuteNonQuery
            End Using

            Return ret
        End Function

        ''' <summary>
        ''' Primary-key lookup in the local table; returns Nothing when no row has that settings ID,
        ''' device and type.
        ''' </summary>
        Public Shared Function Find(ByVal transactionSettingsID As Guid, ByVal deviceID As Guid, ByVal transactionType As Integer) As DataRow
            Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, deviceID, transactionType})
        End Function

        ''' <summary>
        ''' A detached row that still has an Original version is put back into the table first, so
        ''' it is part of the table when Common.Save runs.
        ''' </summary>
        Public Shared Overloads Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)

            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Applies the single-row re-attach rule to each row before the whole batch is handed to
        ''' Common.Save.
        ''' </summary>
        Public Shared Overloads Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            For Each deviceRow In rows
                If deviceRow.RowState = DataRowState.Detached AndAlso deviceRow.HasVersion(DataRowVersion.Original) Then ds.Tables(
                    tableName).Rows.Add(deviceRow)
            Next

            Common.Save(rows, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' When any pending-delete copy matches the row's device, type and this settings ID, the
        ''' whole deletedTransactionDevices list is emptied, copies for other settings included,
        ''' before the row's changes are accepted.
        ''' </summary>
        Public Shared Overloads Sub AcceptChanges(ByVal row As DataRow, transactionSettingsID As Guid)
            If deletedTransactionDevices.Where(Function(r As DataRow)
                                                   Return r.RowState <> DataRowState.Deleted AndAlso
                                                        Object.Equals(row("Device_ID"), r("Device_ID")) AndAlso
                                                        Convert.ToInt32(row("TransactionType")) = Convert.ToInt32(r("TransactionType")) AndAlso
                                                        transactionSettingsID = r("TransactionSettings_ID")
                                               End Function).Count > 0 Then

                ' ToArray takes a snapshot so entries can be removed from the list while looping.
                For Each deletedTransactionDevice In deletedTransactionDevices.ToArray
                    deletedTransactionDevices.Remove(deletedTransactionDevice)

                Next

            End If

            Call Common.AcceptChanges(row)
        End Sub

        ''' <summary>
        ''' With at least one row, any pending-delete copy for this settings ID empties the whole
        ''' list; an empty array leaves the list alone and only calls Common.AcceptChanges.
        ''' </summary>
        Public Shared Overloads Sub AcceptChanges(ByVal rows() As DataRow, transactionSettingsID As Guid)


            If rows.Count > 0 Then
                If deletedTransactionDevices.Where(Function(r As DataRow)
                                                       Return r.RowState <> DataRowState.Deleted AndAlso r("TransactionSettings_ID") = transactionSettingsID
                                                   End Function).Count > 0 Then

                    For Each deletedTransactionDevice In deletedTransactionDevices.ToArray
                        deletedTransactionDevices.Remove(deletedTransactionDevice)

                    Next

                End If
            End If


            Call Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Re-adding a device and transaction type that was deleted for the same settings ID
        ''' cancels its pending-delete copy, so Populate and the existence checks no longer treat it
        ''' as deleted.
        ''' </summary>
        Public Shared Sub Add(ByVal row As DataRow)

            Dim rowsToRetain = (From deletedRow In deletedTransactionDevices
                                Where deletedRow.RowState <> DataRowState.Deleted AndAlso
                                     Object.Equals(row("Device_ID"), deletedRow("Device_ID")) AndAlso
                                     row("TransactionType") = deletedRow("TransactionType") AndAlso
                                     row("TransactionSettings_ID") = deletedRow("TransactionSettings_ID")
                                Select deletedRow)

            ' ToList materialises the matches first, because removing from the list while the
            ' deferred query is still reading it would throw.
            For Each rowList As DataRow In rowsToRetain.ToList
                deletedTransactionDevices.Remove(rowList)
            Next

            AddRow(row, tableName)
        End Sub

        ''' <summary>
        ''' Only drops pending-delete copies for the row's device, type and settings ID; the row's
        ''' own values are not reverted here.
        ''' </summary>
        Public Shared Shadows Sub RejectChanges(ByVal row As DataRow)

            Dim rowsToRetain = (From deletedRow In deletedTransactionDevices
                                Where deletedRow.RowState <> DataRowState.Deleted AndAlso
                                     Object.Equals(row("Device_ID"), deletedRow("Device_ID")) AndAlso
                                     row("TransactionType") = deletedRow("TransactionType") AndAlso
                                     row("TransactionSettings_ID") = deletedRow("TransactionSettings_ID")
                                Select deletedRow)

            If rowsToRetain.Count > 0 Then


                For Each rowList As DataRow In rowsToRetain.ToList
                    deletedTransactionDevices.Remove(rowList)
                Next

            End If
        End Sub

        ''' <summary>
        ''' Returns the settings ID a device and transaction type are attached to, or Guid.Empty. A
        ''' pending-delete copy for the pair returns Guid.Empty at once; otherwise the first local
        ''' match is the starting value and database rows replace it. Because a reader row is taken
        ''' whenever it differs, the last database row wins: local A with database rows B then A
        ''' returns A, and no database rows keeps the local value.
        ''' </summary>
        Public Shared Function CheckIfDeviceTransactionExists(ByVal device As Device, ByVal transactionType As [Enum]) As Guid
            If Not DatabaseState.CanConnect Then Return Nothing

            ' first run our local data set

            Dim allTransactionSettings As New Guid
            Dim allDeviceTransactionsDataRows As IEnumerable(Of DataRow) = From row As DataRow In deletedTransactionDevices
                                                                           Where row.RowState <> DataRowState.Deleted AndAlso
                                                                                Object.Equals(device.ID, row("Device_ID")) AndAlso
                                                                                Convert.ToInt32(transactionType) = row("TransactionType")

            If allDeviceTransactionsDataRows.Count > 0 Then Return allTransactionSettings

            Dim allMatchingDeviceTransactionsDataRows As IEnumerable(Of DataRow) = From row As DataRow In ds.Tables(tableName).Rows
                                                                                   Where row.RowState <> DataRowState.Deleted AndAlso
                                                                                        Object.Equals(row("Device_ID"), device.ID) AndAlso
                                                                                        Convert.ToInt32(transactionType) = row("TransactionType")

            If allMatchingDeviceTransactionsDataRows.Count > 0 Then
                ' Only the first local match is used, in table order.
                allTransactionSettings = allMatchingDeviceTransactionsDataRows(0).Item("TransactionSettings_ID")
            End If


            ' Now run the database and get the transaction settings, if any

            Using connection As DbConnection = GetNewConnection()

                Using command As DbCommand = GetNewCommand()
                    command.CommandText = "SELECT * FROM DeviceTransaction WHERE Device_ID = @Device_ID and TransactionType = @TransactionType"
                    command.Connection = connection

                    command.Parameters.Add(CreateParameterWithValue("@Device_ID", Enums.DbDataType.UniqueIdentifier, 16, device.ID))
                    command.Parameters.Add(CreateParameterWithValue("@TransactionType", Enums.DbDataType.Int, 4, transactionType))

                    Try
                        connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        ' Return Nothing in a Guid function yields Guid.Empty, the same result as
                        ' finding no match.
                        Return Nothing
                    End Try

                    Using dataReader As DbDataReader = command.ExecuteReader()
                        If dataReader.HasRows Then
                            While dataReader.Read()
                                If allTransactionSettings = Nothing OrElse Not Object.Equals(allTransactionSettings, dataReader("TransactionSettings_ID")) Then allTransactionSettings = dataReader("TransactionSettings_ID")
                            End While
                        End If
                    End Using
                End Using
            End Using
            Return allTransactionSettings
        End Function

        ''' <summary>
        ''' Decides whether a device transaction counts as already attached. A pending-delete copy,
        ''' CanConnect being False (Nothing becomes False), an open failure or no attachment
        ''' anywhere gives False; attachment to settings other than the parent's gives True.
        ''' </summary>
        Public Shared Function CheckIfDeviceTransactionExists(ByVal deviceTransaction As Valvivio.DeviceTransaction, ByVal transaction As [Enum], ByVal recentlyAdded As Boolean) As Boolean
            If Not DatabaseState.CanConnect Then Return Nothing

            ' first run our local data set

            Dim allTransactionSettings As New Guid
            Dim allDeviceTransactionsDataRows As IEnumerable(Of DataRow) = From row As DataRow In deletedTransactionDevices
                                                                           Where row.RowState <> DataRowState.Deleted AndAlso
                                                                                Object.Equals(deviceTransaction.Device.ID, row("Device_ID")) AndAlso
                                                                                Convert.ToInt32(transaction) = row("TransactionType")

            If allDeviceTransactionsDataRows.Count > 0 Then Return False

            Dim allMatchingDeviceTransactionsDataRows As IEnumerable(Of DataRow) = From row As DataRow In ds.Tables(tableName).Rows
                                                                                   Where row.RowState <> DataRowState.Deleted AndAlso
                                                                                        Object.Equals(row("Device_ID"), deviceTransaction.Device.ID) AndAlso
                                                                                        Convert.ToInt32(transaction) = row("TransactionType")

            If allMatchingDeviceTransactionsDataRows.Count > 0 Then
                allTransactionSettings = allMatchingDeviceTransactionsDataRows(0).Item("TransactionSettings_ID")
            End If

            Dim foundOther As Boolean = False

            ' Now run the database and get the transaction settings, if any
            Using connection As DbConnection = GetNewConnection()

                Using command As DbCommand = GetNewCommand()
                    command.CommandText = "SELECT * FROM DeviceTransaction WHERE Device_ID = @Device_ID and TransactionType = @TransactionType"
                    command.Connection = connection

                    command.Parameters.Add(CreateParameterWithValue("@Device_ID", Enums.DbDataType.UniqueIdentifier, 16, deviceTransaction.Device.ID))
                    command.Parameters.Add(CreateParameterWithValue("@TransactionType", Enums.DbDataType.Int, 4, transaction))


                    Try
                        connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return False
                    End Try


                    Using dataReader As DbDataReader = command.ExecuteReader()
                        If dataReader.HasRows Then

                            ' foundOther is True whenever the database has any row for this device
                            ' and type, whatever settings ID it belongs to.
                            foundOther = dataReader.HasRows
                            While dataReader.Read()
                                If allTransactionSettings = Nothing OrElse Not Object.Equals(allTransactionSettings, dataReader("TransactionSettings_ID")) Then allTransactionSettings = dataReader("TransactionSettings_ID")
                            End While
                        End If
                    End Using
                End Using
            End Using

            ' Check if our result indicates this was never attached to a trigger of any kind...
            ' ... In our case this is equal to the parent id of the device transaction
            If Object.Equals(allTransactionSettings, Guid.Empty) Then Return False

            ' Check if this is a device transaction ROW for this particular trigger or event...
            If Object.Equals(allTransactionSettings, deviceTransaction.Parent.ID) Then
                ' Inside this block the settings ID equals the parent's, so the result works out
                ' to recentlyAdded AndAlso foundOther: recently added with database rows gives
                ' True, recently added without them or not recently added gives False.
                If recentlyAdded AndAlso foundOther Then
                    Return True
                ElseIf recentlyAdded And Not foundOther Then
                    ' if it was recently added, but the database doesn't indicate this was done, return false
                    Return False
                ElseIf Not recentlyAdded And Object.Equals(allTransactionSettings, deviceTransaction.Parent.ID) Then
                    Return False

                ElseIf Not recentlyAdded And Not Object.Equals(allTransactionSettings, deviceTransaction.Parent.ID) Then

                End If

                ' OK, So we are dealing with a scenero where we have another device transaction row assigned with the same alarm or trigger AND the same device and transaction type
                Return True
            End If

            ' If it is attached to anything else, that indicates this was removed from this particular event, thus we are clear to reuse this transaction type for our current usage...
            Return True
        End Function

        ''' <summary>
        ''' Returns the first active settings ID for a device and transaction type, or Guid.Empty
        ''' when none is found or the connection fails. For a DeviceType other than 18 and a
        ''' TransType in the listed codes, the device ID is treated as a reader, and the settings of
        ''' the door joined to it through DoorReaders are looked up instead. The default DeviceType
        ''' of -1 is not 18, so callers that omit it get the door lookup for those codes.
        ''' </summary>
        Public Shared Function GetTransactionSettings(ByVal Device_ID As Guid, TransType As Integer, Optional ByVal DeviceType As Integer = -1) As Guid
            If Not DatabaseState.CanConnect Then Return Nothing

            Using connection As DbConnection = GetNewConnection()
                Dim sql As String = "SELECT DeviceTransaction.TransactionSettings_ID " &
                                    "FROM DeviceTransaction " &
                                    "INNER JOIN TransactionSettings ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " &
                                    "WHERE DeviceTransaction.Device_ID = @Device_ID AND DeviceTransaction.TransactionType = @TransType AND TransactionSettings.Active = 1 "

                'Find the transaction settings of the door that this device is connected to if this is a reader event.
                If DeviceType <> 18 Then
                    Select Case TransType
                        ' Example: TransType 27 falls in 24 To 30 and switches to the door query,
                        ' while TransType 40 is not listed and keeps the direct query.
                        Case 1, 2, 24 To 30, 39, 61, 79, 80 To 83, 158
                            sql = "SELECT DeviceTransaction.TransactionSettings_ID " &
                            "FROM DeviceTransaction " &
                            "INNER JOIN TransactionSettings ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " &
                            "WHERE DeviceTransaction.Device_ID = " &
                            "(SELECT Door.ID FROM Door " &
                            "INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                            "INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                            "WHERE Reader.ID = @Device_ID) AND DeviceTransaction.TransactionType = @TransType AND TransactionSettings.Active = 1 "
                    End Select
                End If

                ' Both SQL forms use the same two parameters, so the parameter setup below serves
                ' either one.
                Using command As DbCommand = GetNewCommand(sql, connection)

                    command.Parameters.Add(CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))
                    command.Parameters.Add(CreateParameterWithValue("@TransType", DbDataType.Int, 4, TransType))

                    Try
                        connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return Guid.Empty
                    End Try

                    Using dataReader As DbDataReader = command.ExecuteReader()
                        If dataReader.HasRows Then
                            While dataReader.Read()
                                ' Returns on the first row read, so with several active matches
                                ' the database's row order decides which settings ID comes back.
                                Return dataReader("TransactionSettings_ID")
                            End While
                        End If
                    End Using
                End Using
            End Using

            Return Guid.Empty
        End Function

    End Class
End Namespace
