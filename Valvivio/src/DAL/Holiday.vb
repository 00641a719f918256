' Keeps the in-memory Holiday table in step with the database and turns site holidays into
' fixed-length panel packages. The type initializer builds one shared adapter whose stored
' procedures run for Save and Delete. Populate reloads either master holidays or one site's
' holidays into a schema-only scratch copy. It then drops local rows the fresh query no longer
' returns, raises events for added, deleted or lost modified rows, and merges rows newer than the
' local highest RowVersion. SitesUsingHolidays finds the sites linked to given holidays.
' CreateServerPackages builds per-site holiday strings inside the caller's transaction and queues
' them for each qualifying panel of that site.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports Valvivio.Enums

Namespace DAL

Friend Class Holiday

    ''' <summary>
    ''' Raised by Populate just before a local row missing from the fresh query is removed from the
    ''' table, while that row is still present.
    ''' </summary>
    Public Shared Event HolidayDeleted(ByVal id As Guid, ByVal e As EventArgs)

    ''' <summary>
    ''' Raised by Populate for each fresh row newer than the local maximum RowVersion that has no
    ''' local counterpart; the row passed belongs to the scratch copy, not to ds.
    ''' </summary>
    Public Shared Event HolidayAdded(ByVal id As DataRow, ByVal e As EventArgs)

    ''' <summary>
    ''' Raised by Populate when keepChanges is set and a row listed in modifiedIDs no longer exists
    ''' in the database or is flagged Deleted there; the local row is passed and Populate itself
    ''' does not remove it.
    ''' </summary>
    Public Shared Event ModifiedHolidayRemoved(ByVal row As DataRow)


    Private Shared ReadOnly tableName As String = "Holiday"
    ''' <summary>
    ''' Shared by Save and Delete; Delete writes the caller's principal into this adapter's delete
    ''' command before each use, so every caller shares that one parameter.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter
    ''' <summary>
    ''' Created by the type initializer; Populate only checks its column count and passes it to
    ''' FillSchema, while reads and merges go through ds.Tables(tableName).
    ''' </summary>
    Private Shared table As DataTable

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so the adapter and schema table exist
    ''' before Populate, Save or Delete run.
    ''' </summary>
    Shared Sub New()

        theAdapter = CreateMasterHolidayDataAdapter()

        table = CreateTableAndFillSchema(tableName)

    End Sub

    ''' <summary>
    ''' Builds the adapter used by Save and Delete: a select of non-deleted master holidays ordered
    ''' by date, insert and update procedures bound to each column's current value, and a delete
    ''' procedure bound to the original ID.
    ''' </summary>
    Private Shared Function CreateMasterHolidayDataAdapter() As DbDataAdapter


#Region "SELECT COMMAND"


        Dim MasterHolidaySelectCommand As DbCommand = GetNewCommand()

        MasterHolidaySelectCommand.CommandText = "SELECT * FROM Holiday WHERE IsMaster = 1 AND Deleted = 0 ORDER BY HolidayDate"

        MasterHolidaySelectCommand.Connection = GetNewConnection

#End Region

#Region "INSERT COMMAND"

        Dim InsertMasterHolidayCommand As DbCommand = GetNewCommand()

        InsertMasterHolidayCommand.CommandText = "InsertMasterHoliday"

        InsertMasterHolidayCommand.CommandType = CommandType.StoredProcedure

        ' Each parameter maps to the like-named column, so the adapter reads an Added row's
        ' current values; the ID is sent from the row itself rather than produced by the database.
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@IsMaster", DbDataType.Bit, 1, "IsMaster", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@HolidayDate", DbDataType.DateTime, 8, "HolidayDate", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@HolidayEndDate", DbDataType.DateTime, 8, "HolidayEndDate", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceMode", DbDataType.Int, 4, "RecurrenceMode", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceMonth", DbDataType.Int, 4, "RecurrenceMonth", DataRowVersion.Current, True, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceWeek", DbDataType.Int, 4, "RecurrenceWeek", DataRowVersion.Current, True, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceDay", DbDataType.Int, 4, "RecurrenceDay", DataRowVersion.Current, True, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertMasterHolidayCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

#End Region

#Region "UPDATE COMMAND"

        Dim UpdateMasterHolidayCommand As DbCommand = GetNewCommand()


        UpdateMasterHolidayCommand.CommandText = "UpdateMasterHoliday"

        UpdateMasterHolidayCommand.CommandType = CommandType.StoredProcedure


        ' The update sends no current ID; the row is identified only by @Original_ID further down.
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@IsMaster", DbDataType.Bit, 1, "IsMaster", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@HolidayDate", DbDataType.DateTime, 8, "HolidayDate", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@HolidayEndDate", DbDataType.DateTime, 8, "HolidayEndDate", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceMode", DbDataType.Int, 4, "RecurrenceMode", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceMonth", DbDataType.Int, 4, "RecurrenceMonth", DataRowVersion.Current, True, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceWeek", DbDataType.Int, 4, "RecurrenceWeek", DataRowVersion.Current, True, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@RecurrenceDay", DbDataType.Int, 4, "RecurrenceDay", DataRowVersion.Current, True, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

        'original values

        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' The RowVersion goes as it was loaded, not as edited, together with the original ID.
        UpdateMasterHolidayCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

#End Region

#Region "DELETE COMMAND"

        Dim DeleteHolidayCommand As DbCommand = GetNewCommand()

        DeleteHolidayCommand.CommandText = "sp_deleteHoliday"

        DeleteHolidayCommand.CommandType = CommandType.StoredProcedure

        ' Allows up to 300 seconds; the other commands here keep the default timeout.
        DeleteHolidayCommand.CommandTimeout = 300

        ' Bound to the Original version because a deleted row's current values can no longer be
        ' read.
        DeleteHolidayCommand.Parameters.Add(CreateParameter("@holidayID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' Has no source column, so the adapter never fills it from the row; Delete assigns it
        ' before every delete.
        DeleteHolidayCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))


#End Region


        'HOLIDAY
        Dim HolidayAdapter As DbDataAdapter = GetNewDataAdapter()

        HolidayAdapter.SelectCommand = MasterHolidaySelectCommand

        HolidayAdapter.InsertCommand = InsertMasterHolidayCommand

        HolidayAdapter.UpdateCommand = UpdateMasterHolidayCommand

        HolidayAdapter.DeleteCommand = DeleteHolidayCommand

        Return HolidayAdapter

    End Function

    ''' <summary>
    ''' Refreshes the local rows for one site, or the master holidays when site is Nothing. With
    ''' keepChanges, rows still Unchanged locally are overwritten, while edited rows keep their
    ''' current values. Rows listed in modifiedIDs are never removed here. Without keepChanges,
    ''' every newer fresh row overwrites its local copy. A failed connection sets CanConnect to
    ''' False and returns before ds is touched.
    ''' </summary>
    Public Shared Sub Populate(ByVal site As Global.Valvivio.Site, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Once a connection has failed, later calls return at once until CanConnect is set back to
        ' True elsewhere.
        If Not DbExtensions.DatabaseState.CanConnect Then

            Exit Sub

        End If

        ' Not applies to the whole comparison, so this exits only when the schema table has no
        ' columns and FillSchema also fails.
        If Not table.Columns.Count > 0 AndAlso Not FillSchema(table) Then

            Exit Sub

        End If


        ' Clone copies the columns and primary key but no rows, giving a scratch table that
        ' Rows.Find can search by ID.
        Dim sourceTable As DataTable = ds.Tables(tableName).Clone


        Using connection As DbConnection = GetNewConnection

            Try

                connection.Open()

            Catch ex As Exception

                'Can Not Connect
                ErrorManagement.LogError(ex.ToString)

                DbExtensions.DatabaseState.CanConnect = False

                Exit Sub

            End Try


            Using command As DbCommand = GetNewCommand()

                command.Connection = connection

                If site Is Nothing Then

                    ' With no site the query matches the adapter's own select: every non-deleted
                    ' master holiday.
                    command.CommandText = "SELECT * FROM Holiday WHERE IsMaster = 1 AND Deleted = 0 ORDER BY HolidayDate"

                Else

                    ' For a site, only holidays linked through SiteHolidays are fetched, master or
                    ' not.
                    command.CommandText = "SELECT Holiday.* FROM Holiday INNER JOIN SiteHolidays ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.Deleted = 0 ORDER BY Holiday.HolidayDate"

                    command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", site.ID))

                End If


                Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                    adapter.Fill(sourceTable)
                End Using
            End Using
        End Using

        Dim holidayRows As IEnumerable(Of DataRow)

        If site IsNot Nothing Then

            ' The query is deferred, so each later enumeration re-runs the join against the live
            ' tables. It uses the link row's original Holiday_ID when one exists, so links whose
            ' key was edited still join to the holiday they were loaded with. Deleted links, whose
            ' current values cannot be read, also join this way, and the Where then drops them.
            holidayRows = From holidayRow In ds.Tables(tableName)
                          Join siteHolidaysRow In ds.Tables("SiteHolidays")
                          On holidayRow("ID") Equals If(siteHolidaysRow.HasVersion(DataRowVersion.Original),
                              siteHolidaysRow("Holiday_ID", DataRowVersion.Original),
                              siteHolidaysRow("Holiday_ID"))
                          Where siteHolidaysRow.RowState <> DataRowState.Deleted AndAlso
                              Equals(siteHolidaysRow("Site_ID"), site.ID)
                          Select holidayRow

        Else

            ' Also deferred; for a master refresh the local set is every row flagged IsMaster,
            ' saved or not.
            holidayRows = From r In ds.Tables(tableName) Where r("IsMaster") = True Select r

        End If


        ' Modified rows the main query no longer returns, such as a holiday unlinked from the site
        ' in the database, are fetched by ID so their database state can be checked.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

            Dim idBuilder As New StringBuilder

            For Each modifiedID As Guid In modifiedIDs

                ' IDs already returned are skipped, so an empty builder means no second query is
                ' run.
                If sourceTable.Rows.Find(modifiedID) Is Nothing Then
                    idBuilder.Append(String.Format("'{0}',", modifiedID.ToString))
                End If

            Next

            If idBuilder.Length > 0 Then

                ' Drops the trailing comma; with IDs A and B the text 'A','B', becomes 'A','B'.
                idBuilder.Remove(idBuilder.Length - 1, 1)

                Using connection As DbConnection = GetNewConnection

                    ' This query has no Deleted filter, so a row flagged deleted in the database
                    ' still comes back and is caught by the check below.
                    Using adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE ID IN ({1})", _
                                                                                     tableName, _
                                                                                     idBuilder.ToString), _
                                                                       connection)

                        Try

                            connection.Open()

                        Catch ex As Exception

                            'Can Not Connect
                            ErrorManagement.LogError(ex.ToString)

                            DbExtensions.DatabaseState.CanConnect = False

                            Exit Sub

                        End Try


                        ' The fetched rows join the scratch table, so the removal loop below also
                        ' finds them there.
                        adapter.Fill(sourceTable)

                    End Using

                End Using

            End If

            ' ToArray fixes the set before any event handler changes the table.
            For Each modifiedRow As DataRow In holidayRows.Where(Function(r) modifiedIDs.Contains(CType(r("ID"), Guid))).ToArray

                Dim accountRow As DataRow = sourceTable.Rows.Find(modifiedRow("ID"))

                ' A modified row whose database copy is gone or flagged Deleted is reported but
                ' left in place; its ID in modifiedIDs also shields it in the next loop.
                If accountRow Is Nothing OrElse _
                    accountRow("Deleted") = True Then

                    RaiseEvent ModifiedHolidayRemoved(modifiedRow)

                End If

            Next

        End If

        ' ToArray takes a snapshot first because rows are removed inside the loop. A local row
        ' absent from the fresh data is removed unless it was added locally and not yet saved, or
        ' is listed in a non-empty modifiedIDs.
        For Each holidayRow As DataRow In holidayRows.ToArray

            If sourceTable.Rows.Find(holidayRow("ID")) Is Nothing And _
                     holidayRow.RowState <> DataRowState.Added Then

                If modifiedIDs IsNot Nothing AndAlso _
                    modifiedIDs.Count <> 0 Then

                    If modifiedIDs.Contains(CType(holidayRow("ID"), Guid)) Then

                        Continue For

                    End If

                End If

                ' Handlers receive the ID while the row is still in the table.
                RaiseEvent HolidayDeleted(CType(holidayRow("ID"), Guid), New EventArgs)

                ' Locks on the table object itself; the merge below takes the same lock.
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(holidayRow)
                End SyncLock

            End If

        Next

        ' Computed after removals over the re-run query. Only fresh rows newer than this are
        ' merged: with a local maximum of 500, fresh rows at 480 and 520 yield just the 520 row.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(holidayRows)


        Dim resultTable As List(Of DataRow) = New List(Of DataRow)(From r In sourceTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)


        Dim sourceRows As DataRow() = resultTable.ToArray


        ' Both scratch tables take the local schema so Merge lines up columns; source columns the
        ' local table lacks are dropped by MissingSchemaAction.Ignore.
        Dim addedRows As DataTable = ds.Tables(tableName).Clone
        Dim existingRows As DataTable = ds.Tables(tableName).Clone


        For Each sourceRow As DataRow In sourceRows


            Dim currentID As Object = sourceRow("ID")
            ' Each lookup re-runs the deferred query, so the cost grows with local rows times
            ' newer fresh rows.
            Dim currentRow As DataRow = holidayRows.FirstOrDefault(Function(x) Equals(x("ID"), currentID))

            ' With no local counterpart the row is new: handlers get the scratch row and it is
            ' queued for merge.
            If currentRow Is Nothing Then

                RaiseEvent HolidayAdded(sourceRow, New EventArgs)

                addedRows.ImportRow(sourceRow)

                resultTable.Remove(sourceRow)

            Else

                ' Unchanged local rows under keepChanges go to a merge that overwrites them;
                ' edited rows, and all rows when keepChanges is False, go with the new rows.
                If keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then

                    existingRows.ImportRow(sourceRow)

                Else

                    addedRows.ImportRow(sourceRow)

                End If

            End If

        Next

        SyncLock ds.Tables(tableName)

            If existingRows.Rows.Count > 0 Then

                ' preserveChanges False replaces the unchanged local rows' values with the
                ' database values.
                ds.Tables(tableName).Merge(existingRows, False, MissingSchemaAction.Ignore)

            End If

            If addedRows.Rows.Count > 0 Then

                ' With keepChanges True, an edited local row keeps its current values and only its
                ' original values take the database copy, leaving it Modified; with False, the
                ' fresh values overwrite it.
                ds.Tables(tableName).Merge(addedRows, keepChanges, MissingSchemaAction.Ignore)

            End If

        End SyncLock

    End Sub


    ''' <summary>
    ''' Refreshes master holidays first, then wraps each IsMaster row, including unsaved local ones,
    ''' in a MasterHoliday; if Populate returned early, the cached rows are used as they are.
    ''' </summary>
    Public Shared Function GetMasterHolidays() As ObservableCollection(Of MasterHoliday)

        Populate(Nothing)

        Return New ObservableCollection(Of MasterHoliday)(From row As DataRow In ds.Tables(tableName) _
                                                Where row.Field(Of Boolean)("IsMaster") _
                                                Select New MasterHoliday(row))
    End Function

    Public Shared Sub Add(ByVal row As DataRow)

        AddRow(row, tableName, True)

    End Sub

    Public Shared Function Create() As DataRow

        Return CreateRow(tableName)

    End Function

    Public Shared Sub Delete(ByVal row As DataRow)

        ' The delete command is shared, so the principal must be set right before DeleteRow.
        ' Thread.CurrentPrincipal must be a ValvivioPrincipal or this line throws.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID

        DeleteRow(row)

    End Sub

    ''' <summary>
    ''' Searches by the table's primary key and returns Nothing when the ID is not loaded.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow

        Return ds.Tables(tableName).Rows.Find(ID)

    End Function

    ''' <summary>
    ''' Hands the row, the shared adapter and the caller's transaction to Common.Save, so the stored
    ''' procedures above run within that transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)

        Common.Save(rows, theAdapter, transaction)

    End Sub


    Public Shared Function GetMaxRowVersion() As Long

        Return Common.GetMaxRowVersion(tableName, "IsMaster", True)

    End Function

    ''' <summary>
    ''' Uses the same join as Populate's site branch, so it covers the same local rows Populate
    ''' compares against for that site.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long

        Dim resultRows As IEnumerable(Of DataRow) = From row In ds.Tables("Holiday")
            Join jRow In ds.Tables("SiteHolidays")
            On row("ID") Equals If(jRow.HasVersion(DataRowVersion.Original),
                jRow("Holiday_ID", DataRowVersion.Original),
                jRow("Holiday_ID"))
            Where jRow.RowState <> DataRowState.Deleted AndAlso Equals(jRow("Site_ID"), siteID)
            Select row

        Return Common.GetMaxRowVersion(resultRows)

    End Function

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())

        Common.AcceptChanges(rows)

    End Sub

    'sites
    Friend Shared Function SitesUsingHolidays(ByVal holidays As List(Of MasterHoliday)) As List(Of Guid)

        ' Stays empty when no link matches or holidays is empty.
        Dim ids As New List(Of Guid)

        ' Holiday IDs go into a one-column table sent as a table-valued parameter of type
        ' dbo.IDsTable, so any number of IDs takes one query.
        Dim idsTable As New DataTable

        idsTable.Columns.Add("ID", GetType(Guid))

        For Each hldy As MasterHoliday In holidays

            idsTable.Rows.Add(New Object() {hldy.ID})

        Next

        ' DISTINCT returns each site once, even when it uses several of the given holidays.
        Dim query As String = "SELECT DISTINCT Site_ID FROM SiteHolidays INNER JOIN @HolidayIDs holidayIDs ON holidayIDs.ID = SiteHolidays.Holiday_ID "

        Using connection As DbConnection = GetNewConnection

            Using command As DbCommand = GetNewCommand(query, connection)

                connection.Open()

                ' Builds a SqlParameter directly, so this works only when GetNewCommand yields a
                ' SQL Server command.
                command.Parameters.Add(New SqlParameter("@HolidayIDs", idsTable) With {.TypeName = "dbo.IDsTable", .SqlDbType = System.Data.SqlDbType.Structured})


                Using reader As DbDataReader = command.ExecuteReader

                    If reader.HasRows Then

                        While reader.Read

                            ids.Add(reader.Item("Site_ID"))

                        End While

                    End If

                End Using

            End Using

        End Using

        Return ids

    End Function


    ''' <summary>
    ''' Builds, per site, one 256-character package of single-date holidays and one of date ranges,
    ''' then queues both for each panel of that site selected below, all within the caller's
    ''' transaction. If any site has a holiday falling today, every selected panel of every site
    ''' also gets a time-zone refresh package.
    ''' </summary>
    Friend Shared Sub CreateServerPackages(ByVal siteIDs As List(Of Guid), ByVal transaction As DbTransaction)

        'THE PURPOSE OF THIS METHOD IS TO CREATE SERVER PACKAGES GIVEN A CHANGE IN HOLIDAYS

        Dim holidaysPackages As New Dictionary(Of Guid, String)
        Dim holidaysUnusedPackages As New Dictionary(Of Guid, String)

        ' Shared by all sites and both queries; once set, it stays set for the rest of the call.
        Dim todaysDateAffected As Boolean = False

