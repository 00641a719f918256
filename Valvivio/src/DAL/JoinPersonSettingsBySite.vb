' Reads, merges and saves per-person, per-site settings rows held in PersonSettingsBySite, keyed
' by Person_ID and Site_ID. All state is shared: a schema-only DataTable built once, and one data
' adapter whose select reads a single person's rows limited to the current principal's working
' sites for its session. The Populate overloads load database rows into the shared table or a
' caller's working table, can reapply pending local edits, and raise PersonSettingBySiteDeleted or
' PersonSettingBySiteAdded for rows that vanished or newly appeared. Find and Create work against
' Common.ds.Tables(tableName), and Save sends rows through the shared adapter. Other functions run
' one-off queries for site visibility, the enrollment setting and site details for a group of
' people.
Imports System.Data.Common

Namespace DAL
    Friend Class JoinPersonSettingsBySite
#Region " Private Fields "

        ''' <summary>
        ''' Key into Common.ds.Tables, and the name used for schema creation and for the max row
        ''' version lookup.
        ''' </summary>
        Protected Shared tableName As String = "PersonSettingsBySite"
        ''' <summary>
        ''' Schema template built in the shared constructor; Populate clones it for scratch tables
        ''' and uses it as the working table when the caller passes Nothing.
        ''' </summary>
        Private Shared table As DataTable
        ''' <summary>
        ''' One adapter shared by every caller and thread; Populate locks its SelectCommand while
        ''' setting parameter values and filling, because those values are per-call state on a
        ''' shared object.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreatePersonSettingsBySiteDataAdapter()

#End Region

