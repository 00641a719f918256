' Keeps the LoggingSettings table of the shared dataset ds in step with the database for one
' transaction-settings record, and passes single rows or row arrays to shared helpers to create,
' add, delete, save and accept them. One data adapter is built once when the class loads. Its
' select joins settings reached through either the on link or the off link of LoggingFilter, its
' insert and update are stored procedures, and its delete is guarded by the original RowVersion.
' Populate builds its local view by joining ds's LoggingFilter table with the same links, so that
' table must already hold the filters for the given ID. Callers learn of rows that appeared or
' vanished through three shared events.
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.Enums.DatabaseEnums
Imports System.Collections.Generic
Imports System.CodeDom.Compiler

Namespace DAL
Friend Class LoggingSettings

#Region " Declarations "

    Private Shared tableName As String = "LoggingSettings"

    ''' <summary>
    ''' Shared by every caller. Populate locks on its select command because the parameter value and
    ''' the connection set below are shared state.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>
    ''' Shared fields initialize in declaration order, so tableName is already set here; Populate
    ''' retries FillSchema if this yields no columns.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

#End Region

#Region " CreateDataAdapter "

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim result As DbDataAdapter = GetNewDataAdapter()

        '/ SELECT
        Dim selectCommand As DbCommand = GetNewCommand()
        ' UNION, not UNION ALL, drops the duplicate when one settings row is reached through both
        ' links or through several filters.
        selectCommand.CommandText = "SELECT LoggingSettings.* " &
                "FROM   LoggingSettings " &
                "       INNER JOIN LoggingFilter ON LoggingSettings.ID = LoggingFilter.LoggingSettingsOn_ID " &
                "WHERE  LoggingFilter.TransactionSettings_ID = @TransactionSettings_ID " &
                "UNION " &
                "SELECT LoggingSettings.* " &
                "FROM   LoggingSettings " &
                "       INNER JOIN LoggingFilter ON LoggingSettings.ID = LoggingFilter.LoggingSettingsOff_ID " &
                "WHERE  LoggingFilter.TransactionSettings_ID = @TransactionSettings_ID"
        ' Only the select gets a connection here; Populate opens and closes it around each Fill.
        selectCommand.Connection = GetNewConnection()

        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID"))

        result.SelectCommand = selectCommand

        '/ INSERT
        Dim insertCommand As DbCommand = GetNewCommand()
        insertCommand.CommandText = "InsertLoggingSettings"
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID"))
        insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type"))
        insertCommand.Parameters.Add(CreateParameter("@LoggingReason_ID", DbDataType.UniqueIdentifier, 16, "LoggingReason_ID", DataRowVersion.Current, True))

        result.InsertCommand = insertCommand

        '/ UPDATE
        Dim updateCommand As DbCommand = GetNewCommand()
        updateCommand.CommandText = "UpdateLoggingSettings"
        updateCommand.CommandType = CommandType.StoredProcedure

        updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type"))
        updateCommand.Parameters.Add(CreateParameter("@LoggingReason_ID", DbDataType.UniqueIdentifier, 16, "LoggingReason_ID", DataRowVersion.Current, True))
        ' The row is identified by its original ID and RowVersion; no new ID is sent, so the key
        ' cannot change through this command.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))

        result.UpdateCommand = updateCommand

        '/ DELETE
        Dim deleteCommand As DbCommand = GetNewCommand()
        ' Matching the original RowVersion as well means a row changed since it was read is not
        ' deleted and zero rows are affected.
        deleteCommand.CommandText = "DELETE " &
                                    "FROM LoggingSettings " &
                                    "WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))

        result.DeleteCommand = deleteCommand

        Return result

    End Function

#End Region

#Region " Populate "

    ''' <summary>
    ''' Refreshes the local rows for one transaction-settings ID. Local rows gone from the database
    ''' are removed, except unsaved additions. Database rows newer than the highest local RowVersion
    ''' are merged in. With keepChanges, edits listed in modifiedIDs are rescued before removal, and
    ''' edited rows keep their local changes during the merge.
    ''' </summary>
    Public Shared Sub Populate(transactionSettingsID As Guid,
                               Optional keepChanges As Boolean = False,
                               Optional modifiedIDs As List(Of Guid) = Nothing)

        ' Once a connection has failed, nothing is loaded and local rows stay as they are.
        If Not DatabaseState.CanConnect Then Exit Sub
        ' The empty branch means the schema is already present; only an empty table tries
        ' FillSchema, and a failed fill stops here.
        If Not table.Columns.Count = 0 Then
        ElseIf Not FillSchema(table) Then
            Exit Sub
        End If

        ' The key on ID enables Rows.Find here, in Find and in Delete; Clone copies it, so
        ' fromDb.Rows.Find works too.
        ds.Tables(tableName).PrimaryKey = {ds.Tables(tableName).Columns("ID")}

        Dim fromDb As DataTable = ds.Tables(tableName).Clone

        ' Serializes use of the shared parameter and connection, so another thread cannot change
        ' the ID between setting it and Fill.
        SyncLock theAdapter.SelectCommand

            theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

            Try
                ' An open failure is logged and marks the database unreachable, so later calls
                ' return at once without touching local rows.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                ' Finally closes the connection even when Fill throws; the exception still
                ' propagates.
                theAdapter.Fill(fromDb)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock

        ' Makes every column writable so the copies and merges below can set columns the schema
        ' marked read-only.
        For Each col As DataColumn In ds.Tables(tableName).Columns
            col.ReadOnly = False
        Next

        ' Deferred query evaluated on each enumeration, so uses after the removals below see only
        ' the surviving rows; Union compares rows by reference.
        Dim fromView = (From row In ds.Tables(tableName)
                        Join tsRow In ds.Tables("LoggingFilter") On row("ID") Equals tsRow("LoggingSettingsOn_ID")
                        Where tsRow("TransactionSettings_ID").Equals(transactionSettingsID)
                        Select row).Union(
                From row In ds.Tables(tableName)
                Join tsRow In ds.Tables("LoggingFilter") On row("ID") Equals tsRow("LoggingSettingsOff_ID")
                Where tsRow("TransactionSettings_ID").Equals(transactionSettingsID)
                Select row)

        ' Edited rows that no longer exist in the database are copied into new detached rows and
        ' handed to ModifiedRowDeletedEvent, so the edits survive the removal below.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

            For Each modifiedRow As DataRow In
                (From row In fromView
                 Where modifiedIDs.Contains(row("ID"))).ToArray

                If Not fromDb.Rows.Find(modifiedRow("ID")) Is Nothing Then Continue For

                Dim newRow As DataRow = ds.Tables(tableName).NewRow

                For Each col As DataColumn In ds.Tables(tableName).Columns
                    newRow(col) = modifiedRow(col)
                Next

                RaiseEvent ModifiedRowDeletedEvent(newRow)
            Next

        End If

        ' ToArray snapshots the query, because removing rows while the live query is enumerated
        ' would break the loop.
        For Each row As DataRow In fromView.ToArray

            If Not fromDb.Rows.Find(row("ID")) Is Nothing Then Continue For
            If row.RowState = DataRowState.Added Then Continue For

            RaiseEvent RowDeletedEvent(row("ID"), New EventArgs())

            SyncLock ds.Tables(tableName)
            ds.Tables(tableName).Rows.Remove(row)
            End SyncLock

        Next

        ' Taken after the removals, so it covers only surviving local rows. With a local maximum
        ' of 500, database rows at 480 and 520 leave only 520 to merge.
        Dim maxRowVersion As Int64 = Common.GetMaxRowVersion(fromView)


        Dim rowsFromDbDs As List(Of DataRow) = New List(Of DataRow)(
            From row In fromDb
            Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)

        Dim rowsFromDbOriginalDs As List(Of DataRow) = New List(Of DataRow)

        ' Iterates over a copy because rowsFromDbDs is changed inside the loop.
        For Each r As DataRow In rowsFromDbDs.ToArray

            Dim id As Guid = r("ID")

            Dim view As DataRow = fromView.FirstOrDefault(Function(x) x("ID").Equals(id))

            ' A newer row with no local counterpart is announced before the merge below adds it.
            If view Is Nothing Then

                RaiseEvent RowAddedEvent(r, New EventArgs())

            ElseIf keepChanges Then

                ' Unchanged local copies are merged separately with preserveChanges False and take
                ' the database values. Edited copies stay in rowsFromDbDs, whose merge preserves
                ' local changes when keepChanges is set.
                If view.RowState = DataRowState.Unchanged Then
                    rowsFromDbOriginalDs.Add(r)
                    rowsFromDbDs.Remove(r)
                End If

            End If

        Next

        SyncLock ds.Tables(tableName)

            If rowsFromDbOriginalDs.Count > 0 Then
                ds.Merge(rowsFromDbOriginalDs.ToArray(), False, MissingSchemaAction.Ignore)
            End If

            If rowsFromDbDs.Count > 0 Then
                ds.Merge(rowsFromDbDs.ToArray(), keepChanges, MissingSchemaAction.Ignore)
            End If

        End SyncLock

    End Sub

#End Region

#Region " GetLoggingSettings "

    ''' <summary>
    ''' An empty ID, which is also the default, yields fresh settings for the filter. Otherwise the
    ''' local row with that ID is wrapped, or Nothing is returned when none matches.
    ''' </summary>
    Public Shared Function GetLoggingSettings(loggingFilter As Valvivio.LoggingFilter, Optional loggingSettingsID As Guid = Nothing) As Valvivio.LoggingSettings

        If loggingSettingsID = Guid.Empty Then Return New Valvivio.LoggingSettings(loggingFilter)

        Dim result = (From row In ds.Tables(tableName)
                      Where row("ID").Equals(loggingSettingsID)
                      Select New Valvivio.LoggingSettings(row, loggingFilter)).ElementAtOrDefault(0)

        Return result

    End Function

#End Region

#Region " Create "

    Public Shared Function Create() As DataRow

        Return CreateRow(tableName)

    End Function

#End Region

#Region " Add "

    Public Shared Sub Add(row As DataRow)

        AddRow(row, tableName)

    End Sub

#End Region

#Region " Delete "

    Public Shared Sub Delete(row As DataRow)

        DeleteRow(row)

    End Sub

    ''' <summary>
    ''' Unknown IDs are ignored; a found row takes the same path as Delete(row).
    ''' </summary>
    Public Shared Sub Delete(id As Guid)

        Dim row As DataRow = ds.Tables(tableName).Rows.Find(id)

        If row Is Nothing Then Exit Sub

        Delete(row)

    End Sub

    ''' <summary>
    ''' Runs at once on the transaction's connection, bypassing the local table and the RowVersion
    ''' check; returns the rows affected, 0 when the ID is absent.
    ''' </summary>
    Public Shared Function Delete(id As Guid, transaction As DbTransaction) As Int32

        Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM LoggingSettings WHERE ID = @ID", transaction.Connection)

            deleteCommand.Transaction = transaction

            deleteCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))

            Return deleteCommand.ExecuteNonQuery()

        End Using

    End Function