#Region "Holiday Packages"
        ' Single-date holidays are rows with no end date. The command is built once and reused for
        ' each site by changing @Site_ID.
        Using selectCommand As DbCommand = GetNewCommand("SELECT Holiday.*, SiteHolidays.* FROM SiteHolidays WITH (NOLOCK) " & _
                                                         "INNER JOIN Holiday WITH (NOLOCK) ON Holiday.ID = SiteHolidays.Holiday_ID " & _
                                                         "WHERE SiteHolidays.Site_ID = @Site_ID " & _
                                                         "AND Holiday.HolidayEndDate IS NULL " & _
                                                         "AND Holiday.Deleted = 0 ", _
                                                         transaction.Connection)


            ' Needed because the connection has an open transaction; SqlClient rejects commands on
            ' it that are not enlisted.
            selectCommand.Transaction = transaction

            selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16))

            For Each siteID As Guid In siteIDs

                selectCommand.Parameters("@Site_ID").Value = siteID

                Dim message As String = String.Empty

                Dim holidayCount As Integer = 0

                Using reader As DbDataReader = selectCommand.ExecuteReader

                    If reader.HasRows Then

                        While (reader.Read)

                            ' A null HolidayDate marks a rule-based holiday, whose date is
                            ' computed below for the current year.
                            Dim holidayDate As Date = If(IsDBNull(reader.Item("HolidayDate")), Nothing, reader.Item("HolidayDate"))

                            holidayCount += 1

                            If IsDBNull(reader.Item("HolidayDate")) Then

                                ' Rule-based rows need all three recurrence values, or CInt throws
                                ' on DBNull.
                                Dim month As Integer = CInt(reader("RecurrenceMonth"))
                                Dim week As Integer = CInt(reader("RecurrenceWeek"))
                                Dim day As Integer = CInt(reader("RecurrenceDay"))
                                Dim actualDay As Integer

                                holidayDate = New Date(Now.Year, month, 1)

                                ' RecurrenceDay is compared as a DayOfWeek number, Sunday being 0;
                                ' the loop stops on the first such weekday of the month.
                                Do While holidayDate.DayOfWeek <> day

                                    holidayDate = holidayDate.AddDays(1)

                                Loop

                                ' Week n adds n-1 whole weeks. If the 1st is a Tuesday and the
                                ' rule is the fourth Thursday (day 4), the first Thursday is the
                                ' 3rd and the result is the 24th.
                                actualDay = (7 * (week - 1))

                                holidayDate = holidayDate.AddDays(actualDay)

                                ' Week 5 means the last such weekday. If the first Monday is the
                                ' 6th, adding 28 days passes the month's end, so stepping back 7
                                ' gives the 27th.
                                If week = 5 AndAlso holidayDate.Month <> month Then

                                    holidayDate = holidayDate.AddDays(-7)

                                End If

                            End If

                            Dim yearCharacter As String

                            ' A one-off holiday counts for today only on its exact date and
                            ' carries its year; a recurring one counts whenever day and month
                            ' match.
                            If reader.Item("RecurrenceMode") = HolidayRecurrenceMode.Once Then

                                If holidayDate.Date = Now.Date Then

                                    todaysDateAffected = True

                                End If

                                ' Mid takes characters 3 and 4, the last two digits of a
                                ' four-digit year; like month and day below, that text goes
                                ' through Comms.HexToDecimal before becoming one character.
                                Dim yearMask As String = Mid(CStr(holidayDate.Year), 3, 2)
                                yearCharacter = ChrW(Convert.ToInt32(Comms.HexToDecimal(yearMask)))

                            Else

                                If holidayDate.Month = Now.Month AndAlso holidayDate.Day = Now.Day Then

                                    todaysDateAffected = True

                                End If

                                ' CInt("00") is 0, so recurring entries send a null character as
                                ' the year.
                                yearCharacter = ChrW(CInt("00"))

                            End If


                            Dim monthMask As String = CStr(holidayDate.Month)
                            Dim monthCharacter As String = ChrW(Convert.ToInt32(Comms.HexToDecimal(monthMask)))

                            Dim dayMask As String = CStr(holidayDate.Day)
                            Dim dayCharacter As String = ChrW(Convert.ToInt32(Comms.HexToDecimal(dayMask)))

                            ' HolidayType is sent plus one, so type 0 becomes character 1.
                            Dim holidayTypeCharacter As String = ChrW(CInt(reader.Item("HolidayType") + 1))

                            ' Each holiday adds four characters in the order day, month, year,
                            ' type.
                            message &= dayCharacter & monthCharacter & yearCharacter & holidayTypeCharacter

                        End While

                        ' Pads with four null characters per free slot up to 64 entries, 256
                        ' characters in all; with 10 holidays the loop runs 54 times, and with 64
                        ' or more it adds nothing.
                        For x As Integer = holidayCount To 63

                            message &= New String(ChrW(0), 4)

                        Next

                        holidaysPackages.Add(siteID, message)

                    Else

                        ' A site with no single-date holidays still gets 64 empty four-character
                        ' slots.
                        holidaysPackages.Add(siteID, New String(ChrW(0), (64 * 4)))

                    End If

                End Using

            Next


        End Using