#Region " Private Methods "

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Builds the table schema once; each Populate method retries Common.FillSchema if the
        ''' column count is still zero, for example when the database was unreachable at this point.
        ''' </summary>
        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub
        ''' <summary>
        ''' The select is a parameterised text query, insert and update call stored procedures, and
        ''' delete is a two-statement text batch; Populate fills the select parameters per call.
        ''' </summary>
        Private Shared Function CreatePersonSettingsBySiteDataAdapter() As DbDataAdapter

            Dim da As DbDataAdapter = Common.GetNewDataAdapter()

            '
            ' SelectCommand
            Dim selectCommand As DbCommand = Common.GetNewCommand()
            ' The JOIN keeps only sites listed for both the principal and the session; a person
            ' with settings at three sites, two of them working sites in this session, yields two
            ' rows.
            selectCommand.CommandText = "SELECT PSBS.* FROM   PersonSettingsBySite PSBS        JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID WHERE  Person_ID = @Person_ID AND KPS.Session_ID = @Session_ID"
            ' Only the select command receives a connection in this method.
            selectCommand.Connection = Common.GetNewConnection

            ' The column-name arguments map parameters to DataRow columns for adapter updates; for
            ' the select, Populate writes the values directly.
            Dim parameter As DbParameter = Common.CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, Nothing)
            selectCommand.Parameters.Add(parameter)
            parameter = Common.CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, Nothing)
            selectCommand.Parameters.Add(parameter)
            parameter = Common.CreateParameter("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, Nothing)
            selectCommand.Parameters.Add(parameter)

            da.SelectCommand = selectCommand


            '
            ' InsertCommand
            Dim insertCommand As DbCommand = Common.GetNewCommand()
            insertCommand.CommandText = "InsertPersonSettingsBySite"
            insertCommand.CommandType = CommandType.StoredProcedure

            ' Insert reads Current values, so a new row supplies the key it was created with.
            parameter = Common.CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, Nothing)
            insertCommand.Parameters.Add(parameter)
            parameter = Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, Nothing)
            insertCommand.Parameters.Add(parameter)
            parameter = Common.CreateParameter("@IntrusionUserNumber", Enums.DbDataType.Int, 4, "IntrusionUserNumber", DataRowVersion.Current, True, Nothing)
            insertCommand.Parameters.Add(parameter)

            da.InsertCommand = insertCommand


            ' 
            ' UpdateCommand
            ' 
            Dim updateCommand As DbCommand = Common.GetNewCommand()
            updateCommand.CommandText = "UpdatePersonSettingsBySite"
            updateCommand.CommandType = CommandType.StoredProcedure

            parameter = Common.CreateParameter("@IntrusionUserNumber", Enums.DbDataType.Int, 4, "IntrusionUserNumber", DataRowVersion.Current, True, Nothing)
            updateCommand.Parameters.Add(parameter)
            ' Update locates the row by the key and RowVersion as first loaded (Original version),
            ' so local edits to the key columns do not change which database row is targeted.
            parameter = Common.CreateParameter("@Original_Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, Nothing)
            updateCommand.Parameters.Add(parameter)
            parameter = Common.CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, Nothing)
            updateCommand.Parameters.Add(parameter)
            ' RowVersion travels as 8 bytes of binary data, taken from the row as it was read.
            parameter = Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, Nothing)
            updateCommand.Parameters.Add(parameter)

            da.UpdateCommand = updateCommand


            ' 
            ' DeleteCommand
            ' 
            Dim deleteCommand As DbCommand = Common.GetNewCommand
            ' One delete removes both the settings row and the person's PersonOptionalFields rows
            ' for that site, using the same original key values.
            deleteCommand.CommandText = "DELETE FROM PersonSettingsBySite WHERE Person_ID = @Original_Person_ID AND Site_ID = @Original_Site_ID; DELETE FROM [PersonOptionalFields] WHERE Person_ID = @Original_Person_ID AND Site_ID = @Original_Site_ID;"

            ' Original values are needed because a deleted DataRow has no Current version to read.
            parameter = Common.CreateParameter("@Original_Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, Nothing)
            deleteCommand.Parameters.Add(parameter)
            parameter = Common.CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, Nothing)
            deleteCommand.Parameters.Add(parameter)

            da.DeleteCommand = deleteCommand


            Return da


        End Function

        'code modified to only get the site data from the designated site or from those sites that a user has access to.
        'All site data will nolonger be brought back.
        Public Shared Event PersonSettingBySiteDeleted(ByVal PersID As Guid, ByVal SiteID As Guid, ByVal e As EventArgs)
        ''' <summary>
        ''' Reads the person's rows into tempTable, optionally carries pending local edits onto
        ''' them, marks or reports rows that disappeared, merges the result into workingTable, then
        ''' raises Added for rows that were not there before.
        ''' </summary>
        Friend Shared Sub Populate(personID As Guid, workingTable As DataTable, keepChanges As Boolean, personWasModified As Boolean)
            ' With no connection the working table is left untouched and no events are raised.
            If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub
            If table.Columns.Count = 0 Then
                If Common.FillSchema(table) = False Then Return
            End If

            ' Nothing means the shared schema table itself is refreshed.
            If workingTable Is Nothing Then workingTable = table

            ' Rows.Find on tempTable relies on the primary key that Clone copies with the schema.
            Dim tempTable As DataTable = table.Clone()

            SyncLock theAdapter.SelectCommand
                ' The thread principal must be a ValvivioPrincipal; any other principal fails the
                ' cast.
                theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
                theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID
                theAdapter.SelectCommand.Parameters("@Session_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).SessionID

                ' Exit Sub inside SyncLock still releases the lock; nothing is merged in that
                ' case.
                If Common.OpenConnection(theAdapter.SelectCommand.Connection) = False Then Exit Sub
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    ' Finally closes the connection even when Fill throws; the exception still
                    ' reaches the caller.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Process Data Database Changes to Working Data
            '=====================================================================
            If keepChanges = True Then
                ' Local edits are reconciled only when the caller both keeps changes and reports
                ' the person as modified.
                If personWasModified = True Then
                    Dim dataRows As New List(Of DataRow)
                    ' GetChanges returns a detached copy of the changed rows, or Nothing when
                    ' there are none, so matching rows are looked up again in workingTable below.
                    Dim changesTable As DataTable = workingTable.GetChanges
                    If changesTable IsNot Nothing Then
                        ' CurrentRows picks up added and modified rows; deleted rows are excluded
                        ' by that filter and are gathered separately on the next line.
                        dataRows.AddRange(changesTable.Select(String.Format("Person_ID = '{0}'", personID), Nothing, DataViewRowState.CurrentRows))
                        dataRows.AddRange(changesTable.Select(String.Format("Person_ID = '{0}'", personID), Nothing, DataViewRowState.Deleted))
                    End If

                    For Each changedRow As DataRow In dataRows
                        If Not changedRow.RowState = DataRowState.Detached Then
                            ' Deleted rows have no Current version, and Modified rows use Original
                            ' so the key matches what the database holds rather than an unsaved
                            ' edit.
                            Dim rowVersion As DataRowVersion = If(changedRow.RowState = DataRowState.Deleted Or changedRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                            ' No match means the database no longer returns this key for the
                            ' principal's working sites in this session.
                            Dim tempRow As DataRow = tempTable.Rows.Find(New Object() {changedRow("Person_ID", rowVersion), changedRow("Site_ID", rowVersion)})
                            If tempRow Is Nothing Then
                                ' A locally modified row missing from the database is turned into
                                ' a pending insert so the user's edits are written again on the
                                ' next save.
                                If Not changedRow.RowState = DataRowState.Added And Not changedRow.RowState = DataRowState.Deleted Then
                                    Dim dbChangedRow As DataRow = workingTable.Rows.Find(New Object() {changedRow("Person_ID", rowVersion), changedRow("Site_ID", rowVersion)})
                                    If dbChangedRow IsNot Nothing Then
                                        ' NewRow serves only as a value buffer here; it is never
                                        ' added to the table.
                                        Dim updatedRowData As DataRow = workingTable.NewRow()
                                        For Each column As DataColumn In workingTable.Columns
                                            If column.ReadOnly = False Then updatedRowData(column.ColumnName) = dbChangedRow(column.ColumnName)
                                        Next
                                        ' SetAdded throws unless the row is Unchanged, so
                                        ' RejectChanges must run first; it also restores the
                                        ' original values, which the loop below overwrites with
                                        ' the saved edits, while read-only columns keep their
                                        ' restored values.
                                        dbChangedRow.RejectChanges()
                                        dbChangedRow.SetAdded()
                                        For Each column As DataColumn In workingTable.Columns
                                            If column.ReadOnly = False Then dbChangedRow(column.ColumnName) = updatedRowData(column.ColumnName)
                                        Next
                                    End If
                                ElseIf changedRow.RowState = DataRowState.Deleted Then
                                    ' A row the user deleted that is also gone from the database
                                    ' is reported with its original key values.
                                    RaiseEvent PersonSettingBySiteDeleted(changedRow("Person_ID", DataRowVersion.Original), changedRow("Site_ID", DataRowVersion.Original), New EventArgs)
                                End If
                            End If
                        End If
                    Next
                End If
            End If


            ' Update the WorkingTable with values from TempTable
            '===========================================================================
            Dim selectedRows() As DataRow = workingTable.Select(String.Format("Person_ID = '{0}'", personID))

            ' Iterates a snapshot because row states are changed inside the loop.
            For Each workingRow As DataRow In selectedRows.ToArray
                If Not workingRow.RowState = DataRowState.Detached Then
                    Dim rowVersion As DataRowVersion = If(workingRow.RowState = DataRowState.Deleted Or workingRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                    Dim tempRow As DataRow = tempTable.Rows.Find(New Object() {workingRow("Person_ID", rowVersion), workingRow("Site_ID", rowVersion)})
                    ' The row is held locally but was not returned by the database read, and it is
                    ' not a pending local insert.
                    If tempRow Is Nothing And Not workingRow.RowState = DataRowState.Added Then
                        ' Only an unchanged row of a modified person is re-marked as Added, so it
                        ' will be inserted on save; every other such row is reported as deleted
                        ' instead.
                        If keepChanges = True And personWasModified = True And workingRow.RowState = DataRowState.Unchanged Then
                            'if the person has changed this row must have been deleted in the database or from another record being removed.
                            Dim rowToUpdate As DataRow = workingTable.Rows.Find(New Object() {workingRow("Person_ID", rowVersion), workingRow("Site_ID", rowVersion)})
                            ' Rows.Find returns the row already held in workingTable, so SetAdded
                            ' changes that row's state in place.
                            If rowToUpdate IsNot Nothing Then
                                rowToUpdate.SetAdded()
                            End If
                        Else
                            ' The event only notifies listeners; the row itself stays in
                            ' workingTable.
                            RaiseEvent PersonSettingBySiteDeleted(workingRow("Person_ID"), workingRow("Site_ID"), New EventArgs)
                        End If
                    ElseIf tempRow IsNot Nothing Then
                        If keepChanges = True Then
                            If personWasModified = True Then
                                ' Merge below runs with preserveChanges False, so incoming values
                                ' overwrite the working row; copying the user's changed writable
                                ' columns into tempRow first keeps those edits through the merge.
                                For Each dc As DataColumn In workingTable.Columns
                                    If dc.ReadOnly = False AndAlso Common.ColumnWasChanged(workingRow, dc) Then
                                        tempRow(dc.ColumnName) = workingRow(dc.ColumnName)
                                    End If
                                Next dc
                            End If
                        End If
                    End If
                End If
            Next workingRow

            'setup a list of sitesId we will check for a site that the user has less than access
            Dim sitesToCheck As New List(Of Guid)
            ' Collects database rows with no matching local row so Added can be raised for them
            ' after the merge; for example, if the database returns sites A and B and workingTable
            ' holds only A, B is collected.
            For Each tempRow As Object In tempTable.Rows
                Dim tempPersonID As Object = tempRow("Person_ID")
                Dim tempSiteID As Object = tempRow("Site_ID")
                ' The match uses the same Original-or-Current key rule as above and skips detached
                ' rows.
                If selectedRows.FirstOrDefault(Function(x As DataRow)
                                                   Dim xRowVersion As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Current)
                                                   Return x.RowState <> DataRowState.Detached AndAlso (Object.Equals(x("Person_ID", xRowVersion), tempPersonID) And Object.Equals(x("Site_ID", xRowVersion), tempSiteID))
                                               End Function) Is Nothing Then
                    sitesToCheck.Add(tempSiteID)
                End If
            Next

            ' MissingSchemaAction.Ignore drops incoming columns the working table lacks.
            SyncLock workingTable
                workingTable.Merge(tempTable, False, MissingSchemaAction.Ignore)
            End SyncLock
            For Each siteID As Guid In sitesToCheck
                ' Find searches Common.ds.Tables(tableName), not workingTable, so the event is
                ' raised only when that table holds the row.
                Dim personSiteSetting As DataRow = Find(personID, siteID)
                If personSiteSetting IsNot Nothing Then
                    RaiseEvent PersonSettingBySiteAdded(personSiteSetting, New EventArgs)
                End If
            Next


        End Sub

        ''' <summary>
        ''' Loads settings for every site in any of the principal's working-site entries, with no
        ''' person or session filter, into the shared table, and raises no events.
        ''' </summary>
        Friend Shared Sub Populate(principal As Global.Valvivio.ValvivioPrincipal)
            If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub
            If table.Columns.Count = 0 Then
                If Common.FillSchema(table) = False Then Exit Sub
            End If

            Using dbConnection As DbConnection = Common.GetNewConnection()
                ' DISTINCT matters because the JOIN has no session filter: a site listed for the
                ' principal in two sessions would otherwise return each settings row twice.
                Using getCommand As DbCommand = Common.GetNewCommand("SELECT DISTINCT PSBS.* FROM   PersonSettingsBySite PSBS        JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID", dbConnection)
                    getCommand.Parameters.Add(Common.CreateParameterWithValue(
                                                  "@ValvivioPrincipal_ID",
                                                  Enums.DbDataType.UniqueIdentifier,
                                                  16,
                                                  "KPS.ValvivioPrincipal_ID",
                                                  principal.ID))
                    ' Parameters are attached first; if the connection cannot open, the table
                    ' keeps its current rows.
                    If Common.OpenConnection(dbConnection) = False Then Exit Sub
                    Using getAdapter As DbDataAdapter = Common.GetNewDataAdapter(getCommand)
                        ' With a primary key on the target, rows already present are refreshed
                        ' rather than duplicated.
                        getAdapter.Fill(table)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Raised with the row found in Common.ds.Tables(tableName), not with the row from a
        ''' scratch table.
        ''' </summary>
        Public Shared Event PersonSettingBySiteAdded(ByVal r As DataRow, ByVal e As EventArgs)

        ''' <summary>
        ''' Adds one site's settings rows for people whose Person row is not marked deleted, then
        ''' raises Added for each person who had no row for that site before.
        ''' </summary>
        Friend Shared Sub PopulatePersonSettingsBySite(principal As Global.Valvivio.ValvivioPrincipal, siteID As Guid)
            If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub
            If table.Columns.Count = 0 Then
                If Common.FillSchema(table) = False Then Exit Sub
            End If

            ' Runs only when the shared table already holds rows, so this extends an earlier load
            ' and never performs the first one.
            If table.Rows.Count > 0 Then
                Dim selectTable As DataTable = table.Clone
                Using dbConnection As DbConnection = Common.GetNewConnection()
                    Using getCommand As DbCommand = Common.GetNewCommand("SELECT DISTINCT PSBS.* FROM PersonSettingsBySite PSBS        JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID        JOIN Person P ON PSBS.Person_ID = P.ID        WHERE P.Deleted = 0 and PSBS.Site_ID = @Site_ID ", dbConnection)
                        getCommand.Parameters.Add(Common.CreateParameterWithValue(
                                                      "@ValvivioPrincipal_ID",
                                                      Enums.DbDataType.UniqueIdentifier,
                                                      16,
                                                      principal.ID))
                        getCommand.Parameters.Add(Common.CreateParameterWithValue(
                                                      "@Site_ID",
                                                      Enums.DbDataType.UniqueIdentifier,
                                                      16,
                                                      siteID))
                        If Common.OpenConnection(dbConnection) = False Then Exit Sub
                        Using getAdapter As DbDataAdapter = Common.GetNewDataAdapter(getCommand)
                            getAdapter.Fill(selectTable)
                        End Using
                    End Using
                End Using

                ' An empty result leaves the shared table untouched and raises nothing.
                If selectTable.Rows.Count > 0 Then
                    'now cheeck to see if any of the rows came back are already captured
                    Dim notCapturedIDs As List(Of Guid) = New List(Of Guid)(From r In table.Rows.Cast(Of Object)() Where DirectCast(r("Site_ID"), Guid) = siteID Select DirectCast(r("Person_ID"), Guid))
                    ' The rows for people not in that list; both lists are built before the merge
                    ' so the comparison sees the rows held beforehand. Example: table holds P1 and
                    ' P2 at the site and the query returns P1 and P3, so only P3 is kept and one
                    ' event follows.
                    Dim r2 As List(Of DataRow) = New List(Of DataRow)(From r As DataRow In selectTable Where Not notCapturedIDs.Contains(DirectCast(r("Person_ID"), Guid)) Select r)
                    SyncLock Common.ds.Tables(tableName)
                        ' BeginLoadData suspends notifications, index upkeep and constraint checks
                        ' during the merge, and EndLoadData restores them.
                        Common.ds.Tables(tableName).BeginLoadData()
                        Common.ds.Tables(tableName).Merge(selectTable, False, MissingSchemaAction.Ignore)
                        Common.ds.Tables(tableName).EndLoadData()
                    End SyncLock
                    For Each site As DataRow In r2
                        ' Find fetches the merged row from the shared table so listeners receive
                        ' the row that will be kept.
                        RaiseEvent PersonSettingBySiteAdded(Find(site("Person_ID"), site("Site_ID")), New EventArgs)
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' People in the common table have the shared table refreshed; others are read into a fresh
        ''' clone so the shared table is not touched. The returned query is lazy and wraps rows when
        ''' enumerated, while Populate itself has already run.
        ''' </summary>
        Public Shared Function GetSiteSettings(person As Global.Valvivio.Person) As IEnumerable(Of PersonSettingsBySite)
            Dim siteSettings As IEnumerable(Of PersonSettingsBySite)
            If person.IsInCommonTable Then
                ' keepChanges False means pending edits are not reapplied and merged database
                ' values overwrite them.
                Populate(person.ID, Nothing, False, False)
                siteSettings = From row As DataRow In table
                               Where row("Person_ID").Equals(person.ID)
                               Select New PersonSettingsBySite(row, person)

            Else
                Dim tempTable As DataTable = table.Clone
                Populate(person.ID, tempTable, False, False)
                siteSettings = From row As DataRow In tempTable
                               Where row("Person_ID").Equals(person.ID)
                               Select New PersonSettingsBySite(row, person)

            End If
            Return siteSettings
        End Function

        ''' <summary>
        ''' Returns the schema only, with no rows.
        ''' </summary>
        Public Shared Function GetTableCopy() As DataTable
            Return table.Clone()
        End Function

        ''' <summary>
        ''' Find-or-add: an existing row with the same key is returned, never a duplicate. A new row
        ''' is Added with only its two key columns set.
        ''' </summary>
        Public Shared Function Create(person As Global.Valvivio.Person, siteID As Guid, workingTable As DataTable) As DataRow
            Dim row As DataRow = Nothing
            If person.IsInCommonTable Then
                Dim personID As Guid = person.ID
                row = Find(personID, siteID)
                If row Is Nothing Then
                    row = Common.ds.Tables(tableName).NewRow
                    row("Person_ID") = personID
                    row("Site_ID") = siteID
                    Common.ds.Tables(tableName).Rows.Add(row)
                End If

            Else
                Dim personID As Guid = person.ID
                ' Rows.Find requires the working table to have the Person_ID, Site_ID primary key,
                ' as clones of the shared table do.
                row = workingTable.Rows.Find(New Object() {personID, siteID})
                If row Is Nothing Then
                    row = workingTable.NewRow
                    row("Person_ID") = person.ID
                    row("Site_ID") = siteID
                    workingTable.Rows.Add(row)
                End If

            End If

            Return row
        End Function

        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            ' The shared adapter's stored procedures and delete batch do the database work, inside
            ' the given transaction.
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Function Find(ByVal personID As Guid, ByVal siteID As Guid) As DataRow
            ' The key array must be ordered Person_ID then Site_ID to match the primary key;
            ' returns Nothing when no row matches.
            Return Common.ds.Tables(tableName).Rows.Find(New Object() {personID, siteID})
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            Common.DeleteRow(row)
        End Sub

        Friend Shared Function GetMaxRowVersion(personID As Guid) As Long
            ' Delegates to Common with this table's name, filtered by Person_ID.
            Return Common.GetMaxRowVersion(tableName, "Person_ID", personID)
        End Function

#End Region

#Region " Public Methods "

        'Code modified to check that user can see that persons site
        Public Shared Function InSiteNotSeenByUser(ByVal personID As Guid) As Boolean
            ' Starts as True, so a connection failure below also reports the person as outside the
            ' user's sites.
            Dim notSeenBySite As Boolean = True
            ' The LEFT JOIN with Site_ID IS NULL keeps only the person's sites with no
            ' ValvivioPrincipalSites entry for this principal.
            Dim commandText As String = "SELECT PersonSettingsBySite.Site_ID FROM PersonSettingsBySite LEFT JOIN ValvivioPrincipalSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID           AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID WHERE Person_ID = @Person_ID AND ValvivioPrincipalSites.Site_ID IS NULL"

            Using dbConnection As DbConnection = Common.GetNewConnection()
                Using getCommand As DbCommand = Common.GetNewCommand(commandText, dbConnection)
                    ' Returns True without querying when the connection cannot open.
                    If Common.OpenConnection(dbConnection) = False Then Return True
                    getCommand.Parameters.Add(Common.CreateParameterWithValue(
                                                  "@Person_ID",
                                                  Enums.DbDataType.UniqueIdentifier,
                                                  personID))
                    getCommand.Parameters.Add(Common.CreateParameterWithValue(
                                                  "@Principal_ID",
                                                  Enums.DbDataType.UniqueIdentifier,
                                                  DirectCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
                    Using reader As DbDataReader = getCommand.ExecuteReader()
                        ' Any row at all means at least one of the person's sites lacks a
                        ' principal entry; a person with no settings rows returns False.
                        If reader.HasRows = False Then
                            notSeenBySite = False
                        End If
                    End Using
                End Using
            End Using
            Return notSeenBySite
        End Function

        'Code modified to check that user can see that persons site
        Public Shared Function InSiteNotSeenByUser(ByVal peopleIDs As List(Of Guid)) As String
            ' An empty list returns an empty string without contacting the database.
            If peopleIDs.Count = 0 Then Return String.Empty

            Dim results As New Text.StringBuilder
            ' The temporary table is created, filled, joined and dropped in one batch on one
            ' connection, so its lifetime never outlasts this command.
            Dim commandText As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"

            For Each id As Guid In peopleIDs
                ' One INSERT per ID using the hyphenated Guid text; a repeated ID only duplicates
                ' a temporary row, and DISTINCT below collapses the result.
                commandText += "INSERT INTO #PeopleIDs (ID) VALUES ('" + id.ToString() + "');"
            Next

            ' One line per person with at least one site lacking an entry for this principal,
            ' however many such sites the person has.
            commandText += "SELECT DISTINCT Person.ID, Person.GivenName + ' ' + Person.Surname AS ErrorLine FROM PersonSettingsBySite INNER JOIN Person ON PersonSettingsBySite.Person_ID = Person.ID INNER JOIN #PeopleIDs p ON PersonSettingsBySite.Person_ID = p.ID LEFT JOIN ValvivioPrincipalSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID           AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID WHERE ValvivioPrincipalSites.Site_ID IS NULL; DROP TABLE #PeopleIDs;"

            Using dbConnection As DbConnection = Common.GetNewConnection()

                Using getCommand As DbCommand = Common.GetNewCommand(commandText, dbConnection)
                    If Common.OpenConnection(dbConnection) = False Then Return String.Empty
                    getCommand.Parameters.Add(Common.CreateParameterWithValue(
                                                  "@Principal_ID",
                                                  Enums.DbDataType.UniqueIdentifier,
                                                  DirectCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))

                    Using reader As DbDataReader = getCommand.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                ' Each name goes on its own line; when no person qualifies the
                                ' result is an empty string.
                                results.AppendLine(reader("ErrorLine"))
                            End While
                        End If
                    End Using
                End Using
            End Using
            Return results.ToString
        End Function

        ''' <summary>
        ''' True only when some ApplicationSettings row has EnforcePeopleSiteEnrollment = 1; False
        ''' when the database is marked unreachable or any error is caught and logged.
        ''' </summary>
        Friend Shared Function CheckEnforcePersonSiteEnrollment() As Boolean
            Dim _enforcePersonSiteEnrollment As Boolean
            Try
                Dim _commandText As String = "SELECT TOP 1 EnforcePeopleSiteEnrollment FROM ApplicationSettings WHERE EnforcePeopleSiteEnrollment = 1"

                If DbExtensions.DatabaseState.CanConnect Then

                    Using _dbConnection As DbConnection = Common.GetNewConnection()

                        Using _getCommand As DbCommand = Common.GetNewCommand(_commandText, _dbConnection)
                            ' Opened directly rather than through Common.OpenConnection, so an
                            ' open failure lands in the Catch below.
                            _dbConnection.Open()

                            Using _reader As DbDataReader = _getCommand.ExecuteReader()
                                _enforcePersonSiteEnrollment = _reader.HasRows
                            End Using
                        End Using
                    End Using
                End If
            Catch ex As Exception
                ErrorManagement.LogError($"Unable to check enforce people site enrollment: {ex.ToString}")
            End Try
            Return _enforcePersonSiteEnrollment
        End Function

        ''' <summary>
        ''' Returns a new table of site details for each settings row of the given people; the local
        ''' table hides the shared field, which is neither read nor changed here.
        ''' </summary>
        Public Shared Function GetPeopleSiteSettings(peopleRecords As IEnumerable(Of DataRow)) As DataTable
            Dim table As DataTable = Nothing
            Dim peopleList As New List(Of Guid)
            Dim peopleInsertString As New Text.StringBuilder
            peopleInsertString.AppendLine("Create Table #people(id uniqueidentifier not null ); ")
            For Each row As DataRow In peopleRecords
                ' Each supplied row must have an ID column; its text becomes one INSERT into the
                ' temporary table.
                peopleInsertString.AppendLine(String.Format("Insert Into #people (id) Values('{0}'); ", row("ID").ToString))
            Next
            Using dbConnection As DbConnection = Common.GetNewConnection
                Try
                    dbConnection.Open()
                Catch ex As Exception
                    ' An open failure is logged and clears the shared CanConnect flag, which makes
                    ' the other methods in this class skip their database work.
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                End Try

                table = New DataTable("PersonSettingsBySite")

                ' The INSERT batch is placed before the SELECT in a single command; a person with
                ' settings at two sites yields two rows, each with that site's details, and
                ' deleted sites are included with Site_Deleted set.
                Using adapter As DbDataAdapter = Common.GetNewDataAdapter(String.Format("{0}
                                                    SELECT [PersonSettingsBySite].Person_ID
                                                          , [Site].ID As Site_ID
                                                          , [Site].[Number]
                                                          , [Site].[Name] as Site_Name
                                                          , [Site].[Description]
                                                          , [Site].[PollingSuspended]
                                                          , [Site].[AutoUpdate]
                                                          , [Site].[DefaultTimeZone_ID]
                                                          , [Site].[ADAgent]
                                                          , [Site].[ExtendedMemory]
                                                          , [Site].[ResetAntiPassbackTime]
                                                          , [Site].[EPlexMasterPIN]
                                                          , [Site].[CardNumber]
                                                          , [Site].[EPlexHexNumber]
                                                          , [Site].[SiteCode]
                                                          , [Site].[Deleted] as Site_Deleted
                                                          , [Site].[DefaultCredentialType]
                                                          , [Site].[SiteNotes]
                                                          , [Site].[CustomID] as Site_CustomID FROM [PersonSettingsBySite]
                                                    JOIN [Site] On [PersonSettingsBySite].Site_ID = [Site].ID
                                                    JOIN #people On PersonSettingsBySite.Person_ID = #people.ID;

                                                    Drop Table #people;", peopleInsertString.ToString), dbConnection)

                    Try
                        ' A Fill failure is logged, and whatever was loaded, possibly nothing, is
                        ' returned.
                        adapter.Fill(table)
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                    End Try
                End Using
            End Using
            Return table
        End Function
#End Region

    End Class
End Namespace
