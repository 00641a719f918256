' Keeps an in-memory table of links between Present3 records and time zones, keyed by the pair of
' IDs, and keeps it in step with the Present3TimeZones database table. A single shared adapter
' holds the select, insert, update and delete commands. Populate fetches one Present3's rows into
' an empty clone, removes local rows the database no longer has, merges the fetched rows in, and
' raises the shared removed and added events. GetPresent3TimeZones calls Populate and then maps
' the rows to time zone objects. Create, Find, Delete and Add change only the local rows; Save and
' AcceptChanges pass chosen rows to shared helpers.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Friend Class JoinPresent3TimeZones

        ''' <summary>
        ''' The events are Shared, so handlers attach to the class, not an instance; both carry the
        ''' Present3 ID and the time zone ID.
        ''' </summary>
        Friend Shared Event P3TimeZoneAssignmentRemoved(ByVal p3ID As Guid, ByVal timezoneID As Guid)
        Friend Shared Event P3TimeZoneAssignmentAdded(ByVal p3ID As Guid, ByVal timezoneID As Guid)

        Protected Shared tableName As String = "Present3TimeZones"
        Private Shared table As DataTable
        Protected Shared present3IDColumnName As String = "Present3_ID"
        Protected Shared timeZoneIDColumnName As String = "TimeZone_ID"
        ''' <summary>
        ''' Shared field initializers run before the body of Shared Sub New, so the adapter exists
        ''' before the table is created.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreatePresent3TimeZonesDataAdapter()


        Shared Sub New()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Builds the adapter once. Update sends both Current and Original key values, so a row
        ''' whose key changed can still be matched by its old key. Delete matches only on Original
        ''' values, because a deleted row has no current values to read.
        ''' </summary>
        Private Shared Function CreatePresent3TimeZonesDataAdapter() As DbDataAdapter

            Dim dap As DbDataAdapter = GetNewDataAdapter()
            Dim selectStatement As DbCommand = GetNewCommand()
            Dim insertStatement As DbCommand = GetNewCommand()
            Dim updateStatement As DbCommand = GetNewCommand()
            Dim deleteStatement As DbCommand = GetNewCommand()


            'These params are set again during Save(), however when the DAP is initialized without parameters
            '  it doesn't know the parameter type.  Strings may cause direction errors for GUIDs
            selectStatement.CommandText = "SELECT * FROM Present3TimeZones WHERE Present3_ID = @Present3_ID"
            ' Only the select command gets a connection here; Populate opens it and closes it
            ' around each Fill.
            selectStatement.Connection = GetNewConnection()
            selectStatement.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, _
             "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            dap.SelectCommand = selectStatement


            insertStatement.CommandText = "InsertPresent3TimeZones"
            insertStatement.CommandType = CommandType.StoredProcedure
            insertStatement.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, _
              "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertStatement.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, _
             "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            dap.InsertCommand = insertStatement

            updateStatement.CommandText = "UpdatePresent3TimeZones"
            updateStatement.CommandType = CommandType.StoredProcedure
            updateStatement.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, _
                "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateStatement.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, _
             "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateStatement.Parameters.Add(CreateParameter("@Original_Present3_ID", DbDataType.UniqueIdentifier, 16, _
             "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateStatement.Parameters.Add(CreateParameter("@Original_TimeZone_ID", DbDataType.UniqueIdentifier, 16, _
             "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            dap.UpdateCommand = updateStatement

            deleteStatement.CommandText = "DELETE FROM Present3TimeZones WHERE Present3_ID = @Original_Present3_ID AND TimeZone_ID = @Original_TimeZone_ID"
            deleteStatement.Parameters.Add(CreateParameter("@Original_Present3_ID", DbDataType.UniqueIdentifier, 16, _
             "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteStatement.Parameters.Add(CreateParameter("@Original_TimeZone_ID", DbDataType.UniqueIdentifier, 16, _
                       "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            dap.DeleteCommand = deleteStatement

            Return dap

        End Function

        ''' <summary>
        ''' Refreshes from the database with keepChanges off, then returns a lazy query. The query
        ''' runs each time it is enumerated, so it reflects the table at that moment. The inner join
        ''' drops rows whose TimeZone_ID is not in ApplicationSettings.TimeZones.
        ''' </summary>
        Public Shared Function GetPresent3TimeZones(ByVal present3 As Global.Valvivio.Present3) As IEnumerable(Of Global.Valvivio.TimeZone)

            Populate(present3.ID, False, False)

            ' No columns means the schema was never loaded, for example when Populate returned
            ' early. The query would have no columns to read, so an empty sequence is returned.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Global.Valvivio.TimeZone)
            Else
                Return From dr In ds.Tables(tableName) _
                Where dr.RowState <> DataRowState.Deleted _
                Join tz In Global.Valvivio.ApplicationSettings.TimeZones On dr("TimeZone_ID") Equals tz.ID _
                Where CType(dr("Present3_ID"), Guid) = present3.ID _
                Select tz
            End If


        End Function

        ''' <summary>
        ''' Idempotent for a pair: if the pair is already present, the existing row is returned and
        ''' no second row is added. A new row stays in the Added state until Save sends it.
        ''' </summary>
        Public Shared Function Create(ByVal p3ID As Guid, ByVal tzID As Guid) As DataRow

            Dim existing As DataRow = Find(p3ID, tzID)

            If existing Is Nothing = False Then Return existing

            Dim row As DataRow = ds.Tables(tableName).NewRow

            row(present3IDColumnName) = p3ID
            row(timeZoneIDColumnName) = tzID

            table.Rows.Add(row)

            Return row

        End Function

        Public Shared Function Find(ByVal p3ID As Guid, ByVal tzID As Guid) As DataRow

            ' Rows.Find with two values needs the table's two-column primary key. It returns
            ' Nothing when no row has this pair.
            Dim o As Object = ds.Tables(tableName).Rows.Find(New Object() {p3ID, tzID})
            Return CType(o, DataRow)

        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub
        Public Shared Sub Add(ByVal row As DataRow)

            AddRow(row, tableName)

        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' keepChanges and wasModified matter only together: both must be True to preserve
        ''' uncommitted edits and to re-add rows that vanished from the database.
        ''' </summary>
        Public Shared Sub Populate(ByVal p3ID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

            ' When the database is marked unreachable, the local rows are left exactly as they
            ' are.
            If DatabaseState.CanConnect = False Then Return

            'when keepChanges is True and wasModified is True, the updated rows in the db
            '  should not replace those that exist and have not been commited
            '  only newly added rows should be copied from the datatable
            'modified rows can be ignored
            'deleted rows will be removed

            'when keepChanges is true and wasModified is false, then everything is
            '  merged (default merge behavior) and everything is as it should be

            'when keepChanges is false and wasModified is true, then any existing rows are
            '  removed and everything is merged
            'when keepChanges is false and wasModified is false, then any existing rows
            '  are removed and everything is merged (default merge behavior)


            If table.Columns.Count = 0 Then
                ' The schema is loaded lazily when the shared constructor could not load it, and
                ' the refresh is abandoned if that load still fails.
                If FillSchema(table) = False Then
                    Return
                End If
            End If

            ' Clone copies the columns and primary key but no rows, so newTable holds only this
            ' fetch and newTable.Rows.Find works on the same key.
            Dim newTable As DataTable = ds.Tables(tableName).Clone

            ' The select command, its parameter and its connection are shared, so setting the
            ' parameter and filling must not interleave between threads.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Present3_ID").Value = p3ID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' One failed open marks the database unreachable, so later calls to Populate
                    ' and ClearP3TimeZonesFromDatabase return at once.
                    DatabaseState.CanConnect = False
                    Return
                End Try
                Try
                    theAdapter.Fill(newTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'this collection will contain the rows that match the params of the
            '  select command
            Dim oldRows As New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("Present3_ID = '{0}' ", p3ID), Nothing, DataViewRowState.OriginalRows))
            ' Together the two selections gather the local rows for this Present3 that exist in
            ' the database: OriginalRows covers unchanged, modified and deleted rows by their
            ' original values, and rows added locally are excluded.
            oldRows.AddRange(ds.Tables(tableName).Select(String.Format("Present3_ID = '{0}' ", p3ID), Nothing, DataViewRowState.Deleted))

            'remove any rows that no longer exist in the table
            For Each oldRow In oldRows

                ' A row already removed from the table earlier in this loop is Detached, and
                ' reading its values would throw.
                If oldRow.RowState = DataRowState.Detached Then Continue For

                ' Deleted rows have no current version, and a modified row's original key is the
                ' one the database knows, so both read Original.
                Dim vs As DataRowVersion = If(oldRow.RowState = DataRowState.Deleted Or oldRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)

                If newTable.Rows.Find(New Object() {oldRow("Present3_ID", vs), oldRow("TimeZone_ID", vs)}) Is Nothing And oldRow.RowState <> DataRowState.Added Then
                    ' With both flags set, an unchanged row that the database lost is marked Added
                    ' instead of removed, so the next Save inserts it again.
                    If keepChanges And wasModified And oldRow.RowState = DataRowState.Unchanged Then
                        Dim row As DataRow = ds.Tables(tableName).Rows.Find(New Object() {oldRow("Present3_ID", vs), oldRow("TimeZone_ID", vs)})
                        If row Is Nothing = False Then
                            row.SetAdded()
                        End If
                    Else
                        RaiseEvent P3TimeZoneAssignmentRemoved(p3ID, CType(oldRow(timeZoneIDColumnName, vs), Guid))
                        SyncLock ds.Tables(tableName)
                        ' Rows.Remove drops the row without leaving a pending delete, so Save will
                        ' not try to delete it from the database.
                        ds.Tables(tableName).Rows.Remove(oldRow)
                        End SyncLock
                    End If
                End If

            Next


            ' Collects fetched time zones that matched no old local row. Example: old rows {A, B}
            ' and fetched rows {B, C}: A was removed above, and only C lands here.
            Dim finalRowSet As New List(Of Guid)
            For Each row In newTable.Rows
                Dim r As Object = row("TimeZone_ID")
                If oldRows.FirstOrDefault(Function(x) _
                      x.RowState <> DataRowState.Detached AndAlso
                      (Equals(x("Present3_ID", If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)), p3ID) And
                      Equals(x("TimeZone_ID", If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)), r))) Is Nothing Then
                    finalRowSet.Add(CType(r, Guid))
                End If
            Next

            ' Unless keepChanges and wasModified are both set, fetched values overwrite local values
            ' of rows with the same key; with both set, uncommitted edits and deletions are kept.
            ' Columns absent from the local schema are dropped.
            SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Merge(newTable, keepChanges And wasModified, MissingSchemaAction.Ignore)
            End SyncLock

            For Each r As Guid In finalRowSet
                ' These events are raised after the merge, so handlers already find the new rows
                ' in the table.
                RaiseEvent P3TimeZoneAssignmentAdded(p3ID, r)
            Next

        End Sub

        ''' <summary>
        ''' Deletes every assignment of one Present3 directly in the database, inside the caller's
        ''' transaction. It needs a transaction with an open connection and leaves the local table
        ''' unchanged.
        ''' </summary>
        Public Shared Sub ClearP3TimeZonesFromDatabase(ByVal p3id As Guid, transaction As DbTransaction)
            If Not DatabaseState.CanConnect Then Return

            Dim cmd As DbCommand = transaction.Connection.CreateCommand
            cmd.CommandText = "Delete From Present3TimeZones WHERE [Present3_ID] = @Present3_ID "
            cmd.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, _
                                     "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The value is set explicitly because this command is run directly rather than through
            ' an adapter that fills parameters from a row.
            cmd.Parameters("@Present3_ID").Value = p3id

            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End Sub

    End Class
End Namespace