#End Region

#Region " SaveRow "

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)

        ' A row that was never in a table is added first, which gives it the Added state before
        ' Common.Save runs. A detached row with an original version is passed as it is.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)

    End Sub

#End Region

#Region " SaveRows "

    Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)

        Common.Save(rows, theAdapter, transaction)

    End Sub

#End Region

#Region " AcceptChanges "

    Public Shared Sub AcceptChanges(row As DataRow)

        Common.AcceptChanges(row)

    End Sub

#End Region

#Region " AcceptChangesForRows "

    Public Shared Sub AcceptChanges(rows As DataRow())

        Common.AcceptChanges(rows)

    End Sub

#End Region

#Region " Find "

    Public Shared Function Find(id As Guid) As DataRow

        Return ds.Tables(tableName).Rows.Find(id)

    End Function

#End Region

#Region " GetMaxRowVersion "

    ''' <summary>
    ''' ID is the primary key, so at most one local row matches before Common.GetMaxRowVersion is
    ''' applied.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(loggingSettingsID As Guid) As Int64

        Dim settingsRows As EnumerableRowCollection(Of DataRow) = From row In ds.Tables(tableName)
                                                                  Where row("ID").Equals(loggingSettingsID)

        Return Common.GetMaxRowVersion(From row In settingsRows
                                       Select row)

    End Function

#End Region

    Public Shared Event RowAddedEvent(row As DataRow, e As EventArgs)

    Public Shared Event RowDeletedEvent(id As Guid, e As System.EventArgs)

    ''' <summary>
    ''' Carries the detached copy built in Populate, not the removed row.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(row As DataRow)

End Class
End Namespace
