' Keeps the TransactionReport rows held in ds.Tables(tableName) in step with the database, and
' reads the related data a report needs. A shared constructor builds one data adapter. Its SELECT
' feeds Populate's scratch table, and its stored-procedure insert and update plus a two-statement
' SQL delete are what Save hands to Common. Populate drops cached rows the database no longer
' returns, raising ReportRemoved. It then merges fetched rows whose RowVersion is above a cutoff,
' raising ReportAdded for unknown IDs. It locks the select command around database access and the
' cached table around row edits, while GetReport and the filter, schedule, credential and device
' readers open their own connections and return results outside the cache.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Every member is Shared, so there is a single adapter, schema table and pair of events, and
    ''' every caller reads and edits the same ds.Tables(tableName).
    ''' </summary>
    Friend Class TransactionReport

#Region " Private Members "

        ''' <summary>
        ''' Key into ds.Tables and the name passed to each Common helper, so the cached table, the
        ''' scratch clones and the row helpers all refer to one table.
        ''' </summary>
        Private Shared ReadOnly tableName As String = "TransactionReport"
        ''' <summary>
        ''' Filled by Common.CreateTableAndFillSchema. Populate checks only its column count and, if
        ''' it has none, asks Common.FillSchema to fill it before any refresh. Fetched row data
        ''' never lands here, because Populate fills a clone of ds.Tables(tableName) instead.
        ''' </summary>
        Private Shared ReadOnly table As DataTable
        ''' <summary>
        ''' Populate fills from this adapter's SelectCommand, and Save passes its insert, update and
        ''' delete commands to Common.Save. The SelectCommand object also serves as the lock that
        ''' keeps two Populate calls from using its single connection at once.
        ''' </summary>
        Private Shared ReadOnly theAdapter As DbDataAdapter

#End Region

#Region " Events "

        ''' <summary>
        ''' Raised by Populate once for each fetched row whose ID matches no cached row. It is
        ''' raised before the merge, and the id argument carries the DataRow from Populate's scratch
        ''' table rather than the row that ends up in the cache.
        ''' </summary>
        Public Shared Event ReportAdded(ByVal id As DataRow, e As EventArgs)
        ''' <summary>
        ''' Raised by Populate with the ID of a cached row the database no longer returns. It is
        ''' raised outside the table lock and before that row is removed, so the row is still in the
        ''' table while handlers run.
        ''' </summary>
        Public Shared Event ReportRemoved(ByVal id As Guid, ByVal e As EventArgs)

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Runs once, before any shared member is first used, and the adapter is built before the
        ''' table. If either call throws, the type cannot be initialized and every later use fails
        ''' with a TypeInitializationException.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateReportDataAdapter()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

#End Region