#End Region

#Region "Holiday Unused Packages"
        ' Date-range holidays are rows with an end date; both dates are read directly below.
        Using selectCommand As DbCommand = GetNewCommand("SELECT Holiday.*, SiteHolidays.* FROM SiteHolidays WITH (NOLOCK) " & _
                                                         "INNER JOIN Holiday WITH (NOLOCK) ON Holiday.ID = SiteHolidays.Holiday_ID " & _
                                                         "WHERE SiteHolidays.Site_ID = @Site_ID " & _
                                                         "AND Holiday.HolidayEndDate IS NOT NULL " & _
                                                         "AND Holiday.Deleted = 0 ", _
                                                         transaction.Connection)


            selectCommand.Transaction = transaction

            selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16))

            For Each siteID As Guid In siteIDs

                selectCommand.Parameters("@Site_ID").Value = siteID

                Dim message As String = String.Empty

                Dim holidayCount As Integer = 0

                Using reader As DbDataReader = selectCommand.ExecuteReader

                    If reader.HasRows Then

                        While (reader.Read)

                            If Not IsDBNull(reader.Item("HolidayDate")) AndAlso Not IsDBNull(reader.Item("HolidayDate")) Then

                                ' Counts only rows with a start date, so the padding below matches
                                ' the entries written.
                                holidayCount += 1

                                Dim startHolidayDate As Date = reader("HolidayDate")
                                Dim endHolidayDate As Date = reader("HolidayEndDate")

                                ' Each range entry is eight characters: start day, end day, start
                                ' month, year or null, type, then three nulls; no end month is
                                ' sent.
                                Dim startDayMask As String = CStr(startHolidayDate.Day)
                                Dim startDayCharacter As String = ChrW(Convert.ToInt32(Comms.HexToDecimal(startDayMask)))
                                message &= startDayCharacter

                                Dim endDayMask As String = CStr(endHolidayDate.Day)
                                Dim endDayCharacter As String = ChrW(Convert.ToInt32(Comms.HexToDecimal(endDayMask)))
                                message &= endDayCharacter

                                Dim startMonthMask As String = CStr(startHolidayDate.Month)
                                Dim startMonthCharacter As String = ChrW(Convert.ToInt32(Comms.HexToDecimal(startMonthMask)))
                                message &= startMonthCharacter


                                If reader.Item("RecurrenceMode") = HolidayRecurrenceMode.Once Then


                                    ' A one-off range counts for today when today's date lies
                                    ' between start and end, both inclusive.
                                    If Now.Date >= startHolidayDate.Date AndAlso _
                                         Now.Date <= endHolidayDate.Date Then

                                        todaysDateAffected = True

                                    End If

                                    Dim yearMask As String = Mid(CStr(startHolidayDate.Year), 3, 2)
                                    Dim yearCharacter As String = ChrW(Convert.ToInt32(Comms.HexToDecimal(yearMask)))
                                    message &= yearCharacter

                                Else


                                    ' For recurring ranges only the start month is compared, and
                                    ' today's day number must then lie between the start and end
                                    ' day numbers.
                                    If startHolidayDate.Month = Now.Month Then

                                        If Now.Day >= startHolidayDate.Day Then

                                            If Now.Day <= endHolidayDate.Day Then

                                                todaysDateAffected = True

                                            End If

                                        End If

                                    End If

                                    ' Recurring ranges send a null year, as in the single-date
                                    ' package.
                                    message &= vbNullChar

                                End If


                                Dim holidayTypeCharacter As String = ChrW(CInt(reader.Item("HolidayType") + 1))

                                message &= holidayTypeCharacter


                                message &= New String(ChrW(0), 3)

                            End If


                        End While

                        ' Pads to 32 eight-character slots, again 256 characters, so both packages
                        ' have the same length as the empty one below.
                        For x As Integer = holidayCount To (32 - 1)

                            message &= New String(ChrW(0), 8)

                        Next

                        holidaysUnusedPackages.Add(siteID, message)

                    Else

                        holidaysUnusedPackages.Add(siteID, New String(ChrW(0), (64 * 4)))

                    End If

                End Using

            Next

        End Using
