' Keeps an in-memory copy of the per-site settings of credentials, keyed by credential and site,
' in step with the CredentialSettingsBySite database table, and runs several one-off count and
' visibility queries against it. One shared adapter is built once when the type is first used: its
' parameterized select serves Populate, and its stored-procedure insert, update and delete
' commands serve Save. Populate and PopulateCredentialSettingsBySite fill a cloned table from the
' database, reconcile it with rows already held locally, merge it into the shared dataset table
' while locking that table, and raise the added and deleted events so listeners can reload. The
' count and visibility queries each open their own connection, and most return a fallback value
' such as 0, Integer.MinValue, False or an empty string when no connection can be made.
Imports System.Data.Common
Imports Valvivio.Enums
Imports System.Data.SqlClient
Imports System.Text
Imports Valvivio.Extensions
Imports Valvivio.DAL.DbExtensions
Namespace DAL
''' <summary>
''' Every member is Shared, so the schema table, the adapter and its commands, and the three events
''' belong to the type, and all callers in the process work against the same cache.
''' </summary>
Friend Class JoinCredentialSettingsBySite


    'the table name
    Protected Shared tableName As String = "CredentialSettingsBySite"

    'the local instance of the table
    Private Shared table As DataTable

    'the adapter to fill the table and save it
    Protected Shared theAdapter As DbDataAdapter = CreateCredentialSettingsBySiteDataAdapter()

    ''' <summary>
    ''' Use this event to notify all listeners to reload this Site Setting.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event CredentialSettingDeleted(ByVal CredID As Guid, ByVal SiteID As Guid, e As EventArgs)

    ''' <summary>
    ''' Use this event to notify all listeners to reload this Site Setting.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event CredentialSettingAdded(id As DataRow, e As EventArgs)

    ''' <summary>
    ''' Use this event to notify all listeners to reload this Site Setting.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event CredentialSettingUpdated(ByVal id As Guid, ByVal siteID As Guid, e As EventArgs)

    'static constructor to set up the table
    Shared Sub New()

        ' Visual Basic runs the shared field initializers, including the adapter construction,
        ' before this body, so the adapter already exists when the schema table is created.
        table = CreateTableAndFillSchema(tableName)

    End Sub

    ''' <summary>
    ''' Creates a data adapter that is properly initialized for the CredentialSettingsBySite table.
    ''' </summary>
    ''' <returns>Returns a data adapter that is properly initialized for the CredentialSettingsBySite table.</returns>
    ''' <remarks></remarks>
    Private Shared Function CreateCredentialSettingsBySiteDataAdapter() As DbDataAdapter

        ' Builds one adapter whose four commands map to the table's columns by name. Only the
        ' select command is given a connection in this function; the insert, update and delete
        ' commands get none here.
        Dim newAdapter As DbDataAdapter = Common.GetNewDataAdapter()

        Dim newSelectCommand As DbCommand = Common.GetNewCommand
        Dim newInsertCommand As DbCommand = Common.GetNewCommand
        Dim newUpdateCommand As DbCommand = Common.GetNewCommand
        Dim newDeleteCommand As DbCommand = Common.GetNewCommand

        ' The select reads every column for one credential. Populate assigns the parameter value
        ' directly before each fill, so the parameter's source column is not used when selecting.
        newSelectCommand.CommandText = "SELECT CSBS.* " & _
                                "FROM   CredentialSettingsBySite CSBS " & _
                                "WHERE  Credential_ID = @Credential_ID"

        newSelectCommand.Connection = Common.GetNewConnection
        ' Parameters bound to DataRowVersion.Current take their values from a row's present column
        ' values when the adapter runs the command for that row.
        newSelectCommand.Parameters.Add(Common.CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        newAdapter.SelectCommand = newSelectCommand

        ' The insert passes both key columns and every editable setting. CredentialNumber is not
        ' sent on insert, although the update sends it.
        newInsertCommand.CommandText = "InsertCredentialSettingsBySite"
        newInsertCommand.CommandType = CommandType.StoredProcedure
        newInsertCommand.Parameters.Add(Common.CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@IsTemporary", DbDataType.Bit, 1, "IsTemporary", DataRowVersion.Current, False, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@LimitedUses", DbDataType.Int, 4, "LimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@OriginalLimitedUses", DbDataType.Int, 4, "OriginalLimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@ValidFrom", DbDataType.DateTime, 8, "ValidFrom", DataRowVersion.Current, True, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@ValidTo", DbDataType.DateTime, 8, "ValidTo", DataRowVersion.Current, True, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@TemporaryGroup_ID", DbDataType.UniqueIdentifier, 16, "TemporaryGroup_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@EnablePresent2DoorToggle", DbDataType.Bit, 1, "EnablePresent2DoorToggle", DataRowVersion.Current, False, ParameterDirection.Input))
        newInsertCommand.Parameters.Add(Common.CreateParameter("@DeadboltOverrideEnabled", DbDataType.Bit, 1, "DeadboltOverrideEnabled", DataRowVersion.Current, False, ParameterDirection.Input))


        newAdapter.InsertCommand = newInsertCommand

        ' The update sends current setting values and identifies the target row through the
        ' parameters whose names begin with Original.
        newUpdateCommand.CommandText = "UpdateCredentialSettingsBySite"
        newUpdateCommand.CommandType = CommandType.StoredProcedure
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@IsTemporary", DbDataType.Bit, 1, "IsTemporary", DataRowVersion.Current, False, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@LimitedUses", DbDataType.Int, 4, "LimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@OriginalLimitedUses", DbDataType.Int, 4, "OriginalLimitedUses", DataRowVersion.Current, True, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@ValidFrom", DbDataType.DateTime, 8, "ValidFrom", DataRowVersion.Current, True, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@ValidTo", DbDataType.DateTime, 8, "ValidTo", DataRowVersion.Current, True, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@TemporaryGroup_ID", DbDataType.UniqueIdentifier, 16, "TemporaryGroup_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@CredentialNumber", DbDataType.Int, 4, "CredentialNumber", DataRowVersion.Current, True, ParameterDirection.Input))
        ' The key and RowVersion parameters read DataRowVersion.Original, so the procedure
        ' receives the values as they were loaded, even if a key was edited locally afterwards.
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@EnablePresent2DoorToggle", DbDataType.Bit, 1, "EnablePresent2DoorToggle", DataRowVersion.Current, False, ParameterDirection.Input))
        newUpdateCommand.Parameters.Add(Common.CreateParameter("@DeadboltOverrideEnabled", DbDataType.Bit, 1, "DeadboltOverrideEnabled", DataRowVersion.Current, False, ParameterDirection.Input))

        newAdapter.UpdateCommand = newUpdateCommand

        ' Every delete parameter reads the Original version because a row in the Deleted state has
        ' no Current version, and reading Current from it would throw.
        newDeleteCommand.CommandText = "sp_DeleteCredentialSettingsBySite"
        newDeleteCommand.CommandType = CommandType.StoredProcedure
        newDeleteCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newDeleteCommand.Parameters.Add(Common.CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newDeleteCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        newAdapter.DeleteCommand = newDeleteCommand

        Return newAdapter

    End Function


    ''' <summary>
    ''' Reloads one credential's site settings from the database into the shared dataset table. It
    ''' first takes a snapshot of the local rows for that credential. When keepChanges is set, it
    ''' then reapplies pending local edits and deletions, and after that reconciles each snapshot
    ''' row against the fresh database rows. Finally it merges the fresh rows and raises
    ''' CredentialSettingAdded for each site that was not held before. modifiedIDs holds site IDs,
    ''' because it is compared only against Site_ID values.
    ''' </summary>
    Friend Shared Sub Populate(ByVal credentialID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        'access to database is not available
        If Not DatabaseState.CanConnect Then

            ' When the database is known to be unreachable, the local cache is left exactly as it
            ' is and no events are raised.
            Exit Sub

        End If

        'make sure the schema is initialized - this attempts reconnection
        If table.Columns.Count > 0 OrElse FillSchema(table) Then


            ' The later two-value Rows.Find calls on fillTable need a primary key of Credential_ID
            ' and Site_ID, which Clone copies from the dataset table along with the rest of its
            ' schema.
            Dim fillTable As DataTable = ds.Tables(tableName).Clone


            ' The lock covers both setting the shared parameter and filling, so a concurrent call
            ' cannot swap in another credential ID between those two steps.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Credential_ID").Value = credentialID

                If OpenConnection(theAdapter.SelectCommand.Connection) Then
                    Try
                        theAdapter.Fill(fillTable)
                    Finally
                        ' Closing in Finally keeps the shared select connection from staying open
                        ' when Fill throws.
                        theAdapter.SelectCommand.Connection.Close()
                    End Try

                Else

                    ' Leaving here also releases the lock. Nothing is merged and no events are
                    ' raised when the connection cannot be opened.
                    Exit Sub

                End If

            End SyncLock


            ' Snapshot of the credential's local rows. CurrentRows covers added, modified and
            ' unchanged rows but leaves out deleted ones, so those are appended separately. The
            ' list holds row references, so a later RowState check sees the row's state at that
            ' moment, for example Detached after removal.
            Dim HidePreviousDeletes As New List(Of DataRow)(
                ds.Tables(tableName).Select(String.Format("Credential_ID = '{0}'", credentialID), Nothing, DataViewRowState.CurrentRows)
            )
            HidePreviousDeletes.AddRange(
                ds.Tables(tableName).Select(String.Format("Credential_ID = '{0}'", credentialID), Nothing, DataViewRowState.Deleted)
            )

            ' if deleted removed the deleted records from the table
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

                ' find the changes
                Dim restoreList As New List(Of DataRow)
                ' GetChanges returns a separate copy of the added, modified and deleted rows, or
                ' Nothing when there are none. The rows in restoreList are therefore copies, and
                ' the matching live row has to be looked up in the dataset table.
                Dim changes As DataTable = ds.Tables(tableName).GetChanges
                If changes IsNot Nothing Then
                    ' Without a row-state argument, Select returns the added and modified rows of
                    ' the copy; the deleted ones are collected in the next step.
                    restoreList.AddRange(
                        changes.Select(String.Format("Credential_ID = '{0}'", credentialID))
                    )
                    restoreList.AddRange(
                        changes.Select(String.Format("Credential_ID = '{0}'", credentialID), Nothing, DataViewRowState.Deleted)
                    )
                End If

                For Each rowActionList As DataRow In restoreList

                    ' A deleted row can only be read through Original, and a modified row's
                    ' Original keys are the ones the database knows. An added row has no Original
                    ' version, so Default is used for it.
                    Dim originalVersion As DataRowVersion = If(rowActionList.RowState = DataRowState.Deleted Or rowActionList.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)

                    ' Looks for the same key pair among the fresh database rows. Local changes are
                    ' acted on here only when the database no longer has the row.
                    Dim actionRow As DataRow = fillTable.Rows.Find(New Object() {rowActionList("Credential_ID", originalVersion), rowActionList("Site_ID", originalVersion)})

                    If actionRow Is Nothing Then

                        ' A locally modified row that has disappeared from the database is turned
                        ' into an added row, so its local values are inserted again on the next
                        ' save.
                        If Not rowActionList.RowState = DataRowState.Added And Not rowActionList.RowState = DataRowState.Deleted Then
                            'from the main table
                            Dim actualRestoreRow As DataRow = ds.Tables(tableName).Rows.Find(New Object() {rowActionList("Credential_ID", originalVersion), rowActionList("Site_ID", originalVersion)})

                            If actualRestoreRow IsNot Nothing Then

                                ' A detached row used only to hold the edited values. It is never
                                ' added to the table.
                                Dim newActionRow As DataRow = ds.Tables(tableName).NewRow()

                                For Each col As DataColumn In ds.Tables(tableName).Columns

                                    ' Read-only columns are skipped both when copying out and when
                                    ' copying back, because the attached row will not accept
                                    ' writes to them.
                                    If Not col.ReadOnly Then newActionRow(col.ColumnName) = actualRestoreRow(col.ColumnName)

                                Next

                                SyncLock ds.Tables(tableName)
                                ' SetAdded works only on an Unchanged row. RejectChanges therefore
                                ' returns the modified row to Unchanged first, which also discards
                                ' its edits; the saved values are written back afterwards, and the
                                ' row stays Added.
                                actualRestoreRow.RejectChanges()
                                actualRestoreRow.SetAdded()

                                For Each col As DataColumn In ds.Tables(tableName).Columns

                                    If Not col.ReadOnly Then actualRestoreRow(col.ColumnName) = newActionRow(col.ColumnName)

                                Next
                                End SyncLock

                            End If

                        ElseIf rowActionList.RowState = DataRowState.Deleted Then

                            ' A local delete of a row the database has also lost: listeners are
                            ' told first, and then the deleted row is physically removed, so
                            ' saving sends no delete for it.
                            RaiseEvent CredentialSettingDeleted(rowActionList("Credential_ID", DataRowVersion.Original), rowActionList("Site_ID", DataRowVersion.Original), New EventArgs())

                            SyncLock ds.Tables(tableName)
                            ' Finds the matching rows by their original Site_ID, because only rows
                            ' in the Deleted state are searched and they expose no current values.
                            For Each mainRow As DataRow In ds.Tables(tableName).Select(String.Format("Credential_ID = '{0}' AND Site_ID = '{1}'", credentialID, rowActionList("Site_ID", DataRowVersion.Original)), Nothing, DataViewRowState.Deleted)
                                ds.Tables(tableName).Rows.Remove(mainRow)
                            Next
                            End SyncLock

                        End If

                    End If

                Next


            End If


            ' Reconciles each snapshot row with the fresh data. A row missing from the database is
            ' either kept for re-insertion or removed with a delete event. A row present in both
            ' may have its locally changed columns copied onto the fresh row.
            For Each rowToDelete As DataRow In HidePreviousDeletes.ToArray

                ' A row already removed by the restore step is no longer in the table and is
                ' skipped.
                If rowToDelete.RowState = DataRowState.Detached Then Continue For

                Dim originalVersion As DataRowVersion = If(rowToDelete.RowState = DataRowState.Deleted Or rowToDelete.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)

                Dim actionRow As DataRow = fillTable.Rows.Find(New Object() {rowToDelete("Credential_ID", originalVersion), rowToDelete("Site_ID", originalVersion)})

                ' Locally added rows that the database lacks are left alone, because they simply
                ' have not been inserted yet.
                If actionRow Is Nothing And Not rowToDelete.RowState = DataRowState.Added Then


                    ' When keepChanges is True, modifiedIDs must not be Nothing, since Contains is
                    ' called on it here without a check. The Unchanged test is needed because
                    ' SetAdded accepts only Unchanged rows.
                    If keepChanges AndAlso modifiedIDs.Contains(rowToDelete("Site_ID", originalVersion)) AndAlso rowToDelete.RowState = DataRowState.Unchanged Then
                        'mark record as added
                        Dim rowOnFile As DataRow = ds.Tables(tableName).Rows.Find(New Object() {rowToDelete("Credential_ID", originalVersion), rowToDelete("Site_ID", originalVersion)})

                        If rowOnFile IsNot Nothing Then

                            SyncLock ds.Tables(tableName)
                            rowOnFile.SetAdded()
                            End SyncLock

                        End If

                    Else

                        ' Covers every other case where the database lost the row: a modified row,
                        ' an unchanged row whose site is not in modifiedIDs, or a locally deleted
                        ' row. The row leaves the cache entirely, and listeners get its original
                        ' keys.
                        RaiseEvent CredentialSettingDeleted(rowToDelete("Credential_ID", originalVersion), rowToDelete("Site_ID", originalVersion), New EventArgs())
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(rowToDelete)
                        End SyncLock

                    End If

                ElseIf actionRow IsNot Nothing Then

                    ' The row exists in the database. Edits are kept only for sites listed in
                    ' modifiedIDs; for any other site the database values replace the local ones
                    ' in the merge.
                    If keepChanges Then

                        If modifiedIDs.Contains(rowToDelete("Site_ID", originalVersion)) Then

                            For Each col As DataColumn In ds.Tables(tableName).Columns

                                ' Copies each writable column that ColumnWasChanged reports onto
                                ' the fresh row, so the local value, rather than the database
                                ' value, goes into the merge.
                                If Not col.ReadOnly AndAlso ColumnWasChanged(rowToDelete, col) Then actionRow(col.ColumnName) = rowToDelete(col.ColumnName)

                            Next

                        End If

                    End If

                End If

            Next


            ' Holds the site IDs of fresh rows with no live local counterpart. Events for them are
            ' raised only after the merge, so that Find can return the merged dataset row.
            Dim credSettingsToAdd As New List(Of Guid)

            For Each row In fillTable.Rows

                Dim rowCredentialID = row("Credential_ID")
                Dim rowSiteID = row("Site_ID")

                ' Example: local rows exist for sites A and B, and the database returns A and C. A
                ' matches its snapshot row. B is removed earlier with a delete event, unless kept.
                ' C has no match, so its site ID is collected here.
                If HidePreviousDeletes.FirstOrDefault(Function(x)
                                                          Dim InVer As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                          ' Detached snapshot rows were removed above and no
                                                          ' longer count as a match. The row version is chosen
                                                          ' the same way as elsewhere, so deleted rows are
                                                          ' compared by their original keys.
                                                          Return x.RowState <> DataRowState.Detached AndAlso (Object.Equals(x("Credential_ID", InVer), rowCredentialID) And Object.Equals(x("Site_ID", InVer), rowSiteID))
                                                      End Function) Is Nothing Then
                    credSettingsToAdd.Add(rowSiteID)
                End If

            Next

            SyncLock ds.Tables(tableName)

                ' With preserveChanges False, the incoming values replace the current values of
                ' rows that have the same key. MissingSchemaAction.Ignore drops any incoming
                ' column that the dataset table lacks.
                ds.Tables(tableName).Merge(fillTable, False, MissingSchemaAction.Ignore)

            End SyncLock


            For Each settingID In credSettingsToAdd

                ' The events are raised outside the lock, so handlers may read or change the table
                ' without waiting on this thread.
                RaiseEvent CredentialSettingAdded(ds.Tables(tableName).Rows.Find(New Object() {credentialID, settingID}), New EventArgs())

            Next

        End If

    End Sub

    'gets an IEnumerable list of SiteSettings  that relates to a Credential
    'populates  the table to make sure we have all the settings
    Friend Shared Function GetSiteSettings(ByVal credential As Global.Valvivio.Credential) As IEnumerable(Of CredentialSettingsBySite)
        'populates the table if need be

        Populate(credential.ID)

        ' A schema that is still empty means neither the constructor nor Populate could reach the
        ' database, so no rows can exist.
        If table.Columns.Count = 0 Then

            Return Enumerable.Empty(Of CredentialSettingsBySite)()
        Else

            ' The query is deferred: it is evaluated on each enumeration against the dataset's
            ' state at that time. The RowState test comes before the Credential_ID read, because
            ' reading a deleted row's current value throws.
            Return From row In ds.Tables("CredentialSettingsBySite")
                   Where row.RowState <> DataRowState.Deleted AndAlso row("Credential_ID").Equals(credential.ID)
                   Select New CredentialSettingsBySite(row, credential)

        End If


    End Function

    ''' <summary>
    ''' Returns the existing row for the key pair if there is one, so calling it twice with the same
    ''' IDs does not create a duplicate.
    ''' </summary>
    Public Shared Function Create(ByVal credentialID As Guid, ByVal siteID As Guid) As DataRow
        'checks to see if the key already exists
        Dim newEnroller As DataRow = ds.Tables(tableName).Rows.Find(New Object() {credentialID, siteID})

        'if the setting node doesn't exist then create it
        If newEnroller Is Nothing Then

            newEnroller = ds.Tables(tableName).NewRow
            newEnroller("Credential_ID") = credentialID
            newEnroller("Site_ID") = siteID

            ' Only IsTemporary is set explicitly; the other settings take the column defaults from
            ' the schema.
            newEnroller("IsTemporary") = False

            ' Rows.Add puts the row in the Added state, and that state routes it to the adapter's
            ' insert command when it is saved.
            ds.Tables(tableName).Rows.Add(newEnroller)

        End If

        Return newEnroller

    End Function

    ''' <summary>
    ''' Loads the settings of all credentials at one site and merges them into the cache. Nothing is
    ''' loaded unless the schema table already holds rows. The query returns rows only for
    ''' non-deleted credentials, and only when a ValvivioPrincipalWorkingSites row ties the site to
    ''' this principal and its session ID.
    ''' </summary>
    Friend Shared Sub PopulateCredentialSettingsBySite(ByVal principal As Global.Valvivio.ValvivioPrincipal, ByVal siteID As Guid)

        'quick access to database check
        If Not DatabaseState.CanConnect Then Exit Sub

        'we need to make sure the schema is properly initialized
        If table.Columns.Count > 0 OrElse FillSchema(table) Then


            'if all credentials are already in local memory there is no need to pull the records over
            If table.Rows.Count > 0 Then

                'fill a table set

                Dim fillTable As DataTable = table.Clone


                ' Unlike Populate, this uses its own connection and command rather than the shared
                ' adapter, so no lock is needed around the fill.
                Using newConnection As DbConnection = GetNewConnection(), _
                newCommand As DbCommand = GetNewCommand("SELECT DISTINCT CSBS.* FROM CredentialSettingsBySite CSBS " & _
                                                        "       JOIN ValvivioPrincipalWorkingSites KPS ON CSBS.Site_ID = KPS.Site_ID " & _
                                                        "       JOIN Credential C ON CSBS.Credential_ID = C.ID " & _
                                                        "       WHERE C.Deleted = 0 and CSBS.Site_ID = @Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID And KPS.Session_ID = @Session_ID", newConnection)

                    newCommand.Parameters.Add(Common.CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, principal.ID))
                    newCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
                    newCommand.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))


                    ' An unreachable database leaves the cache untouched; Using still disposes the
                    ' command and connection on exit.
                    If OpenConnection(newConnection) Then


                        'fill up the adapter
                        Using newAdapter As DbDataAdapter = Common.GetNewDataAdapter(newCommand)

                            newAdapter.Fill(fillTable)

                        End Using


                    Else

                        Exit Sub

                    End If

                End Using

                If fillTable.Rows.Count > 0 Then

                    ' Collects the credential IDs that the schema table already holds for this
                    ' site. Deleted rows are read through Original, because their current values
                    ' cannot be read.
                    Dim credentialIDs As New List(Of Guid)(From r As Object In table.Rows Where CType(r("Site_ID", If(DirectCast(r, DataRow).RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), Guid) = siteID Select DirectCast(r("Credential_ID", If(DirectCast(r, DataRow).RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), Guid))
                    ' Only fresh rows whose credential was not present before raise
                    ' CredentialSettingAdded. Example: the site already lists credentials X and Y,
                    ' and the database returns X, Y and Z; all three are merged, but only Z is
                    ' announced.
                    Dim finalTable As List(Of DataRow) = New List(Of DataRow)(From row As DataRow In fillTable Where Not credentialIDs.Contains(row("Credential_ID")) Select row)

                    'column count could have been zero before when table was created but still have schema info
                    'note table is (should be) synclocked on this thread when we call fillschema
                    SyncLock ds.Tables(tableName)

                        ' BeginLoadData suspends notifications, index upkeep and constraint checks
                        ' during the merge. EndLoadData turns them back on and checks the
                        ' constraints again, and it throws if a constraint is broken.
                        ds.Tables(tableName).BeginLoadData()
                        ds.Tables(tableName).Merge(fillTable, False, MissingSchemaAction.Ignore)
                        ds.Tables(tableName).EndLoadData()

                    End SyncLock

                    For Each TempRow In finalTable

                        ' Find after the merge returns the dataset's own row, not the row from the
                        ' temporary fill table.
                        RaiseEvent CredentialSettingAdded(ds.Tables(tableName).Rows.Find(New Object() {TempRow("Credential_ID"), TempRow("Site_ID")}), New EventArgs())

                    Next


                End If

            End If

        End If

    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Passes the shared adapter, so the row's state selects which of the stored-procedure
        ' commands built above is run.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Delete(ByVal rowACU As DataRow)
        DeleteRow(rowACU)
    End Sub

    Friend Shared Function GetMaxRowVersion(ByVal credentialID As Guid) As Long

        ' Looks up the highest RowVersion among this credential's rows in the table.
        Return Common.GetMaxRowVersion(tableName, "Credential_ID", credentialID)

    End Function

    ''' <summary>
    ''' Counts the credentials at a site as the site object would hold them if saved: the database
    ''' rows are fetched, then the site's pending removals and additions are applied in memory.
    ''' Integer.MinValue marks a failed connection, which keeps it apart from a real count of zero.
    ''' </summary>
    Friend Shared Function GetCredentialCount(ByVal site As Global.Valvivio.Site) As Integer

        If Not DatabaseState.CanConnect Then Return Integer.MinValue

        Dim includeTheseCreds As New DataSet

        ' Two selects joined by UNION, which drops duplicate pairs. A credential qualifies through
        ' its own Type column or through its card format's enum column, in both cases when that
        ' value differs from the given parameter.
        Dim sqlString As String = "SELECT  csbs.Credential_ID, csbs.Site_ID " & _
                       "       FROM CredentialSettingsBySite csbs JOIN [Credential] c ON csbs.Credential_ID = c.ID " & _
                       "       WHERE csbs.Site_ID = @Site_ID AND c.Deleted = 0 AND [Type] <> @CustomCardFormat " & _
                       "Union SELECT csbs.Credential_ID, csbs.Site_ID " & _
                       "	FROM CredentialSettingsBySite csbs " & _
                       "	JOIN [Credential] c ON csbs.Credential_ID = c.ID  " & _
                       "	JOIN CardFormat cf On c.CardFormat_ID = cf.ID WHERE csbs.Site_ID = @Site_ID AND cf.Valvivio_Enum <> @CustomCardFormat AND c.Deleted = 0 "

        Using newConnection As DbConnection = GetNewConnection, _
                newCommand As DbCommand = GetNewCommand(sqlString, newConnection)

            newCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", site.ID))
            ' The same enum value is compared against both the credential's Type and the card
            ' format's enum column.
            newCommand.Parameters.Add(CreateParameterWithValue("@CustomCardFormat", DbDataType.Int, 4, CredentialType.BEST))

            If Not OpenConnection(newConnection) Then

                Return Integer.MinValue

            End If


            Using newAdapter As DbDataAdapter = Common.GetNewDataAdapter(newCommand)

                ' FillSchema creates the table's columns before the fill. The two-column primary
                ' key set next lets Rows.Find locate a credential and site pair, and lets Fill
                ' merge any repeated pair into one row.
                newAdapter.FillSchema(includeTheseCreds, SchemaType.Source, "CountTable")
                includeTheseCreds.Tables("CountTable").PrimaryKey = New DataColumn() {includeTheseCreds.Tables("CountTable").Columns(0), includeTheseCreds.Tables("CountTable").Columns(1)}

                newAdapter.Fill(includeTheseCreds, "CountTable")


            End Using

        End Using

        'at this point we need to see if the cred was changed
        Dim currentSiteID As Guid = site.ID


        Dim NewCredSiteTable As DataTable = includeTheseCreds.Tables("CountTable")


        ' Example: the database returns 10 pairs. RemovedCredentialIDs holds two of them plus one
        ' ID not present, so 8 remain. AddedCredentialIDs holds three IDs, one of which is already
        ' present, so 10 are returned.
        For Each credID In site.RemovedCredentialIDs

            Dim RemovedCredSiteRow As DataRow = NewCredSiteTable.Rows.Find(New Object() {credID, currentSiteID})

            If RemovedCredSiteRow IsNot Nothing Then NewCredSiteTable.Rows.Remove(RemovedCredSiteRow)

        Next


        ' Added IDs are counted without the Deleted or type filters the query applies, because
        ' they are only checked for presence in the table.
        For Each credID In site.AddedCredentialIDs

            ' what i want here is to check to see if this object is already in the table
            'if we do not find the row in the table then we need to add it.
            'The fact that the record does not exist has nothing to do with if the cred is deleted etc.
            If NewCredSiteTable.Rows.Find(New Object() {credID, currentSiteID}) Is Nothing Then

                Dim newCredSiteRow As DataRow = NewCredSiteTable.NewRow
                newCredSiteRow("Credential_ID") = credID
                newCredSiteRow("Site_ID") = currentSiteID

                NewCredSiteTable.Rows.Add(newCredSiteRow)

            End If

        Next

        ' The result is the number of distinct pairs after the in-memory adjustments.
        Return NewCredSiteTable.Rows.Count

    End Function

    ''' <summary>
    ''' Counts the site's credentials on the server with the same two filters as GetCredentialCount,
    ''' but without applying the site's pending additions or removals. Zero is returned both for an
    ''' empty site and for a failed connection.
    ''' </summary>
    Friend Shared Function GetSiteCredentialCount(ByVal siteID As Guid) As Integer

        If Not DatabaseState.CanConnect Then Return 0
        Dim sqlcommandString As String
        Dim count As Integer = 0

        ' The UNION also carries Name and Type, so rows are made distinct by all four columns, not
        ' just the key pair, before Count(*) counts them.
        sqlcommandString = "Select Count(*) From  ( SELECT  csbs.Credential_ID, csbs.Site_ID, c.Name, c.[Type] " & _
                      "      FROM CredentialSettingsBySite csbs JOIN [Credential] c ON csbs.Credential_ID = c.ID " & _
                      "       WHERE csbs.Site_ID = @Site_ID AND c.Deleted = 0 AND [Type] <> @CustomCardFormat " & _
                      "Union  SELECT csbs.Credential_ID, csbs.Site_ID, c.Name, c.[Type] " & _
                      "	FROM CredentialSettingsBySite csbs  " & _
                      "	JOIN [Credential] c ON csbs.Credential_ID = c.ID  " & _
                      " 	JOIN CardFormat cf On c.CardFormat_ID = cf.ID  WHERE csbs.Site_ID = @Site_ID AND cf.Valvivio_Enum <> @CustomCardFormat AND c.Deleted = 0  ) as CountTable"


        Using newConnection As DbConnection = GetNewConnection, _
                newCommand As DbCommand = GetNewCommand(sqlcommandString, newConnection)

            newCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
            newCommand.Parameters.Add(CreateParameterWithValue("@CustomCardFormat", DbDataType.Int, 4, CredentialType.BEST))

            If Not OpenConnection(newConnection) Then

                Return 0

            End If

            Using sqlDataReader As DbDataReader = newCommand.ExecuteReader

                ' Count(*) always returns exactly one row, so reading the first row gives the
                ' total, and count stays 0 only if the reader returns nothing.
                If sqlDataReader.HasRows AndAlso sqlDataReader.Read() Then count = CType(sqlDataReader.Item(0), Integer)

            End Using

        End Using

        Return count

    End Function

    ''' <summary>
    ''' Counts the non-deleted credentials at a site that are linked to more than 4 groups at that
    ''' site and whose highest group number at that site exceeds 255. Both conditions must hold.
    ''' </summary>
    Public Shared Function CredentialsAffectedByOldFirmware(ByVal s As Global.Valvivio.Site) As Integer
        If Not DatabaseState.CanConnect Then Return 0

        Try
            Dim commandString As String = "SELECT Count(CredentialSettingsBySite.Credential_ID) AS Credential_Count FROM CredentialSettingsBySite " & _
                                            "INNER JOIN Credential ON Credential.ID = CredentialSettingsBySite.Credential_ID " & _
                                            "WHERE Credential.Deleted = 0 " & _
                                            "AND CredentialSettingsBySite.Site_ID = @Site_ID " & _
                                            "AND (SELECT Count(CredentialSiteGroups.Group_ID) FROM CredentialSiteGroups WHERE CredentialSiteGroups.Credential_ID = Credential.ID AND CredentialSiteGroups.Site_ID = @Site_ID) > 4 " & _
                                            " AND (SELECT MAX([Group].Number) FROM CredentialSiteGroups INNER JOIN [Group] on [Group].ID = CredentialSiteGroups.Group_ID WHERE(CredentialSiteGroups.Credential_ID = CredentialSettingsBySite.Credential_ID) AND CredentialSiteGroups.Site_ID = @Site_ID ) > 255"

            Using newConnection As DbConnection = GetNewConnection, _
                    newCommand As DbCommand = GetNewCommand(commandString, newConnection)

                newCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, s.ID))

                If Not OpenConnection(newConnection) Then Return 0

                Using sqlDataReader As DbDataReader = newCommand.ExecuteReader
                    If sqlDataReader.HasRows Then
                        While sqlDataReader.Read
                            If Not IsDBNull(sqlDataReader.Item("Credential_Count")) Then
                                ' A Count aggregate yields one row and is not null, so this
                                ' returns on the first read. The Object value is converted to
                                ' Integer on return.
                                Return sqlDataReader.Item("Credential_Count")
                            End If
                        End While
                    End If
                End Using

                newConnection.Close()
            End Using
        Catch x As SqlException
            ' Only SqlException is caught and logged. Setting CanConnect to False makes the later
            ' calls that check it return their fallback values at once, and any other exception
            ' type still propagates.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, x.ToString(), x.StackTrace))
            DatabaseState.CanConnect = False
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' True when the credential has a setting at any site without a ValvivioPrincipalSites row for
    ''' the current principal. False is returned both when every site is visible and when the
    ''' connection fails.
    ''' </summary>
    Public Shared Function InSiteNotSeenByUser(ByVal credentialID As Guid) As Boolean

        ' Starts as True and becomes False only when the query finds no site that lacks a matching
        ' principal row.
        Dim result As Boolean = True
        ' The LEFT JOIN keeps every settings row of the credential, and the IS NULL filter leaves
        ' only sites with no ValvivioPrincipalSites row for the principal.
        Dim commandstring As String = "SELECT CredentialSettingsBySite.Site_ID " & _
               "FROM CredentialSettingsBySite LEFT JOIN ValvivioPrincipalSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID " & _
                  "          AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID" & _
               " WHERE Credential_ID = @Credential_ID AND ValvivioPrincipalSites.Site_ID IS NULL"

        Using newConnection As DbConnection = GetNewConnection(), _
            newCommand As DbCommand = GetNewCommand(commandstring, newConnection)

            If Not OpenConnection(newConnection) Then Return False

            newCommand.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, credentialID))

            ' The current thread principal must be a ValvivioPrincipal, otherwise CType throws.
            newCommand.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))

            Using someReader As DbDataReader = newCommand.ExecuteReader

                ' Only whether rows exist matters; no row is read.
                If Not someReader.HasRows Then result = False


            End Using

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Returns one line for each credential in the list that has a setting at a site the current
    ''' principal has no ValvivioPrincipalSites row for. Each line holds the person's given name,
    ''' surname and a number. An empty list returns an empty string without contacting the database.
    ''' </summary>
    Public Shared Function InSiteNotSeenByUser(ByVal credentialIDs As List(Of Guid)) As String

        If credentialIDs.Count = 0 Then Return String.Empty

        Dim errorMessage As New StringBuilder

        ' A session-scoped temporary table holds the IDs. It is created, filled, queried and
        ' dropped within the single batch run on this connection.
        Dim commandstring As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"

        For Each ID As Guid In credentialIDs

            ' Each ID becomes its own INSERT in the batch, so the batch grows with the size of the
            ' list.
            commandstring &= "INSERT INTO #CredentialIDs (ID) VALUES ('" & ID.ToString() & "');"

        Next

        ' The inner joins to PersonCredentials and Person mean that a credential linked to no
        ' person produces no line, even when it is at an unseen site. DISTINCT collapses repeated
        ' lines for the same credential, such as several unseen sites.
        commandstring &= "SELECT DISTINCT [Credential].ID, Person.GivenName + ' ' + Person.Surname + ' - ' + Number AS ErrorLine " & _
               "FROM CredentialSettingsBySite INNER JOIN [Credential] ON [Credential].ID = CredentialSettingsBySite.Credential_ID " & _
               "INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID " & _
               "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " & _
               "INNER JOIN #CredentialIDs c ON PersonCredentials.Credential_ID = c.ID " & _
               "LEFT JOIN ValvivioPrincipalSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID " & _
               "          AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID" & _
               " WHERE ValvivioPrincipalSites.Site_ID IS NULL; DROP TABLE #CredentialIDs;"

        Using newConnection As DbConnection = GetNewConnection(), _
            newCommand As DbCommand = GetNewCommand(commandstring, newConnection)

            If Not OpenConnection(newConnection) Then Return String.Empty

            ' The cast requires the thread's current principal to be a ValvivioPrincipal;
            ' otherwise it throws.
            newCommand.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))

            Using someReader As DbDataReader = newCommand.ExecuteReader

                If someReader.HasRows Then

                    While someReader.Read()

                        ' AppendLine ends every line with a newline, including the last one.
                        errorMessage.AppendLine(CType(someReader.Item("ErrorLine"), String))

                    End While

                End If

            End Using

        End Using

        Return errorMessage.ToString

    End Function

    ''' <summary>
    ''' Returns the site settings of every credential whose ID appears in the ID column of the given
    ''' rows. Each settings row is widened with its site's columns, and the site columns whose names
    ''' would clash are renamed: Site_Name, Site_Deleted and Site_CustomID.
    ''' </summary>
    Public Shared Function GetCredentialSiteSettings(ByVal credentialRecords As DataTable) As DataTable

        Dim result As DataTable = Nothing

        Dim credentialIDs As New List(Of Guid)
        Dim commandstring As New StringBuilder

        commandstring.AppendLine("Create Table #credentials(id uniqueidentifier not null ); ")

        For Each row In credentialRecords.Rows

            ' Single quotes are doubled so that the ID text stays inside its string literal.
            commandstring.AppendLine(String.Format("Insert Into #credentials (id) Values('{0}'); ", row("ID").ToString.Replace("'", "''")))

        Next


        Using newConnection As DbConnection = GetNewConnection

            ' A failed open is logged, and CanConnect is cleared, but execution carries on. The
            ' adapter's Fill opens a closed connection itself and closes it again afterwards.
            Try
                newConnection.Open()
            Catch Ex As Exception
                ErrorManagement.LogError(Ex.ToString)
                DatabaseState.CanConnect = False

            End Try


            ' The table is created before the fill, so callers receive an empty table rather than
            ' Nothing when the fill fails or no IDs match.
            result = New DataTable("CredentialSettingsBySite")

            ' String.Format puts the temporary-table script before the SELECT, so the whole script
            ' runs as one batch. With no input rows, the join against the empty temporary table
            ' returns nothing.
            Using newAdapter As DbDataAdapter = Common.GetNewDataAdapter(String.Format("{0}
                                                    SELECT [CredentialSettingsBySite].[Credential_ID]
                                                          ,[CredentialSettingsBySite].[Site_ID]
                                                          ,[CredentialSettingsBySite].[IsTemporary]
                                                          ,[CredentialSettingsBySite].[LimitedUses]
                                                          ,[CredentialSettingsBySite].[OriginalLimitedUses]
                                                          ,[CredentialSettingsBySite].[ValidFrom]
                                                          ,[CredentialSettingsBySite].[ValidTo]
                                                          ,[CredentialSettingsBySite].[TemporaryGroup_ID]
                                                          ,[CredentialSettingsBySite].[CredentialNumber]
                                                          ,[CredentialSettingsBySite].[EnablePresent2DoorToggle]
                                                          ,[CredentialSettingsBySite].[DeadboltOverrideEnabled],
                                                          [Site].Name As Site_Name
                                                          , [Site].[Number]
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
                                                          , [Site].[CustomID] as Site_CustomID
                                                    FROM [CredentialSettingsBySite] 
                                                    JOIN [Site] On [Site].ID = [CredentialSettingsBySite].Site_ID
                                                    JOIN #credentials On [CredentialSettingsBySite].Credential_ID = #credentials.ID;

                                                    Drop Table #credentials;", commandstring.ToString), newConnection)

                Try

                    newAdapter.Fill(result)

                Catch ex As Exception

                    ' Fill errors are logged and swallowed, so the caller cannot tell an error
                    ' from an empty result.
                    ErrorManagement.LogError(ex.ToString)

                End Try

            End Using

        End Using

        Return result

    End Function


End Class

End Namespace