#Region " Private Overload Methods "

        ''' <summary>
        ''' Builds the adapter once for the shared constructor. Each insert and update parameter
        ''' reads its row column from DataRowVersion.Current, so Common.Save sends whatever the row
        ''' holds at save time. Only the key that locates an existing row is read from
        ''' DataRowVersion.Original.
        ''' </summary>
        Private Shared Function CreateReportDataAdapter() As DbDataAdapter

            Dim da As DbDataAdapter = Common.GetNewDataAdapter

            'SELECT COMMAND' 
            Dim selectCommand As DbCommand = Common.GetNewCommand
            ' The rows are sorted by Name, but Populate matches rows by ID, so the order only
            ' shapes the scratch table. The command gets a connection of its own that stays closed
            ' between calls; Populate opens it inside its lock and closes it in Finally.
            selectCommand.CommandText = "SELECT * FROM TransactionReport ORDER BY Name"
            selectCommand.Connection = Common.GetNewConnection
            da.SelectCommand = selectCommand

            'INSERT COMMAND' 
            Dim insertCommand As DbCommand = Common.GetNewCommand
            ' Insert runs the InsertTransactionReport stored procedure with 25 input parameters,
            ' one per column named below. A new column on the row is not sent unless a matching
            ' parameter is added here and again in the update command.
            insertCommand.CommandText = "InsertTransactionReport"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' The arguments are, in order: the parameter name, the provider type, the size, the
            ' row column it reads, the row version, a flag, and the direction. Sizes follow the
            ' type: 16 for UniqueIdentifier, 1 for Bit, 4 for Int and 8 for DateTime. The NVarChar
            ' lengths are 100 characters for Name and 50 for RegionalTimeZone.
            insertCommand.Parameters.Add(Common.CreateParameter("@ID",
                                                                 DbDataType.UniqueIdentifier,
                                                                 16,
                                                                 "ID",
                                                                 DataRowVersion.Current,
                                                                 False,
                                                                 ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@Name",
                                                                DbDataType.NVarChar,
                                                                100,
                                                                "Name",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludeSite",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeSite",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludePanel",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludePanel",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludePerson",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludePerson",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludeCredential",
                                                              DbDataType.Bit,
                                                              1,
                                                              "IncludeCredential",
                                                              DataRowVersion.Current,
                                                              False,
                                                              ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludePersonType",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludePersonType",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludeGraph",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeGraph",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludeDeletedPeople",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeDeletedPeople",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludeDeletedCredentials",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeDeletedCredentials",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@IncludeReportSettings",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeReportSettings",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@DateSettings",
                                                                DbDataType.Int,
                                                                4,
                                                                "DateSettings",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            ' From here the flag argument changes. In both commands it is True only for
            ' NumberOfDays, FromDate, ToDate and RegionalTimeZone, and False for every other
            ' parameter, including @Original_ID.
            insertCommand.Parameters.Add(Common.CreateParameter("@NumberOfDays",
                                                                DbDataType.Int,
                                                                4,
                                                                "NumberOfDays",
                                                                DataRowVersion.Current,
                                                                True,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@FromDate",
                                                                DbDataType.DateTime,
                                                                8,
                                                                "FromDate",
                                                                DataRowVersion.Current,
                                                                True,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@ToDate",
                                                                DbDataType.DateTime,
                                                                8,
                                                                "ToDate",
                                                                DataRowVersion.Current,
                                                                True,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@SelectedTimeOnly",
                                                                DbDataType.Bit,
                                                                1,
                                                                "SelectedTimeOnly",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@AllPeople",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllPeople",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@AllCredentials",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllCredentials",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@AllTransactions",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllTransactions",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@AllDevices",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllDevices",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))


            insertCommand.Parameters.Add(Common.CreateParameter("@AllSchedules",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllSchedules",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel",
                                                                DbDataType.Int,
                                                                4,
                                                                "SecurityLevel",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            ' LastUpdate and LastUpdateBy are read from the row like every other column, and
            ' nothing in this adapter stamps them. The procedure receives the Current values the
            ' row holds when the command runs.
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate",
                                                                DbDataType.DateTime,
                                                                8,
                                                                "LastUpdate",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy",
                                                                DbDataType.UniqueIdentifier,
                                                                16,
                                                                "LastUpdateBy",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common.CreateParameter("@RegionalTimeZone",
                                                                 DbDataType.NVarChar,
                                                                 50,
                                                                 "RegionalTimeZone",
                                                                 DataRowVersion.Current,
                                                                 True,
                                                                 ParameterDirection.Input))
            da.InsertCommand = insertCommand

            'UPDATE COMMAND'
            Dim updateCommand As DbCommand = Common.GetNewCommand
            ' Update runs UpdateTransactionReport with the same 25 column parameters, each read
            ' from Current, plus @Original_ID. The procedure receives both the new ID and the
            ' stored one and decides itself which row to change. The All flags are added here in a
            ' different order from the insert command.
            updateCommand.CommandText = "UpdateTransactionReport"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(Common.CreateParameter("@ID",
                                                                 DbDataType.UniqueIdentifier,
                                                                 16,
                                                                 "ID",
                                                                 DataRowVersion.Current,
                                                                 False,
                                                                 ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@Name",
                                                                DbDataType.NVarChar,
                                                                100,
                                                                "Name",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@IncludeSite",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeSite",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@IncludePanel",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludePanel",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@IncludePerson",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludePerson",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))


            updateCommand.Parameters.Add(Common.CreateParameter("@IncludeCredential",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeCredential",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@IncludePersonType",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludePersonType",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@IncludeGraph",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeGraph",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@IncludeDeletedPeople",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeDeletedPeople",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@IncludeDeletedCredentials",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeDeletedCredentials",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@IncludeReportSettings",
                                                                DbDataType.Bit,
                                                                1,
                                                                "IncludeReportSettings",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@DateSettings",
                                                                DbDataType.Int,
                                                                4,
                                                                "DateSettings",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@NumberOfDays",
                                                                DbDataType.Int,
                                                                4,
                                                                "NumberOfDays",
                                                                DataRowVersion.Current,
                                                                True,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@FromDate",
                                                                DbDataType.DateTime,
                                                                8,
                                                                "FromDate",
                                                                DataRowVersion.Current,
                                                                True,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@ToDate",
                                                                DbDataType.DateTime,
                                                                8,
                                                                "ToDate",
                                                                DataRowVersion.Current,
                                                                True,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@SelectedTimeOnly",
                                                                DbDataType.Bit,
                                                                1,
                                                                "SelectedTimeOnly",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@AllTransactions",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllTransactions",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))


            updateCommand.Parameters.Add(Common.CreateParameter("@AllPeople",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllPeople",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@AllCredentials",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllCredentials",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@AllDevices",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllDevices",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))


            updateCommand.Parameters.Add(Common.CreateParameter("@AllSchedules",
                                                                DbDataType.Bit,
                                                                1,
                                                                "AllSchedules",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel",
                                                                DbDataType.Int,
                                                                4,
                                                                "SecurityLevel",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate",
                                                                DbDataType.DateTime,
                                                                8,
                                                                "LastUpdate",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy",
                                                                DbDataType.UniqueIdentifier,
                                                                16,
                                                                "LastUpdateBy",
                                                                DataRowVersion.Current,
                                                                False,
                                                                ParameterDirection.Input))
            ' @ID reads ID from Current while this parameter reads it from Original. If a cached
            ' row's ID were edited from G1 to G2 before saving, the procedure would get G2 as @ID
            ' and G1 as @Original_ID.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID",
                                                                 DbDataType.UniqueIdentifier,
                                                                 16,
                                                                "ID",
                                                                 DataRowVersion.Original,
                                                                 False,
                                                                 ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@RegionalTimeZone",
                                                                DbDataType.NVarChar,
                                                                50,
                                                                "RegionalTimeZone",
                                                                DataRowVersion.Current,
                                                                True,
                                                                ParameterDirection.Input))
            da.UpdateCommand = updateCommand

            ' The delete is plain SQL text, since CommandType stays at its Text default, and no
            ' connection is set on it here. One batch removes the report row and then every
            ' ScheduledTask row whose TransactionReport_ID matches, so scheduled tasks are cleared
            ' together with their report.
            Dim deleteCommand As DbCommand = Common.GetNewCommand
            deleteCommand.CommandText = "DELETE FROM TransactionReport WHERE ID = @Original_ID; DELETE FROM ScheduledTask WHERE TransactionReport_ID = @Original_ID"
            ' A row in the Deleted state has only an Original version, and reading Current from it
            ' throws. That is why both statements share this single parameter bound to
            ' DataRowVersion.Original.
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID",
                                                                 DbDataType.UniqueIdentifier,
                                                                 16,
                                                                 "ID",
                                                                 DataRowVersion.Original,
                                                                 False,
                                                                 ParameterDirection.Input))
            da.DeleteCommand = deleteCommand

            Return da

        End Function

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Refreshes the cached TransactionReport table from the database
        ''' </summary>
        ''' <param name="keepChanges">Whether local changes are preserved when merging</param>
        Friend Shared Sub Populate(Optional ByVal keepChanges As Boolean = False)

            ' Returns silently when the database is unreachable, leaving the cache unchanged and
            ' raising no events. Callers such as GetReports then work on the rows already held.
            If Not DatabaseState.CanConnect Then Exit Sub

            ' OrElse short-circuits, so FillSchema is only tried when the shared table still has
            ' no columns. If FillSchema returns False, the whole refresh is skipped without an
            ' error.
            If table.Columns.Count <> 0 OrElse Common.FillSchema(table) Then

                ' Clone copies the columns and the primary key but no rows. The fetched data
                ' therefore lands in a private scratch table that Rows.Find below can search by ID
                ' without touching the cache.
                Dim newTable As DataTable = ds.Tables(tableName).Clone

                ' While one Populate holds this lock, another waits here before it can open the
                ' select connection. The lock is released before any cached row is read or
                ' changed.
                SyncLock theAdapter.SelectCommand
                    If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub

                    Try
                        ' A failed fill is logged and the refresh is abandoned with the cache
                        ' unchanged. Exit Sub inside Try still runs Finally, so the connection is
                        ' closed after a success, a failure or an early exit alike.
                        theAdapter.Fill(newTable)
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        Exit Sub
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' AsEnumerable is lazy, so this sequence reads the table's rows each time it is
                ' enumerated. The ID lookup further down therefore sees the table as it is after
                ' this loop's removals.
                Dim currentRows As IEnumerable(Of DataRow) = ds.Tables(tableName).AsEnumerable

                ' ToArray takes a snapshot, so rows can be removed from the table inside the loop
                ' without breaking the enumeration.
                For Each row As DataRow In currentRows.ToArray
                    Dim removedID As Object = Nothing
                    SyncLock ds.Tables(tableName)
                        ' A row that a concurrent Populate has already dropped is detached and
                        ' skipped.
                        If row.RowState <> DataRowState.Detached Then
                            ' A row deleted locally but not yet saved has only an Original
                            ' version, so its ID is read from there; rows in every other state
                            ' read Current.
                            Dim idVersion As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                            ' A cached row is marked for removal when its ID is missing from the
                            ' fetched rows, unless it is Added, meaning it exists only locally.
                            ' Example: the cache holds A Unchanged, B Added and C Deleted, and the
                            ' database returns only A. A is found and kept, B is missing but Added
                            ' and kept, and C is missing, so its Original ID is reported and the
                            ' row is removed.
                            If newTable.Rows.Find(row("ID", idVersion)) Is Nothing And Not row.RowState = DataRowState.Added Then removedID = row("ID", idVersion)
                        End If
                    End SyncLock
                    ' The event is raised after the lock is released, so handlers run without this
                    ' thread holding the table lock while the row is still in the table.
                    If removedID IsNot Nothing Then
                        RaiseEvent ReportRemoved(CType(removedID, Guid), New EventArgs)
                        SyncLock ds.Tables(tableName)
                        ' The state is checked again because the lock was released for the event,
                        ' and a handler or another thread may already have detached the row.
                        ' Removing a row that no longer belongs to the table would throw.
                        If row.RowState <> DataRowState.Detached Then ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                Next

                ' Read once per refresh, after the removals, and used as the cutoff that decides
                ' which fetched rows are merged.
                Dim maxRowVersion As Long = GetMaxRowVersion()
                ' Only fetched rows whose RowVersion compares above the cutoff are merge
                ' candidates. Example: with a cutoff of 500, a row at 510 is kept, while rows at
                ' 500 or 480 are skipped because Compare does not return a positive value for
                ' them. The list is materialized so entries can be moved out of it below.
                Dim newRows As New List(Of DataRow)(newTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))
                Dim unchangedRows As New List(Of DataRow)

                For Each newRow As DataRow In newRows.ToArray
                    Dim rowID As Object = newRow("ID")
                    ' Finds the cached row with the same ID, again reading Original for Deleted
                    ' rows. Object.Equals compares the boxed Guids by value, so a match does not
                    ' depend on both sides being the same object.
                    Dim existingRow As DataRow = currentRows.FirstOrDefault(Function(x) Object.Equals(x("ID", If(x.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), rowID))

                    If existingRow Is Nothing Then
                        ' A new ID triggers ReportAdded with the scratch-table row before the
                        ' merge copies that row into the cache. A handler that looks in
                        ' ds.Tables(tableName) at this point will not find it yet.
                        RaiseEvent ReportAdded(newRow, New EventArgs)
                    ElseIf keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
                        unchangedRows.Add(newRow)
                        newRows.Remove(newRow)
                    End If
                Next

                ' Both merges run under the table lock, so they cannot interleave with another
                ' thread's removal pass over the same table.
                SyncLock ds.Tables(tableName)
                    If unchangedRows.Count > 0 Then
                        ' preserveChanges is False because these cached rows had no local edits,
                        ' so the fetched values simply replace the cached ones.
                        ds.Merge(unchangedRows.ToArray, False, MissingSchemaAction.Ignore)
                    End If

                    If newRows.Count > 0 Then
                        ' preserveChanges follows keepChanges. When True, a locally edited row
                        ' keeps its current values and the fetched values become its Original
                        ' version. When False, every candidate overwrites its cached row and local
                        ' edits are lost. Merge matches rows by primary key and adds unmatched IDs
                        ' as new rows, and MissingSchemaAction.Ignore drops any fetched column the
                        ' cached table lacks.
                        ds.Merge(newRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                    End If
                End SyncLock

            End If

        End Sub

        '''<summary>
        ''' Returns a collection of Valvivio.TransactionReport objects 
        '''</summary>
        '''<exception cref="System.Exception">A connection to the database could not be established</exception>
        Public Shared Function GetReports() As IEnumerable(Of Valvivio.TransactionReport)

            ' Always refreshes first with keepChanges False, so fetched rows above the cutoff
            ' overwrite local edits to the matching cached rows. If Populate cannot connect or
            ' fill, it returns without raising an error. The query is deferred, so report objects
            ' are built from the table as it is when the caller enumerates, and built again on
            ' each enumeration.
            Populate()
            Return From row In ds.Tables(tableName) Select New Valvivio.TransactionReport(row)

        End Function

        ''' <summary>
        ''' Returns a Valvivio.TransactionReport object whose ID matches the guid argument
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns>Returns Nothing if a connection to the database cannot be created</returns>
        '''<exception cref="System.Exception">A connection to the database could not be established</exception>
        Public Shared Function GetReport(ByVal id As Guid) As Valvivio.TransactionReport

            ' Reads one report straight from the database instead of the cache. It returns Nothing
            ' when there is no connection, when the open fails, or when no row matches.
            If Not DatabaseState.CanConnect Then Return Nothing

            ' This local table hides the shared field. Cloning the cached table gives it the same
            ' columns and key, so the fill goes into a standalone scratch table and the cache is
            ' not altered.
            Dim table As DataTable = ds.Tables(tableName).Clone

            ' Opened here and closed by Using. The adapter's Fill leaves an already open
            ' connection open, so the connection's lifetime is governed here alone.
            Using cn As DbConnection = GetNewConnection()
                If (OpenConnection(cn)) = False Then Return Nothing
                Using cmd As DbCommand = GetNewCommand("SELECT * FROM TransactionReport WHERE ID = @ID", cn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@ID",
                                                                        DbDataType.UniqueIdentifier,
                                                                        16,
                                                                        "ID",
                                                                        id))

                    Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd)

                        da.Fill(table)
                    End Using
                End Using

            End Using

            If table.Rows.Count = 0 Then Return Nothing

            ' Only the first row is wrapped. The row handed to the constructor belongs to the
            ' local scratch table, not to ds.Tables(tableName).
            Return New Valvivio.TransactionReport(table.Rows(0))

        End Function

        ''' <summary>
        ''' Returns report filters via parameter variables (list references)
        ''' </summary>
        ''' <param name="id">The ID of the report in the database</param>
        ''' <param name="siteIDs">Site Filter IDs</param>
        ''' <param name="transactionTypes">Transaction Filter Values</param>
        ''' <param name="scheduleIDs">Schedule Filter IDs</param>
        ''' <param name="personIDs">Person Filter IDs</param>
        ''' <param name="credentialIDs">Credential Filter IDs</param>
        ''' <param name="deviceIDs">Device (and Cab) Filter IDs</param>
        ''' <param name="panelIDs">Panel Filter IDs</param>
        ''' <param name="doorIDs">Door Filter IDs</param>
        ''' <param name="eplexDoorIDs">eplexDoor Filter IDs</param>
        ''' <param name="bestDoorIDs">Best Door Filter IDs</param>
        ''' <param name="readerIDs">Reader Filter IDs</param>
        ''' <param name="auxiliaryOutputIDs">AuxiliaryOutput Filter IDs</param>
        ''' <param name="inputIDs">Input Filter IDs</param>
        ''' <param name="iocbIDs">IOCB Filter IDs</param>
        ''' <param name="floorIDs">Floor Filter IDs</param>
        ''' <param name="partitionIDs">IntrusionPartition Filter IDs</param>
        ''' <param name="zoneIDs">IntrusionZone Filter IDs</param>
        ''' <param name="areaIDs">IntrusionArea Filter IDs</param>
        ''' <param name="commonOptionalFieldIDs">CommonOptionalFields Filter IDs</param>
        Public Shared Sub GetReportFilters(ByVal id As Guid, ByRef siteIDs As List(Of Guid), ByRef transactionTypes As List(Of TransactionType), ByRef scheduleIDs As List(Of Guid), ByRef personIDs As List(Of Guid), ByRef credentialIDs As List(Of Guid), ByRef deviceIDs As List(Of Guid), ByRef panelIDs As List(Of Guid), ByRef doorIDs As List(Of Guid), ByRef eplexDoorIDs As List(Of Guid), ByRef bestDoorIDs As List(Of Guid), ByRef readerIDs As List(Of Guid), ByRef auxiliaryOutputIDs As List(Of Guid), ByRef inputIDs As List(Of Guid), ByRef iocbIDs As List(Of Guid), ByRef floorIDs As List(Of Guid), ByRef partitionIDs As List(Of Guid), ByRef zoneIDs As List(Of Guid), ByRef areaIDs As List(Of Guid), ByRef commonOptionalFieldIDs As List(Of Guid))

            ' Fills caller-supplied lists from TransactionReportFilter, returning with them
            ' untouched if the database is unreachable or the open fails. Each list must already
            ' exist, because the method only calls Add and never creates, clears or replaces one.
            ' Calling it twice with the same lists appends every filter twice.
            If Not DatabaseState.CanConnect Then Exit Sub

            Using cn As DbConnection = Common.GetNewConnection()

                If OpenConnection(cn) = False Then Exit Sub

                ' All filter types for the report come back from this one query and are read
                ' forward-only through a data reader on the connection opened above.
                Using cmd As DbCommand = Common.GetNewCommand("SELECT * FROM TransactionReportFilter WHERE TransactionReport_ID = @ID", cn)

                    cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))

                    Using rd As DbDataReader = cmd.ExecuteReader()

                        If rd.HasRows Then

                            Dim curReportFilterType As ReportFilterType
                            While rd.Read()

                                ' FilterType picks the target list. A value that matches none of
                                ' the cases below is read and ignored.
                                curReportFilterType = CType(rd("FilterType"), ReportFilterType)

                                Select Case curReportFilterType

                                    Case ReportFilterType.Site
                                        ' Filter_ID is converted to Guid as it is added, so a row
                                        ' of one of these types with a null Filter_ID makes the
                                        ' whole call fail.
                                        siteIDs.Add(rd("Filter_ID"))

                                    Case ReportFilterType.Transaction
                                        ' Transaction filters are the only case that reads the
                                        ' TransactionType column instead of Filter_ID.
                                        transactionTypes.Add(CType(rd("TransactionType"), TransactionType))

                                    Case ReportFilterType.TimeZone
                                        ' TimeZone filters are collected into scheduleIDs.
                                        scheduleIDs.Add(rd("Filter_ID"))

                                    Case ReportFilterType.Person
                                        personIDs.Add(rd("Filter_ID"))


                                    Case ReportFilterType.Credential
                                        credentialIDs.Add(rd("Filter_ID"))


                                    Case ReportFilterType.Panel
                                        panelIDs.Add(rd("Filter_ID"))

                                    Case ReportFilterType.Door
                                        doorIDs.Add(rd("Filter_ID"))
                                        ' Each of the following types is added twice: once to its
                                        ' own list and once to deviceIDs. deviceIDs therefore ends
                                        ' up as the union of Door, EPlexDoor, BestDoor, Reader,
                                        ' AuxiliaryOutput, Input, IOCB, Floor, Partition, Zone and
                                        ' Area IDs. Site, Transaction, TimeZone, Person,
                                        ' Credential, Panel and CommonOptionalField never reach
                                        ' it.
                                        deviceIDs.Add(rd("Filter_ID"))

                                    Case ReportFilterType.EPlexDoor
                                        eplexDoorIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))
                                    Case ReportFilterType.BestDoor
                                        bestDoorIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))
                                    Case ReportFilterType.Reader
                                        readerIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))
                                    Case ReportFilterType.AuxiliaryOutput
                                        auxiliaryOutputIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))
                                    Case ReportFilterType.Input
                                        inputIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))
                                    Case ReportFilterType.IOCB
                                        iocbIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))
                                    Case ReportFilterType.Floor
                                        floorIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))


                                    Case ReportFilterType.Partition
                                        partitionIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))

                                    Case ReportFilterType.Zone
                                        zoneIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))

                                    Case ReportFilterType.Area
                                        areaIDs.Add(rd("Filter_ID"))
                                        deviceIDs.Add(rd("Filter_ID"))

                                    Case ReportFilterType.CommonOptionalField
                                        commonOptionalFieldIDs.Add(rd("Filter_ID"))

                                End Select

                            End While

                        End If

                    End Using
                End Using
            End Using

        End Sub

        Public Shared Function Create() As DataRow
            Return Common.CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            Common.DeleteRow(row)
        End Sub

        Public Shared Function GetMaxRowVersion() As Long
            ' Populate uses this value as the cutoff for merging fetched rows; it comes from
            ' Common for this table's name.
            Return Common.GetMaxRowVersion(tableName)
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            Common.AddRow(row, tableName)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' Passes the shared adapter, so the row is persisted through the
            ' InsertTransactionReport and UpdateTransactionReport procedures or the two-statement
            ' delete, all under the caller's transaction.
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        ''' <summary>
        ''' Rejects the changes of the row in the TransactionReport table in the ds.Data dataset with the matching ID
        ''' </summary>
        ''' <param name="ID">The ID of the report.</param>
        Public Shared Sub RejectChanges(ID As Guid)
            ' Rows.Find searches by primary key, so ID must be the key value, and an unknown ID
            ' does nothing. RejectChanges then follows the DataRow rules: an Added row leaves the
            ' table and a Modified row returns to its Original values.
            Dim r As DataRow = ds.Tables(tableName).Rows.Find(ID)

            If r IsNot Nothing Then
                r.RejectChanges()
            End If
        End Sub

        ''' <param name="ID">The ID of the report.</param>
        ''' <param name="taskList">Returns the names of the associated tasks</param>
        ''' <returns>A value indicating if there is a task associated with the given report</returns>
        Public Shared Function IsScheduled(ByVal ID As Guid, ByRef taskList As System.Text.StringBuilder) As Boolean
            ' Opens its own connection without checking DatabaseState first. A failed open returns
            ' False, the same answer as for a report with no tasks.
            Using cn As DbConnection = Common.GetNewConnection()
                If OpenConnection(cn) = False Then Return False
                Using cmd As DbCommand = Common.GetNewCommand
                    cmd.CommandText = "SELECT Name FROM ScheduledTask WHERE TransactionReport_ID = @ID"
                    cmd.Connection = cn

                    cmd.Parameters.Add(Common.CreateParameterWithValue("@ID",
                                                                          DbDataType.UniqueIdentifier,
                                                                          16,
                                                                          "TransactionReport_ID",
                                                                          ID))
                    Using rd As DbDataReader = cmd.ExecuteReader
                        If rd.HasRows = True Then
                            While rd.Read()
                                ' Each task name is appended as a space, the name and a comma, and
                                ' the final comma is trimmed below. Example: tasks Daily and
                                ' Weekly give ' Daily, Weekly', including the leading space. Any
                                ' text already in taskList stays in front, and the builder must
                                ' not be Nothing.
                                taskList.Append(String.Format(" {0},", rd("Name")))
                            End While

                            If taskList.Length > 0 Then taskList.Remove(taskList.Length - 1, 1)

                            ' True means at least one ScheduledTask row references the report.
                            ' These are the same rows the adapter's delete command removes
                            ' together with the report.
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns all saved credentials device filters. IF previously saved filters have been deleted, they are left out of the result.
        ''' </summary>
        ''' <param name="credentialFilters">A list of credentialFilters.</param>
        ''' <returns>A table of existing/active credential filters.</returns>
        ''' <exception cref="System.Exception">A connection to the database could not be established</exception>
        Public Shared Function GetSavedCredentials(ByVal credentialFilters As Valvivio.TransactionReportFilterList) As DataTable
            ' Returns Nothing when the database is unreachable; otherwise it returns a new table
            ' that is not part of the cache.
            If DatabaseState.CanConnect = False Then Return Nothing
            Dim activePersonCards As DataTable

            ' Owner_Name is built in SQL. Normally it is GivenName, a space and Surname. With
            ' MiddleNameEnabled, IIF falls back to that form when MiddleName is NULL and otherwise
            ' puts the middle name between them. Example: given A, middle M and surname S give A M
            ' S, or A S when MiddleName is NULL.
            Dim nameFormat As String = "Person.GivenName + ' ' + Person.Surname"

            If Global.Valvivio.ApplicationSettings.AppSettings.MiddleNameEnabled Then
                nameFormat = "IIF(Person.MiddleName IS NULL, Person.GivenName  + ' ' + Person.Surname, Person.GivenName + ' ' + Person.MiddleName + ' ' + Person.Surname)"
            End If

            ' Everything runs as one batch on one command: create a temporary table of IDs, insert
            ' each filter ID, select through the joins, then drop the table. The temporary table
            ' therefore exists only inside this single batch.
            Dim idQueries As String = "CREATE TABLE #credentialIDs(ID uniqueidentifier NOT NULL);"

            For Each credentialFilter As Valvivio.TransactionReportFilter In credentialFilters
                ' Each Filter_ID is written into the batch as a quoted Guid string, with one
                ' INSERT per filter. An empty filter list leaves the temporary table empty, so the
                ' SELECT returns its columns with no rows.
                idQueries += String.Format("INSERT INTO #credentialIDs (ID) VALUES ('{0}');", credentialFilter.Filter_ID.ToString)
            Next

            ' Inner joins keep an ID only when it has a Credential row, at least one
            ' PersonCredentialsHistory row and a matching Person. An ID whose credential no longer
            ' exists drops out, and a credential with several history rows appears once per
            ' history row. Results are ordered by credential number.
            idQueries += String.Format("SELECT [Credential].ID, [Credential].Number AS Card_Number, [Credential].IsActive AS Card_Active, {0} AS Owner_Name FROM #credentialIDs JOIN [Credential] ON #credentialIDs.ID = [Credential].ID JOIN PersonCredentialsHistory ON [Credential].ID = PersonCredentialsHistory.Credential_ID JOIN Person ON PersonCredentialsHistory.Person_ID = Person.ID ORDER BY [Credential].Number;DROP TABLE #credentialIDs; ", nameFormat)

            activePersonCards = New DataTable

            ' The connection is never opened here. DbDataAdapter.Fill opens a closed connection
            ' for the fill and closes it again, and Using disposes it afterwards. Fill errors are
            ' not caught and reach the caller.
            Using cn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand(idQueries, cn)
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)

                        da.Fill(activePersonCards)

                    End Using
                End Using
            End Using

            Return activePersonCards

        End Function

        ''' <summary>
        ''' Builds a dataset of of all the devices at the given sites for the report designers device tab
        ''' </summary>
        ''' <returns>Returns a dataset with a table for each of the various device groups</returns>
        ''' <exception cref="System.ArgumentException">A site was not provided, please pass a valid site</exception>
        ''' <exception cref="System.Exception">A connection to the database could not be established</exception>
        Friend Shared Function GetDevices(ByVal siteIDs As List(Of Guid)) As DataSet

            ' The site check comes before the connection check, so an empty list throws
            ' ArgumentException even when offline. With a non-empty list and no connection, the
            ' result is Nothing rather than an exception.
            If siteIDs.Count = 0 Then
                Throw New ArgumentException("Please provide a site", "Site")
            End If

            If DatabaseState.CanConnect = False Then Return Nothing

            ' Every table below is built by hand with fixed columns, so the dataset's shape does
            ' not depend on what the queries return. Columns the queries do not fill, such as a
            ' missing alias, stay null.
            Dim devices As New DataSet

            Dim panels As New DataTable("Panel")
            panels.Columns.Add("ID", GetType(Guid))
            panels.Columns.Add("Name", GetType(String))
            panels.Columns.Add("PanelType", GetType(Integer))
            panels.Columns.Add("SiteName", GetType(String))
            ' With a primary key present, DbDataAdapter.Fill merges an incoming row into an
            ' existing row with the same key instead of adding a duplicate. This matters for joins
            ' that can return one ID more than once, such as a floor linked to two banks or a
            ' schedule shared by two selected sites. The table then holds one row carrying the
            ' ParentName or SiteName of the last row read.
            panels.PrimaryKey = New DataColumn() {panels.Columns(0)}

            Dim doors As New DataTable("Door")
            doors.Columns.Add("ID", GetType(Guid))
            doors.Columns.Add("Name", GetType(String))
            doors.Columns.Add("Number", GetType(Integer))
            doors.Columns.Add("ParentName", GetType(String))
            doors.Columns.Add("SiteName", GetType(String))
            doors.PrimaryKey = New DataColumn() {doors.Columns(0)}

            Dim doorReaders As New DataTable("DoorReaders")
            doorReaders.Columns.Add("Door_ID", GetType(Guid))
            doorReaders.Columns.Add("Reader_ID", GetType(Guid))
            ' DoorReaders has no single ID column, so its key is the pair of Door_ID and
            ' Reader_ID, and each link is stored once even if the query returns it twice.
            Dim KeyColumns(1) As DataColumn
            KeyColumns(0) = doorReaders.Columns("Door_ID")
            KeyColumns(1) = doorReaders.Columns("Reader_ID")
            doorReaders.PrimaryKey = KeyColumns

            Dim eplexDoors As New DataTable("EplexDoor")
            eplexDoors.Columns.Add("ID", GetType(Guid))
            eplexDoors.Columns.Add("Name", GetType(String))
            eplexDoors.Columns.Add("Number", GetType(Integer))
            eplexDoors.Columns.Add("ParentName", GetType(String))
            eplexDoors.Columns.Add("SiteName", GetType(String))
            eplexDoors.PrimaryKey = New DataColumn() {eplexDoors.Columns(0)}

            Dim bestDoor As New DataTable("BestDoor")
            bestDoor.Columns.Add("ID", GetType(Guid))
            bestDoor.Columns.Add("Name", GetType(String))
            bestDoor.Columns.Add("Number", GetType(Integer))
            bestDoor.Columns.Add("ParentName", GetType(String))
            bestDoor.Columns.Add("SiteName", GetType(String))
            bestDoor.PrimaryKey = New DataColumn() {bestDoor.Columns(0)}

            Dim auxiliaryOutputs As New DataTable("AuxiliaryOutput")
            auxiliaryOutputs.Columns.Add("ID", GetType(Guid))
            auxiliaryOutputs.Columns.Add("Name", GetType(String))
            auxiliaryOutputs.Columns.Add("Number", GetType(Integer))
            auxiliaryOutputs.Columns.Add("ParentName", GetType(String))
            auxiliaryOutputs.Columns.Add("SiteName", GetType(String))
            auxiliaryOutputs.PrimaryKey = New DataColumn() {auxiliaryOutputs.Columns(0)}

            Dim inputs As New DataTable("Input")
            inputs.Columns.Add("ID", GetType(Guid))
            inputs.Columns.Add("Name", GetType(String))
            inputs.Columns.Add("Number", GetType(Integer))
            inputs.Columns.Add("ParentName", GetType(String))
            inputs.Columns.Add("SiteName", GetType(String))
            inputs.PrimaryKey = New DataColumn() {inputs.Columns(0)}

            Dim IOCBs As New DataTable("IOCB")
            IOCBs.Columns.Add("ID", GetType(Guid))
            IOCBs.Columns.Add("Name", GetType(String))
            IOCBs.Columns.Add("Number", GetType(Integer))
            IOCBs.Columns.Add("Type", GetType(Integer))
            IOCBs.Columns.Add("ParentName", GetType(String))
            IOCBs.Columns.Add("SiteName", GetType(String))
            IOCBs.PrimaryKey = New DataColumn() {IOCBs.Columns(0)}

            Dim floors As New DataTable("Floor")
            floors.Columns.Add("ID", GetType(Guid))
            floors.Columns.Add("Name", GetType(String))
            floors.Columns.Add("Number", GetType(Integer))
            floors.Columns.Add("ParentName", GetType(String))
            floors.Columns.Add("SiteName", GetType(String))
            floors.PrimaryKey = New DataColumn() {floors.Columns(0)}

            Dim elevatorCabs As New DataTable("ElevatorCabs")
            elevatorCabs.Columns.Add("ID", GetType(Guid))
            elevatorCabs.Columns.Add("Name", GetType(String))
            elevatorCabs.Columns.Add("Number", GetType(Integer))
            elevatorCabs.Columns.Add("ParentName", GetType(String))
            elevatorCabs.Columns.Add("SiteName", GetType(String))
            elevatorCabs.PrimaryKey = New DataColumn() {elevatorCabs.Columns(0)}

            Dim intrusionPartitions As New DataTable("Partition")
            intrusionPartitions.Columns.Add("ID", GetType(Guid))
            intrusionPartitions.Columns.Add("Name", GetType(String))
            intrusionPartitions.Columns.Add("Number", GetType(Integer))
            intrusionPartitions.Columns.Add("ParentName", GetType(String))
            intrusionPartitions.Columns.Add("SiteName", GetType(String))

            intrusionPartitions.PrimaryKey = New DataColumn() {intrusionPartitions.Columns(0)}

            Dim intrusionZones As New DataTable("Zone")
            intrusionZones.Columns.Add("ID", GetType(Guid))
            intrusionZones.Columns.Add("Name", GetType(String))
            intrusionZones.Columns.Add("Number", GetType(Integer))
            intrusionZones.Columns.Add("ParentName", GetType(String))
            intrusionZones.Columns.Add("SiteName", GetType(String))

            intrusionZones.PrimaryKey = New DataColumn() {intrusionZones.Columns(0)}

            Dim intrusionAreas As New DataTable("Area")
            intrusionAreas.Columns.Add("ID", GetType(Guid))
            intrusionAreas.Columns.Add("Name", GetType(String))
            intrusionAreas.Columns.Add("Number", GetType(Integer))
            intrusionAreas.Columns.Add("ParentName", GetType(String))
            intrusionAreas.Columns.Add("SiteName", GetType(String))

            intrusionAreas.PrimaryKey = New DataColumn() {intrusionAreas.Columns(0)}

            Dim schedules As New DataTable("Schedule")
            schedules.Columns.Add("ID", GetType(Guid))
            schedules.Columns.Add("Name", GetType(String))
            schedules.Columns.Add("Type", GetType(Integer))
            schedules.Columns.Add("SiteName", GetType(String))
            schedules.PrimaryKey = New DataColumn() {schedules.Columns(0)}

            Dim idParams As String()
            ' Builds one placeholder per site from its index. Example: three sites give @ID0, @ID1
            ' and @ID2, joined into @ID0,@ID1,@ID2 for every IN clause below, and each command
            ' binds placeholder i to siteIDs(i).
            idParams = siteIDs.Select(Function(s, i) "@ID" + i.ToString).ToArray

            Dim paramText As String = String.Join(",", idParams)
            Dim sqlText As String = String.Format("SELECT Panel.ID, Panel.Name, Panel.[Type] AS PanelType, [Site].Name AS SiteName FROM Panel JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name", paramText)

            ' One connection is opened once and used by each query in turn. A failed open returns
            ' Nothing, and because no fill is caught, an error in any query ends the method with
            ' an exception and no partial dataset.
            Using cn As DbConnection = GetNewConnection(True)
                If (OpenConnection(cn)) = False Then Return Nothing

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next


                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(panels)
                    End Using
                End Using


                ' Doors, auxiliary outputs, inputs and IOCBs are all reached through their Panel.
                ' Only the panel's Deleted flag is tested, and the panel name becomes ParentName.
                sqlText = String.Format("SELECT Door.ID, Door.Name, Door.Number, Panel.Name AS ParentName, [Site].Name AS SiteName FROM Door JOIN Panel ON Door.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, Door.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(doors)
                    End Using
                End Using

                ' This query has no ORDER BY, so its row order is whatever the server returns.
                sqlText = String.Format("SELECT DoorReaders.Door_ID, DoorReaders.Reader_ID FROM DoorReaders JOIN Door ON DoorReaders.Door_ID = Door.ID JOIN Panel ON Door.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.Deleted = 0 AND [Site].ID IN ({0}) ", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(doorReaders)
                    End Using
                End Using

                ' EPlex and Best doors are queried only when their settings are on, and their
                ' tables are added to the dataset right here, ahead of the panel table. When a
                ' setting is off the table is absent from the dataset altogether, so consumers
                ' cannot assume EplexDoor or BestDoor exists.
                If Global.Valvivio.ApplicationSettings.AppSettings.EPlexVisible Then
                    sqlText = String.Format("SELECT EPlexDoor.ID, EPlexDoor.Name, EPlexDoor.Number, DoorGroup.Name AS ParentName, [Site].Name AS SiteName FROM EPlexDoor JOIN DoorGroup ON EPlexDoor.DoorGroup_ID = DoorGroup.ID JOIN [Site] ON DoorGroup.Site_ID = [Site].ID WHERE EPlexDoor.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, DoorGroup.Name, EPlexDoor.Number", paramText)

                    Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                        For i As Integer = 0 To idParams.Length - 1
                            cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                        Next

                        Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                            da.Fill(eplexDoors)
                        End Using
                    End Using
                    devices.Tables.Add(eplexDoors)
                End If

                If Global.Valvivio.ApplicationSettings.AppSettings.BestVisible Then
                    ' SysReaderID is aliased as Number, so the BestDoor table fills the same
                    ' Number column as the other door tables and sorts on it.
                    sqlText = String.Format("SELECT BestDoor.ID, BestDoor.Name, BestDoor.SysReaderID AS Number, BestDoorGroup.Name AS ParentName, [Site].Name AS SiteName FROM BestDoor JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID JOIN [Site] ON BestDoorGroup.Site_ID = [Site].ID WHERE BestDoor.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, BestDoorGroup.Name, BestDoor.SysReaderID", paramText)

                    Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                        For i As Integer = 0 To idParams.Length - 1
                            cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                        Next

                        Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                            da.Fill(bestDoor)
                        End Using
                    End Using
                    devices.Tables.Add(bestDoor)
                End If


                sqlText = String.Format("SELECT AuxiliaryOutput.ID, AuxiliaryOutput.Name, AuxiliaryOutput.Number, Panel.Name AS ParentName, [Site].Name AS SiteName FROM AuxiliaryOutput JOIN Panel ON AuxiliaryOutput.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, AuxiliaryOutput.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(auxiliaryOutputs)
                    End Using
                End Using

                sqlText = String.Format("SELECT Input.ID, Input.Name, Input.Number, Panel.Name AS ParentName, [Site].Name AS SiteName FROM Input JOIN Panel ON Input.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, Input.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(inputs)
                    End Using
                End Using

                sqlText = String.Format("SELECT IOCB.ID, IOCB.Name, IOCB.Number, IOCB.[Type], Panel.Name AS ParentName, [Site].Name AS SiteName FROM IOCB JOIN Panel ON IOCB.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, IOCB.[Type], IOCB.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(IOCBs)
                    End Using
                End Using

                ' Floors are reached through BankFloors and Bank rather than Panel, the Deleted
                ' test applies to the floor itself, and the bank name becomes ParentName.
                sqlText = String.Format("SELECT [Floor].ID, [Floor].Name, [Floor].Number, Bank.Name AS ParentName, [Site].Name AS SiteName FROM [Floor] JOIN BankFloors ON [Floor].ID = BankFloors.Floor_ID JOIN Bank ON Bank.ID = BankFloors.Bank_ID JOIN [Site] ON Bank.Site_ID = [Site].ID WHERE [Floor].Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Bank.Name, [Floor].Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(floors)
                    End Using
                End Using

                ' Elevator cabs are readers on panels whose Type is 4, 5 or 13. The Name column
                ' comes from two resource strings passed as parameters: reader number 2 gets the
                ' CabB text and every other number gets the CabA text, so readers 1 and 3 both
                ' show as CabA.
                sqlText = String.Format("SELECT Reader.ID, CASE WHEN Reader.Number = 2 THEN @CabB ELSE @CabA END AS Name, Reader.Number, Panel.Name AS ParentName, [Site].Name AS SiteName FROM Reader JOIN Panel ON Reader.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.[Type] IN (4, 5, 13) AND Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, Reader.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    cmd.Parameters.Add(CreateParameterWithValue("@CabA", DbDataType.NVarChar, 50, Utils.GetResource("CabA")))
                    cmd.Parameters.Add(CreateParameterWithValue("@CabB", DbDataType.NVarChar, 50, Utils.GetResource("CabB")))

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(elevatorCabs)
                    End Using
                End Using

                ' Partitions, and the zones and areas below, are limited to panels whose Type is
                ' 6, 7, 8, 9 or 11. Each uses the panel name as ParentName.
                sqlText = String.Format("SELECT IntrusionPartition.ID, IntrusionPartition.Name, IntrusionPartition.Number, Panel.Name AS ParentName, [Site].Name AS SiteName  FROM IntrusionPartition JOIN Panel ON IntrusionPartition.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.[Type] IN (6, 7, 8, 9, 11) AND Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, IntrusionPartition.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(intrusionPartitions)
                    End Using
                End Using

                sqlText = String.Format("SELECT IntrusionZone.ID, IntrusionZone.Name, IntrusionZone.Number, Panel.Name AS ParentName, [Site].Name AS SiteName  FROM IntrusionZone JOIN Panel ON IntrusionZone.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.[Type] IN (6, 7, 8, 9, 11) AND Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, IntrusionZone.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(intrusionZones)
                    End Using
                End Using

                sqlText = String.Format("SELECT IntrusionArea.ID, IntrusionArea.Name, IntrusionArea.Number, Panel.Name AS ParentName, [Site].Name AS SiteName  FROM IntrusionArea JOIN Panel ON IntrusionArea.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Panel.[Type] IN (6, 7, 8, 9, 11) AND Panel.Deleted = 0 AND [Site].ID IN ({0}) ORDER BY [Site].Name, Panel.Name, IntrusionArea.Number", paramText)

                Using cmd As DbCommand = GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                        da.Fill(intrusionAreas)
                    End Using
                End Using

                ' Schedules are linked to sites through SiteTimeZones, and the three TimeZone IDs
                ' bound below are excluded from the result.
                sqlText = String.Format("SELECT TimeZone.ID, TimeZone.Name, TimeZone.[Type], [Site].Name AS SiteName FROM TimeZone JOIN SiteTimeZones ON TimeZone.ID = SiteTimeZones.TimeZone_ID JOIN [Site] ON SiteTimeZones.Site_ID = [Site].ID WHERE TimeZone.Deleted = 0 AND [Site].ID IN ({0}) AND TimeZone.ID NOT IN (@naID, @allDayID, @alwaysID) ORDER BY [Site].Name, TimeZone.Name", paramText)

                Using cmd As DbCommand = Common.GetNewCommand(sqlText, cn)
                    For i As Integer = 0 To idParams.Length - 1
                        cmd.Parameters.Add(CreateParameterWithValue(idParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    cmd.Parameters.Add(CreateParameterWithValue("@naID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))
                    cmd.Parameters.Add(CreateParameterWithValue("@allDayID", DbDataType.UniqueIdentifier, TimeZone.AllDayTimeZoneID))
                    cmd.Parameters.Add(CreateParameterCheckValue("@alwaysID", DbDataType.UniqueIdentifier, TimeZone.AlwaysTimeZoneID))

                    Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd)
                        da.Fill(schedules)
                    End Using
                End Using
            End Using

            ' The twelve fixed tables are added last, in this order, after any EplexDoor or
            ' BestDoor table added earlier. Callers reach them by the names given at creation,
            ' such as Panel, Door, DoorReaders, ElevatorCabs and Schedule.
            devices.Tables.Add(panels)
            devices.Tables.Add(doors)
            devices.Tables.Add(doorReaders)
            devices.Tables.Add(auxiliaryOutputs)
            devices.Tables.Add(inputs)
            devices.Tables.Add(IOCBs)
            devices.Tables.Add(floors)
            devices.Tables.Add(elevatorCabs)
            devices.Tables.Add(intrusionPartitions)
            devices.Tables.Add(intrusionZones)
            devices.Tables.Add(intrusionAreas)
            devices.Tables.Add(schedules)

            Return devices
        End Function

#End Region

    End Class
End Namespace