#End Region


#Region "Create Server Packages"

        ' Selects the site's panels whose DeviceStatus is not 1 and whose type is in the listed
        ' set; only these panels receive packages.
        Using selectCommand As DbCommand = GetNewCommand("SELECT Panel.ID, Panel.Type " &
                                                         "FROM Panel WITH (NOLOCK) " &
                                                         "INNER JOIN DeviceStatus WITH (NOLOCK) ON DeviceStatus.Device_ID = Panel.ID " &
                                                         "WHERE Site_ID = @Site_ID " &
                                                         "AND DeviceStatus.Status <> 1 " &
                                                         "AND Panel.Type IN (0, 1, 2, 3, 4, 5, 10, 12, 13, 14) " &
                                                         "AND Deleted = 0 ",
                                                         transaction.Connection)


            selectCommand.Transaction = transaction

            selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16))

            For Each siteID As Guid In siteIDs

                selectCommand.Parameters("@Site_ID").Value = siteID

                ' A fresh table per site; it hides the shared field of the same name, which is not
                ' touched here.
                Dim table As New DataTable

                Using reader As DbDataReader = selectCommand.ExecuteReader

                    If reader.HasRows Then

                        table.Load(reader)

                    End If

                End Using


                For Each panel As DataRow In table.Rows

                    ' Both dictionaries got an entry for every site in siteIDs above, so these
                    ' lookups do not throw.
                    If holidaysPackages(siteID) IsNot Nothing Then

                        ' The two holiday packages differ only in payload and the fixed value in
                        ' the seventh argument; each passes its own payload length.
                        ServerPackage.NewPackage(siteID, _
                                                 CType(panel("ID"), Guid), _
                                                 1, _
                                                 Nothing, _
                                                 holidaysPackages(siteID), _
                                                 PackageType.Holiday, _
                                                 CStr(7936), _
                                                 2, _
                                                 Len(holidaysPackages(siteID)), _
                                                 Nothing, _
                                                 transaction, _
                                                 PackagePriority.Normal)

                    End If

                    If holidaysUnusedPackages(siteID) IsNot Nothing Then

                        ServerPackage.NewPackage(siteID, _
                                                 CType(panel("ID"), Guid), _
                                                 1, _
                                                 Nothing, _
                                                 holidaysUnusedPackages(siteID), _
                                                 PackageType.Holiday, _
                                                 CStr(7680), _
                                                 2, _
                                                 Len(holidaysUnusedPackages(siteID)), _
                                                 Nothing, _
                                                 transaction, _
                                                 PackagePriority.Normal)

                    End If

                    'time zone
                    If todaysDateAffected = True Then

                        ' Panel types outside both cases get no time-zone package, even though the
                        ' query above includes them.
                        Select Case panel("Type")

                            Case PanelType.EC1000, PanelType.EC2000, PanelType.CA150EVKX, PanelType.CA150EVTX

                                ServerPackage.NewPackage(siteID, _
                                                 CType(panel("ID"), Guid), _
                                                 1, _
                                                 Nothing, _
                                                 String.Empty, _
                                                 PackageType.ETimeZoneAll, _
                                                 CStr(0), _
                                                 0, 0, Nothing, transaction, PackagePriority.Normal)

                            Case PanelType.CA100, PanelType.CA200, PanelType.CA4000, PanelType.CA8000, PanelType.CA8WLS, PanelType.CA150WLN

                                ServerPackage.NewPackage(siteID, _
                                                 CType(panel("ID"), Guid), _
                                                 1, _
                                                 Nothing, _
                                                 String.Empty, _
                                                 PackageType.TimeZoneAll, _
                                                 CStr(0), _
                                                 0, 0, Nothing, transaction, PackagePriority.Normal)

                        End Select

                    End If

                Next

            Next

        End Using

#End Region

    End Sub


End Class

End Namespace
