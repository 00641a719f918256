' Keeps the local SiteHolidays join table, which links sites to holidays, in step with the
' database and answers holiday questions for a site. Populate pulls the server rows for one site
' through the shared adapter. It removes rows the server no longer has, merges newer ones by
' RowVersion, and raises events so listeners can follow each change. GetSiteHolidays calls
' Populate before joining join rows to holiday rows. The two Contains checks look in the local
' tables first and fall back to SQL, while the other query methods go straight to the database.
' Each caught connection-open failure is logged and sets DbExtensions.DatabaseState.CanConnect to
' False, which makes later Populate calls do nothing.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.Enums
Imports QueryObjects
Imports Valvivio.Holiday

Namespace DAL
Friend Class JoinSiteHolidays
    ''' <summary>
    ''' Name of the table in the shared dataset ds. It is the key for every ds.Tables lookup here
    ''' and is also passed to the common helpers.
    ''' </summary>
    Protected Shared tableName As String = "SiteHolidays"
    ''' <summary>
    ''' Schema-only table built in the shared constructor. Methods treat zero columns as "schema not
    ''' yet available" and skip their work, and in that case Populate retries FillSchema.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' One adapter is shared by all callers. Populate locks its SelectCommand because each call
    ''' writes the site parameter and opens the command's connection.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter
    Protected Shared siteIDColumn As String = "Site_ID"
    Protected Shared holidayIDColumn As String = "Holiday_ID"
    Protected Shared holidayTypeColumn As String = "HolidayType"
    ''' <summary>
    ''' Raised by Populate with the Holiday_ID of a local join row, just before that row is removed
    ''' because the server no longer has it.
    ''' </summary>
    Public Shared Event HolidayDeleted(id As Guid)
    ''' <summary>
    ''' Raised by Populate for a server join row that has no local counterpart. It passes the
    ''' holiday row found locally, the server join row and the site ID.
    ''' </summary>
    Public Shared Event HolidayAdded(itemRow As DataRow, joinRow As DataRow, siteID As Guid)
    ''' <summary>
    ''' Raised during a keepChanges Populate with a detached copy of a locally modified join row
    ''' that the server no longer has, before the original is removed.
    ''' </summary>
    Public Shared Event ModifiedSiteHolidayRemoved(itemRow As DataRow, siteID As Guid)

    ''' <summary>
    ''' The adapter is built before the table, so its commands exist by the time any caller can
    ''' reach Populate.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateSiteHolidaysDataAdapter()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Builds the adapter whose command parameters map to columns of the same names. This lets
    ''' Common.Save push a row's Current and Original values without further setup.
    ''' </summary>
    Private Shared Function CreateSiteHolidaysDataAdapter() As DbDataAdapter
        Dim adapter = GetNewDataAdapter()

        Dim selectCommand = GetNewCommand()
        Dim insertCommand = GetNewCommand()
        Dim updateCommand = GetNewCommand()
        Dim deleteCommand = GetNewCommand()

        ' Only the select command gets a connection here; Populate sets @Site_ID on it before each
        ' Fill.
        selectCommand.CommandText = "SELECT * FROM SiteHolidays WHERE Site_ID = @Site_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertSiteHolidays"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Holiday_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Holiday_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@HolidayType", DbDataType.Int, 4,
                                                 "HolidayType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IncludeInEPlex", DbDataType.Bit, 1,
                                                 "IncludeInEPlex", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IncludeInBEST", DbDataType.Bit, 1,
                                                 "IncludeInBEST", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4,
                                                 "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8,
                                                 "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16,
                                                 "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateSiteHolidays"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Holiday_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Holiday_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@HolidayType", DbDataType.Int, 4,
                                                 "HolidayType", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The original key values let the update procedure locate the row even if Site_ID or
        ' Holiday_ID was changed locally, and the original RowVersion is passed alongside them.
        updateCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Holiday_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Holiday_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IncludeInEPlex", DbDataType.Bit, 1,
                                                 "IncludeInEPlex", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IncludeInBEST", DbDataType.Bit, 1,
                                                 "IncludeInBEST", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4,
                                                 "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8,
                                                 "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16,
                                                 "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8,
                                                 "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' Because of the RowVersion test, a row changed on the server since it was loaded is left
        ' in place: the WHERE clause then matches nothing.
        deleteCommand.CommandText = "DELETE FROM SiteHolidays WHERE Site_ID = @Original_Site_ID AND Holiday_ID = @Original_Holiday_ID " & _
                                    " AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16,
                                                 "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Holiday_ID", DbDataType.UniqueIdentifier, 16,
                                                     "Holiday_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8,
                                                 "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Refreshes the local join rows for one site from the server. Holiday IDs in modifiedIDs mark
    ''' rows whose local copy matters, and keepChanges makes the final merge keep local values on
    ''' changed rows. Does nothing when offline or when no schema can be loaded.
    ''' </summary>
    Public Shared Sub Populate(site As Global.Valvivio.Site, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If DbExtensions.DatabaseState.CanConnect Then
            If table.Columns.Count <> 0 OrElse FillSchema(table) Then
                ' Holiday rows are refreshed first, once with Nothing and once for this site, so
                ' that Holiday.Find below can resolve holidays that new join rows point to.
                Holiday.Populate(Nothing, keepChanges, modifiedIDs)
                Holiday.Populate(site, keepChanges, modifiedIDs)
                ' Clone copies the schema including the two-column key, which the Rows.Find calls
                ' on currentRows depend on.
                Dim currentRows As DataTable = ds.Tables(tableName).Clone
                ' Locking the shared command keeps two concurrent calls from overwriting each
                ' other's @Site_ID or sharing the open connection.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Site_ID").Value = site.ID
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        ' Returning here leaves the local rows untouched, and with CanConnect now
                        ' False, later calls skip the refresh.
                        Return
                    End Try
                    Try
                        theAdapter.Fill(currentRows)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' This query is deferred and re-evaluated on every use. After the delete loop
                ' removes rows, GetMaxRowVersion and the lookups below see only the rows that
                ' remain.
                Dim existingRows = From joinTableRow As DataRow In ds.Tables(tableName).Rows
                                Where joinTableRow.RowState <> DataRowState.Deleted _
                                AndAlso Equals(joinTableRow("Site_ID"), site.ID)
                                Select joinTableRow
                '02FEB2017 - TFS# 1537 - In an offline situation, once completing a replication, we had to reset all UIControls.
                'BUT, when the offline user changed a site holiday, that change was lost. We wish to "keep" changes made in an
                'offline mode, to be replicated successfully when next online. However, BECAUSE changes often get made by a
                'server replication process, the code below, during a replication completion, keeps only records that were
                'modified, but changes made by another user on the server are removed because the server adds those records
                'to the modifiedIDs collection. Thus, when going offline, we now update the keepChanges list:
                If keepChanges Then
                    ' Local Modified rows are added to the list, skipping IDs already present, so
                    ' they count as kept changes on this pass and are not quietly replaced.
                    If modifiedIDs Is Nothing Then modifiedIDs = New List(Of Guid)
                    modifiedIDs.AddRange(From r In existingRows
                                         Where r.RowState = DataRowState.Modified And
                                         Not modifiedIDs.Contains(CType(r("Holiday_ID"), Guid))
                                         Select CType(r("Holiday_ID"), Guid))
                End If

                If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                    ' This step must run before the delete loop, because that loop removes these
                    ' same rows from the table. Copying first means listeners still receive the
                    ' row values.
                    For Each modifiedRow In (From r In existingRows Where modifiedIDs.Contains(CType(r("Holiday_ID"), Guid))).ToArray
                        If currentRows.Rows.Find(New Object() {modifiedRow.Item("Site_ID"), modifiedRow.Item("Holiday_ID")}) Is Nothing Then
                            Dim addedRow As DataRow = ds.Tables(tableName).NewRow
                            ' Copies every column value, so the detached copy carries the full
                            ' local state, keys included.
                            For Each column In ds.Tables(tableName).Columns
                                addedRow.Item(column) = modifiedRow.Item(column)
                            Next
                            RaiseEvent ModifiedSiteHolidayRemoved(addedRow, site.ID)
                        End If
                    Next
                End If

                ' ToArray materializes the rows so removal does not disturb the enumeration.
                ' Rows.Remove detaches the row instead of marking it Deleted, so no delete is sent
                ' back to the server for it.
                For Each deletedRow In existingRows.ToArray
                    If currentRows.Rows.Find(New Object() {deletedRow(siteIDColumn), deletedRow(holidayIDColumn)}) Is Nothing Then
                        RaiseEvent HolidayDeleted(CType(deletedRow("Holiday_ID"), Guid))
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(deletedRow)
                        End SyncLock
                    End If
                Next

                ' Only server rows newer than the newest local row are considered. Example: local
                ' rows at RowVersion 400 and 500 give 500; server rows at 480 and 520 leave only
                ' the 520 row in addedRows.
                Dim maxRowVersion As Long = Common.GetMaxRowVersion(existingRows)
                Dim addedRows As List(Of DataRow) = New List(Of DataRow)(From r As DataRow In currentRows
                                                                    Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
                ' Both holding tables are clones of the local schema, so Merge matches their rows
                ' to local rows by the key.
                Dim unimportedChangedRows = ds.Tables(tableName).Clone
                Dim unimportedNotChangedRows = ds.Tables(tableName).Clone

                ' Each newer server row goes into one of two holding tables. New links and changed
                ' local rows go to unimportedChangedRows; with keepChanges, a server row whose
                ' local row is untouched goes to unimportedNotChangedRows.
                For Each addedRow In addedRows.ToArray
                    Dim holidayID As Object = addedRow("Holiday_ID")
                    Dim siteID As Object = addedRow("Site_ID")
                    Dim existingJoinRow = existingRows.FirstOrDefault(Function(x) Equals(x("Holiday_ID"), holidayID) AndAlso Equals(x("Site_ID"), siteID))

                    ' There is no local link yet. Listeners are told only when the holiday row
                    ' exists locally, but the join row is imported either way.
                    If existingJoinRow Is Nothing Then
                        Dim holidayRow = Holiday.Find(CType(holidayID, Guid))

                        If Not holidayRow Is Nothing Then
                            RaiseEvent HolidayAdded(holidayRow, addedRow, site.ID)
                        End If

                        unimportedChangedRows.ImportRow(addedRow)
                        addedRows.Remove(addedRow)

                    ElseIf keepChanges AndAlso existingJoinRow.RowState = DataRowState.Unchanged Then
                        ' The local row has no pending edits, so it can take the server values
                        ' outright.
                        unimportedNotChangedRows.ImportRow(addedRow)
                    Else
                        unimportedChangedRows.ImportRow(addedRow)
                    End If
                Next

                SyncLock ds.Tables(tableName)
                    ' Untouched rows merge with preserveChanges False, so server values replace
                    ' local ones. The second merge passes keepChanges, keeping local values of
                    ' modified rows when it is True. The lock guards the shared table against
                    ' concurrent readers and writers.
                    If unimportedNotChangedRows.Rows.Count > 0 Then ds.Tables(tableName).Merge(unimportedNotChangedRows, False, MissingSchemaAction.Ignore)
                    If unimportedChangedRows.Rows.Count > 0 Then ds.Tables(tableName).Merge(unimportedChangedRows, keepChanges, MissingSchemaAction.Ignore)
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the common helper, restricted to this site's rows.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(siteID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
    End Function

    ''' <summary>
    ''' Calls Populate first, so it may hit the database and raise its events before returning. The
    ''' result is an ObservableCollection with one SiteHoliday per live link whose holiday resolves.
    ''' </summary>
    Public Shared Function GetSiteHolidays(site As Global.Valvivio.Site) As IEnumerable(Of SiteHoliday)
        Populate(site)

        ' A table without columns means the schema never loaded, so an empty sequence is returned
        ' instead of failing on missing columns.
        If table.Columns.Count = 0 OrElse ds.Tables("Holiday").Columns.Count = 0 Then Return Enumerable.Empty(Of SiteHoliday)()

        Dim joinResult = From joinTableRow In ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted)
                         Join otherTableRow In ds.Tables("Holiday").AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted)
                         On joinTableRow("Holiday_ID") Equals otherTableRow("ID")
                         Where joinTableRow.RowState <> DataRowState.Deleted AndAlso
                         otherTableRow.RowState <> DataRowState.Deleted AndAlso
                         Equals(joinTableRow("Site_ID"), site.ID)
                         Select joinTableRow, otherTableRow

        Dim result As New ObservableCollection(Of SiteHoliday)()
        For Each joinResultRow In joinResult
            Dim holidayItem As Valvivio.Holiday = Nothing
            ' Master holidays are taken from the shared ApplicationSettings list instead of being
            ' built from the row, so every site gets the same objects; non-master rows get a new
            ' Holiday on each call.
            If joinResultRow.otherTableRow("IsMaster") Then
                Dim holidayID = CType(joinResultRow.otherTableRow("ID"), Guid)
                holidayItem = Global.Valvivio.ApplicationSettings.MasterHolidays.FirstOrDefault(Function(x) Equals(x.ID, holidayID))
                If holidayItem Is Nothing Then
                    ' One forced refresh is tried when the master is not in the cached list. If it
                    ' is still missing, the link is left out of the result.
                    Global.Valvivio.ApplicationSettings.MasterHolidays.Refresh(True)
                    holidayItem = Global.Valvivio.ApplicationSettings.MasterHolidays.FirstOrDefault(Function(x) Equals(x.ID, holidayID))
                End If
            Else
                holidayItem = New Valvivio.Holiday(joinResultRow.otherTableRow)
            End If
            If Not holidayItem Is Nothing Then result.Add(New SiteHoliday(joinResultRow.joinTableRow, site, holidayItem))
        Next
        Return result
    End Function

    Public Shared Sub Add(row As DataRow)
        AddRow(row, tableName)
    End Sub

    ''' <summary>
    ''' This overload leaves HolidayType to whatever CreateRow sets.
    ''' </summary>
    Public Shared Function Create(siteID As Guid, holidayID As Guid) As DataRow
        Return CreateRow(tableName, "Site_ID", siteID, "Holiday_ID", holidayID)
    End Function

    ''' <summary>
    ''' Returns a detached row; it is not in the table until Add is called with it.
    ''' </summary>
    Public Shared Function Create(siteID As Guid, holidayID As Guid, holidayType As Integer) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow()
        row(siteIDColumn) = siteID
        row(holidayIDColumn) = holidayID
        row(holidayTypeColumn) = holidayType

        Return row
    End Function

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Looks up by the two-column key in (Site_ID, Holiday_ID) order. Rows that Populate has not
    ''' loaded are not found, and Nothing is returned.
    ''' </summary>
    Public Shared Function Find(siteID As Guid, holidayID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {siteID, holidayID})
    End Function

    ''' <summary>
    ''' Writes the row through the shared adapter's insert, update or delete command inside the
    ''' caller's transaction.
    ''' </summary>
    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Sets HolidayType before saving, so the new type is part of the same write.
    ''' </summary>
    Public Shared Sub Save(row As DataRow, holidayType As Integer, transaction As DbTransaction)
        row(holidayTypeColumn) = holidayType
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Checks the database only, so unsaved local links are not seen. Any row that references the
    ''' holiday returns True, and a failed open returns False after marking the database offline.
    ''' </summary>
    Public Shared Function IsAssigned(ID As Guid) As Boolean
        Using dbConnection = GetNewConnection()
            Using command = GetNewCommand()
                command.CommandText = "SELECT Holiday_ID FROM SiteHolidays WHERE Holiday_ID = @ID"
                command.Connection = dbConnection
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                Try
                    dbConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return False
                End Try

                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reports whether another holiday at this site falls on d, excluding hID so a holiday being
    ''' edited does not match itself; a match's ID goes to existingHolidayID. The local check needs
    ''' an exact HolidayDate match, while the server check matches month and day and adds the year
    ''' only for ByDate. Example: for a d on month 12 day 25 in another mode, a server holiday on
    ''' month 12 day 25 of any year counts.
    ''' </summary>
    Public Shared Function SiteContainsDate(sID As Guid, hID As Guid, d As Date, ByRef existingHolidayID As Guid, recurrenceMode As HolidayRecurrenceMode) As Boolean
        'SELECT Holiday.ID, Holiday.HolidayDate, Holiday.HolidayEndDate FROM Holiday INNER JOIN SiteHolidays ON Holiday.ID = SiteHolidays.Holiday_ID
        'WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.HolidayDate = @HolidayDate
        'We start with the above query. However, to make this work with the DB replication, we will convert it to LINQ:

        If table.Columns.Count = 0 OrElse ds.Tables("Holiday").Columns.Count = 0 Then Return False

        Dim joinResult = (From joinTableRow In ds.Tables(tableName).AsEnumerable
                          Join otherTableRow In ds.Tables("Holiday").AsEnumerable
                          On joinTableRow("Holiday_ID") Equals otherTableRow("ID")
                          Where joinTableRow.RowState <> DataRowState.Deleted AndAlso
                          Equals(joinTableRow("Site_ID"), sID)
                          Select otherTableRow).Where(Function(sRow As DataRow) _
                                                    sRow.RowState <> DataRowState.Deleted AndAlso
                                                    Not IsDBNull(sRow("HolidayDate")) AndAlso
                                                    (sRow("HolidayDate") = d) AndAlso
                                                    CType(sRow("ID"), Guid) <> hID)
        ' The database is asked only when nothing matches locally, which lets it find links that
        ' are not loaded in ds.
        If joinResult.Count = 0 Then
            Using cn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = cn.CreateCommand()
                    cmd.CommandText = "SELECT Holiday.ID AS ID FROM Holiday INNER JOIN SiteHolidays ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID " &
                            "AND Holiday.Deleted = 0 AND Holiday.ID <> @HID AND DATEPART(mm, Holiday.HolidayDate) = @MM And DATEPART(dd, Holiday.HolidayDate) = @DD "
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, sID))
                    cmd.Parameters.Add(CreateParameterWithValue("@MM", DbDataType.Int, 4, d.Month))
                    cmd.Parameters.Add(CreateParameterWithValue("@DD", DbDataType.Int, 4, d.Day))
                    cmd.Parameters.Add(CreateParameterWithValue("@HID", DbDataType.UniqueIdentifier, 16, hID))
                    If recurrenceMode = HolidayRecurrenceMode.ByDate Then
                        cmd.CommandText &= "AND DATEPART(YYYY, Holiday.HolidayDate) = @YYYY"
                        cmd.Parameters.Add(CreateParameterWithValue("@YYYY", DbDataType.Int, 4, d.Year))
                    End If
                    Try
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        ' A False here means the check could not run, not that no holiday exists.
                        Return False
                    End Try
                    Using dr As DbDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            dr.Read()
                            existingHolidayID = CType(dr("ID"), Guid)
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        Else
            existingHolidayID = CType(joinResult(0)("ID"), Guid)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same two-step check as SiteContainsDate, but for pattern holidays. Another holiday at the
    ''' site with the same RecurrenceMonth, RecurrenceWeek and RecurrenceDay counts as a match, and
    ''' its ID goes to existingHolidayID. The server query also requires Deleted = 0 and the
    ''' RecurrenceMode value fixed in its SQL.
    ''' </summary>
    Public Shared Function SiteContainsPattern(sID As Guid, hID As Guid, week As Integer, day As Integer, month As Integer, ByRef existingHolidayID As Guid) As Boolean
        If table.Columns.Count = 0 OrElse ds.Tables("Holiday").Columns.Count = 0 Then Return False

        Dim joinResult = (From joinTableRow In ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted)
                          Join otherTableRow In ds.Tables("Holiday").AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted)
                          On joinTableRow("Holiday_ID") Equals otherTableRow("ID")
                          Where Equals(joinTableRow("Site_ID"), sID)
                          Select otherTableRow).Where(Function(sRow As DataRow) _
            (Not IsDBNull(sRow("RecurrenceMonth"))) AndAlso
            (sRow("RecurrenceMonth") = month) AndAlso
            (Not IsDBNull(sRow("RecurrenceDay"))) AndAlso
             (sRow("RecurrenceDay") = day) AndAlso
                (Not IsDBNull(sRow("RecurrenceWeek"))) AndAlso
             (sRow("RecurrenceWeek") = week) AndAlso
             CType(sRow("ID"), Guid) <> hID)

        If joinResult.Count = 0 Then
            Using cn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = cn.CreateCommand()
                    cmd.CommandText = "SELECT Holiday.ID AS ID FROM Holiday INNER JOIN SiteHolidays ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID " &
                            "AND Holiday.Deleted = 0 And Holiday.RecurrenceMode=2 And Holiday.RecurrenceMonth=@Month And Holiday.RecurrenceWeek=@Week And Holiday.RecurrenceDay=@Day " &
                        "And Holiday.ID <> @HID"
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, sID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Week", DbDataType.Int, 4, week))
                    cmd.Parameters.Add(CreateParameterWithValue("@Day", DbDataType.Int, 4, day))
                    cmd.Parameters.Add(CreateParameterWithValue("@Month", DbDataType.Int, 4, month))
                    cmd.Parameters.Add(CreateParameterWithValue("@HID", DbDataType.UniqueIdentifier, 16, hID))
                    Try
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using dr As DbDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            dr.Read()
                            existingHolidayID = CType(dr("ID"), Guid)
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        Else
            existingHolidayID = CType(joinResult(0)("ID"), Guid)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns whatever columns the stored procedure produces for the site, asking it to look ahead
    ''' 10 years. A failed open returns Nothing rather than an empty table, so callers must check
    ''' for Nothing.
    ''' </summary>
    Public Shared Function GetAllHolidayDates(Site_ID As Guid) As DataTable
        'Added Nov 28, 2016 for BSO-138:
        Dim dt As New DataTable
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = "sp_GetSiteHolidays"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                cmd.Parameters.Add(CreateParameterWithValue("@LookAheadYears", DbDataType.Int, 4, 10))
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using da As DbDataAdapter = GetNewDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns the Holiday_IDs flagged IncludeInEPlex for the site, read straight from the
    ''' database. If OpenConnection fails, the table gets no columns and is returned empty with no
    ''' key.
    ''' </summary>
    Public Shared Function EPlexHolidayIDs(site As Global.Valvivio.Site) As DataTable
        Dim result As New DataTable
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand()
                command.CommandText = "SELECT Holiday_ID FROM SiteHolidays WHERE Site_ID = @Site_ID AND IncludeInEPlex = 1"
                command.Connection = connection
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))

                If OpenConnection(connection) Then
                    Using reader As DbDataReader = command.ExecuteReader
                        result.Load(reader)
                        reader.Close()
                    End Using
                End If
            End Using
        End Using
        ' Keying on Holiday_ID lets callers use Rows.Find or Contains with a holiday ID.
        If result.Columns.Count <> 0 Then result.PrimaryKey = New DataColumn() {result.Columns(0)}
        Return result
    End Function

    ''' <summary>
    ''' Same as EPlexHolidayIDs, but filtered on IncludeInBEST.
    ''' </summary>
    Public Shared Function BESTHolidayIDs(site As Global.Valvivio.Site) As DataTable
        Dim result As New DataTable
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand()
                command.CommandText = "SELECT Holiday_ID FROM SiteHolidays WHERE Site_ID = @Site_ID AND IncludeInBEST = 1"
                command.Connection = connection
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))

                If OpenConnection(connection) Then
                    Using reader As DbDataReader = command.ExecuteReader
                        result.Load(reader)
                        reader.Close()
                    End Using
                End If
            End Using
        End Using
        If result.Columns.Count <> 0 Then result.PrimaryKey = New DataColumn() {result.Columns(0)}
        Return result
    End Function

    ''' <summary>
    ''' Counts server links to the holiday across all sites. Returns 0 both when there are none and
    ''' when the connection fails.
    ''' </summary>
    Public Shared Function NumberOfSitesUsingHoliday(masterHoliday As Valvivio.Holiday) As Integer
        Dim masterHolidayCount As Integer = 0
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand()
                command.CommandText = "SELECT COUNT(Holiday_ID) AS HolidayCount FROM SiteHolidays WHERE Holiday_ID = @MasterHoliday_ID "
                command.Connection = connection
                command.Parameters.Add(CreateParameterWithValue("@MasterHoliday_ID", DbDataType.UniqueIdentifier, 16, masterHoliday.ID))
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return 0
                End Try

                Using dataReader = command.ExecuteReader
                    If dataReader.HasRows Then
                        dataReader.Read()
                        If Not IsDBNull(dataReader("HolidayCount")) Then
                            masterHolidayCount = CInt(dataReader("HolidayCount"))
                        End If
                    End If
                End Using
            End Using
        End Using
        Return masterHolidayCount
    End Function

    ''' <summary>
    ''' Returns the HolidayType of the first holiday at the panel's site that covers checkDate, or
    ''' -1 if none does. The SQL matches fixed dates and date ranges directly, and also returns
    ''' every holiday without a HolidayDate; those rows are settled in code for the pattern mode.
    ''' Unlike the other queries here, a failed Open is not caught and reaches the caller.
    ''' </summary>
    Friend Shared Function IsHoliday(checkDate As Date, panelID As Guid) As Integer
        Dim HolidayTypeString As String = "SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays " & _
              "INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " & _
              "INNER JOIN Panel ON Panel.Site_ID = SiteHolidays.Site_ID " & _
              "WHERE Panel.ID = @Panel_ID AND " & _
              "((Holiday.HolidayDate = @CheckDate AND Holiday.RecurrenceMode = 0) " & _
              "OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CheckDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CheckDate) AND Holiday.RecurrenceMode = 1) " & _
              "OR (Holiday.HolidayDate IS NULL) " & _
              "OR (@CheckDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate AND Holiday.RecurrenceMode = 0) " & _
              "OR (DATEPART(MONTH, @CheckDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) " & _
              "AND DATEPART(DAY, @CheckDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) "

        Using dbConnection = GetNewConnection()
            Using dbCommand = GetNewCommand(HolidayTypeString, dbConnection)
                dbCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, panelID))
                ' The time of day is stripped so that equality and BETWEEN compare whole days.
                dbCommand.Parameters.Add(CreateParameterWithValue("@CheckDate", DbDataType.DateTime, 8, checkDate.Date))
                dbConnection.Open()
                Using dbDataReader = dbCommand.ExecuteReader
                    If dbDataReader.HasRows Then
                        While dbDataReader.Read
                            ' Rows with a date were already matched by the SQL, so the first such
                            ' row decides the result.
                            If Not IsDBNull(dbDataReader("HolidayDate")) Then
                                Return CInt(dbDataReader("HolidayType"))
                            ElseIf dbDataReader("RecurrenceMode") = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                                ' The year comes from checkDate. The search starts on day 1 of
                                ' RecurrenceMonth in that year.
                                Dim currentDate As New Date(checkDate.Year, dbDataReader("RecurrenceMonth"), 1)
                                ' RecurrenceDay is compared with DayOfWeek, which runs from Sunday
                                ' = 0 to Saturday = 6. Example: if day 1 is a Wednesday and
                                ' RecurrenceDay is 1 (Monday), the loop moves forward five days to
                                ' day 6.
                                If currentDate.DayOfWeek <> dbDataReader("RecurrenceDay") Then
                                    While currentDate.DayOfWeek <> dbDataReader("RecurrenceDay")
                                        currentDate = currentDate.AddDays(1)
                                    End While
                                End If
                                ' Moves to the requested week. With RecurrenceWeek 3 and the first
                                ' Monday on day 6, 14 days are added to reach day 20.
                                currentDate = currentDate.AddDays(7 * (dbDataReader("RecurrenceWeek") - 1))
                                ' Week 5 can run past the month, and stepping back 7 days gives
                                ' the last such weekday of the month. Example: the first Monday on
                                ' day 6 plus 28 days passes the end of a 30-day month, so it steps
                                ' back to day 27.
                                If dbDataReader("RecurrenceWeek") = 5 AndAlso
                                    currentDate.Month <> dbDataReader("RecurrenceMonth") Then
                                    currentDate = currentDate.AddDays(-7)
                                End If
                                If currentDate = checkDate.Date Then
                                    Return CInt(dbDataReader("HolidayType"))
                                End If
                            End If
                        End While
                    End If
                End Using
                dbConnection.Close()
            End Using
        End Using
        ' Also reached when rows come back but none of them matches checkDate.
        Return -1
    End Function
End Class
End Namespace
