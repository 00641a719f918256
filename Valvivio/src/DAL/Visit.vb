' Loads, caches and saves visits and the visit-to-person join rows in two shared DataTables, and
' turns row changes in them into shared events. Reads go through five adapters built once in field
' initializers: visits by principal and session, visits by person, join rows by person, join rows
' by visit, and a join adapter that only inserts and deletes. Each Populate fills an empty clone
' of a table with server rows, keeps pending local edits where asked, then merges the clone into
' the shared table under a lock. Callers therefore refresh through Populate or GetVisits before
' reading. Writes take the caller's DbTransaction and go through Common.Save or the join adapter,
' with local rows looked up in Common.ds.
Option Explicit On

Imports System.Data.Common

Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Every member is Shared, so one set of cached tables, adapters and events serves all callers.
    ''' Shared events keep a reference to each handler's target until RemoveHandler is called.
    ''' </summary>
    Friend Class Visit

#Region "Adapters"

        ''' <summary>
        ''' Shared field initializers run in declaration order before the Shared Sub New body. These
        ''' adapters therefore exist, and tableName and joinTableName below are assigned, before the
        ''' constructor builds the tables.
        ''' </summary>
        Private Shared visitByPrincipalAdapter As DbDataAdapter = CreateVisitByPrincipalDataAdapter()
        Private Shared visitByPersonAdapter As DbDataAdapter = CreateVisitByPersonDataAdapter()
        ''' <summary>
        ''' Both join-table readers fill with SELECT *, so their rows carry whatever columns
        ''' PeopleByVisit has. Merge into joinTable then matches them by the two-column key
        ''' Visit_ID, Person_ID.
        ''' </summary>
        Private Shared selectFromJoinTableByPersonAdapter As DbDataAdapter = CreatePeopleByVisitByPersonDataAdapter()
        Private Shared selectFromJoinTableByVisitAdapter As DbDataAdapter = CreatePeopleByVisitByVisitDataAdapter()
        ''' <summary>
        ''' Has no select command, and its insert and delete commands get no connection here.
        ''' AddPersonToVisit and RemovePersonFromVisit attach the caller's transaction and its
        ''' connection before each Update.
        ''' </summary>
        Private Shared modifyJoinTableAdapter As DbDataAdapter = CreateModifyJoinTableDataAdapter()

#End Region

#Region "Fields"

        Private Shared tableName As String = "Visit"
        ''' <summary>
        ''' Created once by the shared constructor. Every Populate merges into this same instance
        ''' rather than replacing it, so the handlers attached in the constructor stay attached.
        ''' </summary>
        Private Shared table As DataTable

        Private Shared joinTableName As String = "PeopleByVisit"
        ''' <summary>
        ''' Join rows are found by Visit_ID then Person_ID, the key order used by every Rows.Find on
        ''' join rows in this class.
        ''' </summary>
        Private Shared joinTable As DataTable

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised from Row_Changed for adds that arrive already Unchanged, and for deletes,
        ''' rollbacks and commits. Plain Change actions are not forwarded; Populate by person raises
        ''' VisitModified for rows whose RowVersion moved.
        ''' </summary>
        Public Shared Event VisitChanged(ByVal e As DataRowChangeEventArgs)
        Public Shared Event VisitModified(ByVal visitID As Guid)
        Public Shared Event VisitAttendeesChanged(ByVal e As DataRowChangeEventArgs)
        ''' <summary>
        ''' Raised by PopulateJoin for a visit, once for each attendee pair taken out of joinTable.
        ''' A pair is taken out either because its pending local deletion was discarded or because
        ''' the server no longer returns it.
        ''' </summary>
        Public Shared Event PeopleByVisitDeleted(ByVal PersID As Guid, ByVal VisitID As Guid)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' The same handler is registered for RowChanged and RowDeleted on each table, so deletions
        ''' reach it through RowDeleted while adds, rollbacks and commits come through RowChanged.
        ''' </summary>
        Shared Sub New()
            ' A table with no columns is treated as having no schema yet. Populate retries
            ' Common.FillSchema and gives up if that fails, and GetVisits then returns an empty
            ' sequence.
            table = Common.CreateTableAndFillSchema(tableName)
            AddHandler table.RowChanged, AddressOf Row_Changed
            AddHandler table.RowDeleted, AddressOf Row_Changed

            joinTable = Common.CreateTableAndFillSchema(joinTableName)
            AddHandler joinTable.RowChanged, AddressOf JoinRow_Changed
            AddHandler joinTable.RowDeleted, AddressOf JoinRow_Changed
        End Sub

        ''' <summary>
        ''' Builds the adapter that refreshes visits for a signed-in principal. Its insert and
        ''' update call the InsertVisit and UpdateVisit stored procedures with the same parameters
        ''' as the inline SQL of the person adapter, except that Deleted is not passed on insert.
        ''' </summary>
        Private Shared Function CreateVisitByPrincipalDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
            Dim selectCommand As DbCommand = Common.GetNewCommand()
            Dim insertCommand As DbCommand = Common.GetNewCommand()
            Dim updateCommand As DbCommand = Common.GetNewCommand()
            Dim deleteCommand As DbCommand = Common.GetNewCommand()

            ' order by expression under makes the visitors appear in the pending sub panel in the order 
            '   in which they arrived on the site, and not eg by descending arrival time
            selectCommand.CommandText = "SELECT DISTINCT Visit.* " &
            "FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
            "JOIN PersonSettingsBySite ON PeopleByVisit.Person_ID = PersonSettingsBySite.Person_ID " &
                "JOIN ValvivioPrincipalWorkingSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID " &
            "WHERE ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " &
                "AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID AND Visit.Departure > GETUTCDATE()-45 " &
            "ORDER BY Visit.Arrival"
            ' The query keeps a visit when at least one attendee has site settings for a site
            ' listed among the principal's working sites in this session. DISTINCT collapses the
            ' duplicates produced when several attendees or sites match. GETUTCDATE()-45 is 45
            ' days before the current UTC time, so a visit that departed 44 days ago is returned
            ' and one that departed 46 days ago is not. A NULL Departure fails the comparison, so
            ' such a visit is left out.
            selectCommand.Connection = Common.GetNewConnection()
            ' Both select parameters are assigned from the principal in Populate just before each
            ' Fill.
            selectCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            selectCommand.Parameters.Add(Common.CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertVisit"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' The row supplies the ID, so the key exists on the client before the visit is saved.
            insertCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Arrival", DbDataType.DateTime, 8, "Arrival", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Departure", DbDataType.DateTime, 8, "Departure", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Comment", DbDataType.NVarChar, 255, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateVisit"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(Common.CreateParameter("@Arrival", DbDataType.DateTime, 8, "Arrival", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Departure", DbDataType.DateTime, 8, "Departure", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Comment", DbDataType.NVarChar, 255, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' @Original_ID and @Original_RowVersion read the row's Original version, so
            ' UpdateVisit receives the identity and version the row had when it was loaded, even
            ' after local edits.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            Return adapter
        End Function

        ''' <summary>
        ''' Builds the adapter that refreshes one person's visits. Its inline insert and update are
        ''' also what Save uses for every visit row, whichever adapter loaded that row.
        ''' </summary>
        Private Shared Function CreateVisitByPersonDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
            Dim selectCommand As DbCommand = Common.GetNewCommand()
            Dim insertCommand As DbCommand = Common.GetNewCommand()
            Dim updateCommand As DbCommand = Common.GetNewCommand()
            Dim deleteCommand As DbCommand = Common.GetNewCommand()

            ' Keeps a person's visits that have status 0, have no departure yet, or departed less
            ' than 45 days before now in UTC. Unlike the principal query, a visit with a NULL
            ' Departure is included here.
            selectCommand.CommandText = "SELECT DISTINCT Visit.* " &
                "FROM   Visit JOIN   PeopleByVisit " &
                    "ON Visit.ID = PeopleByVisit.Visit_ID " &
                "WHERE  PeopleByVisit.Person_ID = @Person_ID " &
                    "AND (Visit.Status = 0 OR Visit.Departure IS NULL OR Visit.Departure > GETUTCDATE()-45)" &
                "ORDER BY Visit.Arrival"
            selectCommand.Connection = Common.GetNewConnection()
            selectCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "PeopleByVisit.Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            ' The insert writes the row's Deleted flag, while the update below never sets Deleted.
            ' Through this SQL the flag keeps the value it was inserted with.
            insertCommand.CommandText = "INSERT INTO Visit " &
                "(ID,  Arrival,  Departure,  Status,  Comment,  SecurityLevel,  LastUpdate,  LastUpdateBy, Deleted) " &
                "VALUES (@ID, @Arrival, @Departure, @Status, @Comment, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)"

            insertCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Arrival", DbDataType.DateTime, 8, "Arrival", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Departure", DbDataType.DateTime, 8, "Departure", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Comment", DbDataType.NVarChar, 255, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            ' The WHERE clause uses the original ID and RowVersion, so the statement updates
            ' nothing when the stored visit changed after it was loaded. DbDataAdapter.Update
            ' reports such a zero-row update as a DBConcurrencyException unless
            ' ContinueUpdateOnError is set.
            updateCommand.CommandText = "UPDATE Visit " &
                "SET    Arrival = @Arrival, " &
                "Departure = @Departure, " &
                "Status = @Status, " &
                "Comment = @Comment, " &
                "       SecurityLevel = @SecurityLevel, " &
                "LastUpdate = @LastUpdate, " &
                "LastUpdateBy = @LastUpdateBy " &
                "WHERE  ID = @Original_ID" &
                " AND [RowVersion] = @Original_RowVersion"

            updateCommand.Parameters.Add(Common.CreateParameter("@Arrival", DbDataType.DateTime, 8, "Arrival", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Departure", DbDataType.DateTime, 8, "Departure", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Comment", DbDataType.NVarChar, 255, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            Return adapter
        End Function

        ''' <summary>
        ''' Reads every join row for one person. PopulateJoin for a person merges the result into
        ''' joinTable.
        ''' </summary>
        Private Shared Function CreatePeopleByVisitByPersonDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
            Dim selectCommand As DbCommand = Common.GetNewCommand()
            selectCommand.CommandText = "SELECT * " &
                "FROM   PeopleByVisit " &
                "WHERE  Person_ID = @Person_ID"
            selectCommand.Connection = Common.GetNewConnection()
            selectCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.SelectCommand = selectCommand

            Return adapter
        End Function

        ''' <summary>
        ''' Reads every join row for one visit. PopulateJoin for a visit reconciles joinTable
        ''' against this result.
        ''' </summary>
        Private Shared Function CreatePeopleByVisitByVisitDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
            Dim selectCommand As DbCommand = Common.GetNewCommand()
            selectCommand.CommandText = "SELECT * " &
                "FROM   PeopleByVisit " &
                "WHERE  Visit_ID = @Visit_ID"
            selectCommand.Connection = Common.GetNewConnection()
            selectCommand.Parameters.Add(Common.CreateParameter("@Visit_ID", DbDataType.UniqueIdentifier, 16, "Visit_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.SelectCommand = selectCommand

            Return adapter
        End Function

        ''' <summary>
        ''' Inserts write only Visit_ID and Person_ID, and there is no update command. Changing an
        ''' attendee is therefore a delete of one pair and an insert of another.
        ''' </summary>
        Private Shared Function CreateModifyJoinTableDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
            Dim insertCommand As DbCommand = Common.GetNewCommand()
            Dim deleteCommand As DbCommand = Common.GetNewCommand()

            insertCommand.CommandText = "INSERT INTO PeopleByVisit (Visit_ID, Person_ID) " &
                "VALUES (@Visit_ID, @Person_ID)"
            insertCommand.Parameters.Add(Common.CreateParameter("@Visit_ID", DbDataType.UniqueIdentifier, 16, "Visit_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            deleteCommand.CommandText = "DELETE FROM PeopleByVisit " &
                "WHERE Visit_ID = @Visit_ID AND Person_ID = @Person_ID"
            deleteCommand.Parameters.Add(Common.CreateParameter("@Visit_ID", DbDataType.UniqueIdentifier, 16, "Visit_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

#End Region

#Region "Methods"

        ''' <summary>
        ''' Refreshes table with the visits visible to a principal. With keepChanges False, server
        ''' values replace pending local values for matching IDs. With True, visits that are locally
        ''' modified or deleted are first taken out of the fetched data, so the merge leaves those
        ''' rows as they are locally.
        ''' </summary>
        Friend Shared Sub Populate(ByVal principal As Valvivio.ValvivioPrincipal, Optional ByVal keepChanges As Boolean = False)
            Dim originalData As DataTable
            ' Returns without touching table when the database is marked unreachable, or when no
            ' schema exists and Common.FillSchema cannot load one. OrElse short-circuits, so
            ' FillSchema runs only while the table has no columns.
            If Not DatabaseState.CanConnect Then Return
            If Not (table.Columns.Count <> 0 OrElse Common.FillSchema(table)) Then Return
            ' Clone copies the columns and the primary key but no rows. Fill gets an empty target
            ' whose rows Merge can match to table by ID and Rows.Find can search.
            originalData = table.Clone()
            ' Only the side effect matters here: on first use the call loads
            ' ValvivioPrincipalSites. Its returned value is discarded.
            GetMaxRowVersionByPrincipal(principal.ID)
            ' The adapter's command and connection are shared by all callers, so setting
            ' parameters, opening, filling and closing all happen under one lock on the command.
            SyncLock visitByPrincipalAdapter.SelectCommand
                ' If the connection cannot be opened, the method returns quietly and table keeps
                ' its current rows.
                If Not Common.OpenConnection(visitByPrincipalAdapter.SelectCommand.Connection) Then Return
                visitByPrincipalAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principal.ID
                visitByPrincipalAdapter.SelectCommand.Parameters("@Session_ID").Value = principal.SessionID
                Try
                    ' A failing Fill is logged and ends the refresh. The Finally still closes the
                    ' connection, and nothing is merged.
                    visitByPrincipalAdapter.Fill(originalData)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    Return
                Finally
                    visitByPrincipalAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' GetChanges returns Nothing when no row is pending, and that skips the filtering
            ' below.
            Dim changes As DataTable = table.GetChanges()

            If keepChanges And changes IsNot Nothing Then
                ' MaxDegreeOfParallelism 1 makes the body handle one row at a time. Removals from
                ' originalData, which DataTable does not synchronize, therefore cannot overlap.
                Parallel.ForEach(changes.AsEnumerable(), New ParallelOptions With {.MaxDegreeOfParallelism = 1}, Sub(row)
                                                             ' The ID is read from the Original version because
                                                             ' that version exists for both Modified and Deleted
                                                             ' rows, while the Current version of a Deleted row
                                                             ' cannot be read.
                                                             If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                                 'Delete the original row from the dataset, since the version in the table takes precedence
                                                                 'This accounts for those rows which have been modified using the primary key but still have pending local changes
                                                                 Dim originalRow = originalData.Rows.Find({row("ID", DataRowVersion.Original)})

                                                                 If originalRow IsNot Nothing Then originalData.Rows.Remove(originalRow)
                                                             End If
                                                         End Sub)
            End If
            SyncLock table
                ' Merge with preserveChanges False matches rows by primary key and overwrites
                ' local current values with the fetched ones. Fetched visits with new IDs are
                ' added, and local rows missing from the result stay in table.
                table.Merge(originalData, False)
            End SyncLock

        End Sub

        ''' <summary>
        ''' Refreshes one person's visits, raises VisitModified for visits whose RowVersion changed,
        ''' then refreshes that person's join rows. Unlike the principal overload, a failed Open
        ''' marks the database unreachable. A failing Fill is not caught here, so its exception
        ''' reaches the caller after the connection is closed.
        ''' </summary>
        Friend Shared Sub Populate(ByVal person As Valvivio.Person, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            If Not DatabaseState.CanConnect Then Return
            If Not (table.Columns.Count <> 0 OrElse Common.FillSchema(table)) Then Return

            Dim originalData As DataTable = table.Clone()
            GetMaxRowVersionByPerson(person.ID)
            SyncLock visitByPersonAdapter.SelectCommand
                visitByPersonAdapter.SelectCommand.Parameters("@Person_ID").Value = person.ID
                Try
                    visitByPersonAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' With CanConnect False, every later Populate and PopulateJoin returns at once
                    ' until CanConnect is set back.
                    DatabaseState.CanConnect = False
                    Return
                End Try
                Try
                    visitByPersonAdapter.Fill(originalData)
                Finally
                    visitByPersonAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Copy keeps rows and their states as they were before the merge. The modified-row
            ' query below compares against this snapshot.
            Dim originalTable As DataTable = table.Copy
            Dim changes As DataTable = table.GetChanges()
            If keepChanges AndAlso changes IsNot Nothing Then
                ' Merging the fetched rows into the pending changes with preserveChanges True
                ' keeps the local current values and adds the other fetched visits. The combined
                ' table then overwrites table, so local edits survive the refresh.
                changes.Merge(originalData, True)

                SyncLock table
                    table.Merge(changes, False)
                End SyncLock
            Else
                SyncLock table
                    table.Merge(originalData, False)
                End SyncLock
            End If

            ' Inner-joins the merged table with the pre-merge snapshot on ID, leaving out Deleted
            ' rows on both sides because their current values cannot be read. A visit is reported
            ' when its old RowVersion was NULL or differs from the new one. For example, a visit
            ' cached with version v1 and returned with v2 is reported, while a visit that was not
            ' in the snapshot is not joined and raises nothing.
            Dim modifiedRows = From currentRow As DataRow In table.AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) Join originalRow As DataRow In originalTable.AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted)
                               On currentRow("ID") Equals originalRow("ID")
                               Where IsDBNull(originalRow("RowVersion")) OrElse TimestampOperators.Compare(currentRow("RowVersion"), originalRow("RowVersion")) <> 0
                               Select currentRow

            For Each modifiedRow In modifiedRows
                RaiseEvent VisitModified(CType(modifiedRow("ID"), Guid))
            Next

            ' Visits are merged before join rows, and GetVisits by person joins the two tables
            ' only after both refreshes have run.
            PopulateJoin(person, keepChanges)
        End Sub

        ''' <summary>
        ''' Refreshes the join rows of one person. A locally Modified row copies its writable
        ''' columns into the matching fetched row, and a locally Deleted row removes the matching
        ''' fetched row, before the fetched rows are merged. With keepChanges True, pending local
        ''' values also win the final merge.
        ''' </summary>
        Private Shared Sub PopulateJoin(ByVal person As Valvivio.Person, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            If Not DatabaseState.CanConnect Then Return
            If Not (table.Columns.Count <> 0 OrElse Common.FillSchema(table)) Then Return

            ' The whole refresh runs under the joinTable lock, so the snapshot, the pending
            ' changes and the merge all see the same local state.
            SyncLock joinTable
                Dim changes As DataTable = joinTable.Clone()
                ' Copy keeps row states, which the loop below uses to find local edits. Clone
                ' gives an empty, keyed target for Fill.
                Dim originalTable As DataTable = joinTable.Copy()
                Dim originalData As DataTable = joinTable.Clone()
                SyncLock selectFromJoinTableByVisitAdapter
                    selectFromJoinTableByPersonAdapter.SelectCommand.Parameters("@Person_ID").Value = person.ID
                    Try
                        selectFromJoinTableByPersonAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return
                    End Try

                    Try
                        selectFromJoinTableByPersonAdapter.Fill(originalData)
                    Finally
                        selectFromJoinTableByPersonAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                'Remove any rows which have been modified - logically they correspond to rows which have been locally modified also
                'The ones in the joinTable take precedence (eg addVisitor with modifying the RowVersion)
                changes = joinTable.GetChanges()

                ' Return inside the lambda ends handling of the current row only. A Modified row
                ' therefore skips the removal below, and its edited values stay in the fetched
                ' row.
                Parallel.ForEach(originalTable.AsEnumerable(), New ParallelOptions With {.MaxDegreeOfParallelism = 1}, Sub(row)
                                                                   If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                                       'Delete the original row from the dataset, since the version in the table takes precedence
                                                                       'This accounts for those rows which have been modified using the primary key but still have pending local changes
                                                                       Dim originalRow = originalData.Rows.Find({row("Visit_ID", DataRowVersion.Original), row("Person_ID", DataRowVersion.Original)})

                                                                       If originalRow IsNot Nothing Then
                                                                           If row.RowState = DataRowState.Modified Then
                                                                               ' Columns marked ReadOnly are skipped because
                                                                               ' assigning them throws. Every other column takes
                                                                               ' the local value, so the later merge brings back
                                                                               ' the local edit.
                                                                               For i As Integer = 0 To row.ItemArray.Count - 1
                                                                                   If Not row.Table.Columns(i).ReadOnly Then originalRow(i) = row(i)
                                                                               Next
                                                                               Return
                                                                           End If
                                                                           originalData.Rows.Remove(originalRow)
                                                                       End If
                                                                   End If
                                                               End Sub)

                If changes IsNot Nothing Then
                    ' preserveChanges follows keepChanges. With True, pending local values win
                    ' over fetched ones. With False, the fetched values, already patched above,
                    ' replace them.
                    changes.Merge(originalData, keepChanges)

                    ' MissingSchemaAction.Ignore drops any fetched column that joinTable lacks
                    ' instead of adding it.
                    joinTable.Merge(changes, False, MissingSchemaAction.Ignore)
                Else
                    joinTable.Merge(originalData, False, MissingSchemaAction.Ignore)
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' Reconciles joinTable with the attendees the server holds for one visit. Pending local
        ''' deletions of pairs the server still has can be discarded, local pairs the server no
        ''' longer has are removed, and PeopleByVisitDeleted is raised for each pair taken out
        ''' before the fetched rows are merged.
        ''' </summary>
        Friend Shared Sub PopulateJoin(ByVal visit As Valvivio.Visit, ByVal KeepChanges As Boolean)
            If Not DatabaseState.CanConnect Then Return
            If Not (table.Columns.Count <> 0 OrElse Common.FillSchema(table)) Then Return

            SyncLock joinTable
                Dim originalData As DataTable = joinTable.Clone()
                ' Changes are taken before the fetch and inside the joinTable lock, so each
                ' Deleted row in this copy still has a Deleted counterpart in joinTable when the
                ' loop looks for it.
                Dim changes As DataTable = joinTable.GetChanges()
                SyncLock selectFromJoinTableByVisitAdapter
                    selectFromJoinTableByVisitAdapter.SelectCommand.Parameters("@Visit_ID").Value = visit.ID
                    Try
                        selectFromJoinTableByVisitAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return
                    End Try
                    Try
                        selectFromJoinTableByVisitAdapter.Fill(originalData)
                    Finally
                        selectFromJoinTableByVisitAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                If KeepChanges And changes IsNot Nothing Then
                    'Remove any rows which have been modified - logically they correspond to rows which have been locally modified also
                    'The ones in the joinTable take precedence (eg addVisitor with modifying the RowVersion)
                    Parallel.ForEach(changes.AsEnumerable(), New ParallelOptions With {.MaxDegreeOfParallelism = 1}, Sub(row)
                                                                 If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                                     Dim originalRow = originalData.Rows.Find({row("Visit_ID", DataRowVersion.Original), row("Person_ID", DataRowVersion.Original)})

                                                                     If originalRow IsNot Nothing Then
                                                                         If row.RowState = DataRowState.Modified Then
                                                                             For i As Integer = 0 To row.ItemArray.Count - 1
                                                                                 If Not row.Table.Columns(i).ReadOnly Then originalRow(i) = row(i)
                                                                             Next
                                                                             Return
                                                                         End If
                                                                         ' A pair deleted locally but still present on the
                                                                         ' server is dropped from the fetched data and
                                                                         ' reported. It is then taken out of joinTable with
                                                                         ' Rows.Remove, which discards the row together with
                                                                         ' its pending deletion, so GetChanges no longer
                                                                         ' lists it and no later Update sends that delete.
                                                                         originalData.Rows.Remove(originalRow)
                                                                         RaiseEvent PeopleByVisitDeleted(CType(row("Person_ID", DataRowVersion.Original), Guid), visit.ID)
                                                                         ' First finds the live Deleted row by its original
                                                                         ' key values; the lock held since changes was taken
                                                                         ' guarantees a match exists.
                                                                         joinTable.Rows.Remove(joinTable.AsEnumerable.First(Function(x) x.RowState = DataRowState.Deleted AndAlso Equals(x("Visit_ID", DataRowVersion.Original), row("Visit_ID", DataRowVersion.Original)) AndAlso Equals(x("Person_ID", DataRowVersion.Original), row("Person_ID", DataRowVersion.Original))))
                                                                     End If
                                                                 End If
                                                             End Sub)
                End If

                'Delete the rows which have been changed
                Dim rowsToBeDeleted As New List(Of DataRow)

                ' Selects the live rows of this visit. Deleted rows are excluded because reading
                ' their current Visit_ID would throw.
                Dim rowsToBeDeleted2 = From row In joinTable.Rows
                                       Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Visit_ID"), Guid) = visit.ID
                                       Select CType(row, DataRow)

                ' A live pair missing from the server result is queued for removal. With P1 and P2
                ' cached for a visit and only P1 returned, P2 is removed and reported. Locally
                ' Added pairs not yet saved are absent from the result too, so they are removed
                ' the same way.
                Parallel.ForEach(rowsToBeDeleted2.ToList(), New ParallelOptions With {.MaxDegreeOfParallelism = 1}, Sub(row)

                                                                If originalData.Rows.Find({row("Visit_ID"), row("Person_ID")}) Is Nothing Then
                                                                    rowsToBeDeleted.Add(row)
                                                                End If
                                                            End Sub)

                For Each row As DataRow In rowsToBeDeleted
                    RaiseEvent PeopleByVisitDeleted(CType(row("Person_ID"), Guid), visit.ID)
                    ' Rows.Remove detaches the row outright, so no delete is queued for the
                    ' database. The event only tells listeners that the pair is gone locally.
                    joinTable.Rows.Remove(row)
                Next

                ' Merge with preserveChanges False then adds the fetched pairs and overwrites
                ' matching local rows with server values.
                joinTable.Merge(originalData, False)
            End SyncLock
        End Sub

        ''' <summary>
        ''' PersonSettingsBySite is refreshed for the principal before the visits. The result holds
        ''' every row in table, including visits cached by earlier refreshes for persons. It is a
        ''' deferred query, so each enumeration builds a new Visit object for each row.
        ''' </summary>
        Public Shared Function GetVisits(ByVal principal As Valvivio.ValvivioPrincipal) As IEnumerable(Of Valvivio.Visit)
            JoinPersonSettingsBySite.Populate(principal)
            Populate(principal, False)
            ' Without a schema the refresh could not run, so an empty sequence is returned instead
            ' of reading columns that do not exist.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.Visit)()
            Return From row In table Select New Valvivio.Visit(row)
        End Function

        ''' <summary>
        ''' Returns only visits joined to a join row for this person. The two-column key on
        ''' joinTable keeps a visit from matching the same person twice. Like the principal
        ''' overload, the query is deferred.
        ''' </summary>
        Public Shared Function GetVisits(ByVal person As Valvivio.Person) As IEnumerable(Of Valvivio.Visit)
            Populate(person)
            If table.Columns.Count = 0 OrElse joinTable.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.Visit)()
            Return From row In table Join row2 In joinTable On row.Field(Of Guid)("ID") Equals row2.Field(Of Guid)("Visit_ID")
                   Where row2.Field(Of Guid)("Person_ID").Equals(person.ID)
                   Select New Valvivio.Visit(row)
        End Function

        ''' <summary>
        ''' Adds the pair to the local PeopleByVisit table, inserts it through the caller's
        ''' transaction, then saves the person as a visitor in the same transaction. A pair already
        ''' present locally fails at Rows.Add with a constraint error before anything reaches the
        ''' database.
        ''' </summary>
        Public Shared Sub AddPersonToVisit(ByVal visitID As Guid, ByVal personID As Guid, ByVal transaction As DbTransaction)
            'Add the new row to the dataset with data
            Dim row As DataRow = Common.ds.Tables("PeopleByVisit").NewRow()
            row("Person_ID") = personID
            row("Visit_ID") = visitID

            Common.ds.Tables("PeopleByVisit").Rows.Add(row)

            'Persist to the database using the join table adapter
            Dim insertCommand As DbCommand = modifyJoinTableAdapter.InsertCommand
            ' The shared insert command was built without a connection, so it is pointed at the
            ' transaction's connection and transaction on every call.
            insertCommand.Connection = transaction.Connection
            insertCommand.Transaction = transaction
            ' Update with a one-row array sends only this row, not other pending rows of the
            ' table.
            modifyJoinTableAdapter.Update(New DataRow() {row})
            Person.SaveVisitor(personID, transaction)
        End Sub

        ''' <summary>
        ''' Marks the local pair deleted and deletes it through the caller's transaction. Returns
        ''' True once Update reports an affected row and the person has been saved as a visitor, and
        ''' False when the pair is not in the local table.
        ''' </summary>
        Public Shared Function RemovePersonFromVisit(ByVal visitID As Guid, ByVal personID As Guid, ByVal transaction As DbTransaction) As Boolean

            Dim row As DataRow = Common.ds.Tables("PeopleByVisit").Rows.Find({visitID, personID})

            If row IsNot Nothing Then

                ' Delete on a row that is still Added removes it from the table at once instead of
                ' marking it Deleted.
                row.Delete()

                Dim deleteCommand As DbCommand = modifyJoinTableAdapter.DeleteCommand
                deleteCommand.Connection = transaction.Connection
                deleteCommand.Transaction = transaction

                If modifyJoinTableAdapter.Update(New DataRow() {row}) <> 0 Then
                    Person.SaveVisitor(personID, transaction)
                    Return True
                End If

            End If

            Return False

        End Function

        ''' <summary>
        ''' Common.CreateRow builds the row. Save adds it to the Visit table later if it is still
        ''' detached.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Return Common.CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)

            Common.DeleteRow(row)
        End Sub

        ''' <summary>
        ''' A new row is detached and has no Original version; only such a row is added to the Visit
        ''' table so that Common.Save can insert it. Every save uses the inline SQL of
        ''' visitByPersonAdapter, whichever adapter loaded the row.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                Common.ds.Tables("Visit").Rows.Add(row)
            End If
            Common.Save(row, visitByPersonAdapter, transaction)

        End Sub

        ''' <summary>
        ''' Accepts the pair's pending change, so the pair no longer appears in GetChanges and the
        ''' refresh logic treats it as unchanged. Does nothing when the pair is not found.
        ''' </summary>
        Public Shared Sub AcceptChanges(ByVal visitID As Guid, ByVal personID As Guid)

            Dim row As DataRow = Common.ds.Tables("PeopleByVisit").Rows.Find({visitID, personID})
            If row IsNot Nothing Then
                row.AcceptChanges()
            End If
        End Sub

        ''' <summary>
        ''' Restores the pair's last accepted values and state, so a pair added since then is
        ''' removed. Does nothing when the pair is not found.
        ''' </summary>
        Public Shared Sub RejectChanges(ByVal visitID As Guid, ByVal personID As Guid)

            Dim row As DataRow = Common.ds.Tables("PeopleByVisit").Rows.Find({visitID, personID})
            If row IsNot Nothing Then
                row.RejectChanges()
            End If
        End Sub

        ''' <summary>
        ''' Joins the locally cached visits to this person's cached join rows and passes them to
        ''' GetMaxRowVersion. No database call is made here.
        ''' </summary>
        Friend Shared Function GetMaxRowVersionByPerson(ByVal personID As Guid) As Long

            Dim maxVersion As Long = (From VisitRow In Common.ds.Tables(tableName)
                                      Join PBV In Common.ds.Tables(joinTableName) On VisitRow("ID") Equals PBV("Visit_ID")
                                      Where CType(PBV("Person_ID"), Guid) = personID
                                      Select VisitRow).GetMaxRowVersion()

            Return maxVersion

        End Function

        Friend Shared Function GetMaxRowVersionByPrincipal(ByVal principalID As Guid) As Long

            ' ValvivioPrincipalSites is loaded only the first time, when the table does not exist
            ' yet.
            If Common.ds.Tables("ValvivioPrincipalSites") Is Nothing Then
                JoinValvivioPrincipalSites.Populate(principalID, False)
            End If

            ' The local join follows the principal query through PeopleByVisit,
            ' PersonSettingsBySite and ValvivioPrincipalSites, but without the session filter.
            ' Object.Equals compares the boxed Guid in the row with principalID by value, and a
            ' DBNull principal column simply fails the test.
            Dim maxVersion As Long = (From row In Common.ds.Tables("Visit")
                                      Join PBV In Common.ds.Tables("PeopleByVisit") On row("ID") Equals PBV("Visit_ID")
                                      Join PSS In Common.ds.Tables("PersonSettingsBySite") On PBV("Person_ID") Equals PSS("Person_ID")
                                      Join KPS In Common.ds.Tables("ValvivioPrincipalSites") On PSS("Site_ID") Equals KPS("Site_ID")
                                      Where Object.Equals(KPS("ValvivioPrincipal_ID"), principalID)
                                      Select row).GetMaxRowVersion()

            Return maxVersion

        End Function

        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

            ' An add is reported only when the row is already Unchanged at that point, so a row
            ' added locally and still Added is not reported. Commit and Rollback report rows whose
            ' changes were accepted or rejected, and Delete arrives through the RowDeleted
            ' handler.
            If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse
                e.Action = DataRowAction.Delete OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit Then
                RaiseEvent VisitChanged(e)
            End If

        End Sub

        ''' <summary>
        ''' Forwards join-row changes to VisitAttendeesChanged under the same rule as Row_Changed.
        ''' </summary>
        Private Shared Sub JoinRow_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

            If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse
                e.Action = DataRowAction.Delete OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit Then
                RaiseEvent VisitAttendeesChanged(e)
            End If

        End Sub

#End Region

    End Class
End Namespace
