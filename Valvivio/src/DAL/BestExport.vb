' Writes one site's lock configuration from the main database into a password-protected VistaDB
' file, and later reads such a file back. CheckExport first queries the site for problems and
' reports them through the caller's lists. Export then creates the file, runs the embedded schema
' script on it, gathers the site's tables through GetBestExport and copies them in with ExportBest
' inside one transaction. HasHistory, CheckImport, Import and DeleteHistory reopen an existing
' file to check that it belongs to the site and to read or clear its History table. Every file
' connection is built from the shared BestDatabaseLocation and SiteName fields, which Export,
' HasHistory and CheckImport set, so Import and DeleteHistory act on whatever file the last of
' those calls named.
Option Strict On
Option Explicit On

Imports VistaDB
Imports VistaDB.Provider
Imports System.Data.Common
Imports System.IO
Imports System.Reflection

Namespace DAL
    ''' <summary>
    ''' All members are Shared and the only state is the file location and prefix held in two shared
    ''' fields, so operations on two different files must not be interleaved.
    ''' </summary>
    Friend Class BestExport
        ''' <summary>
        ''' Written into Aurora_Data on export and compared by CheckImport; a file carrying any
        ''' other number is reported as DatabaseVersionIncorrect, so raising this value makes files
        ''' written before the change fail the check.
        ''' </summary>
        Private Const BestDatabaseVersion As Integer = 1
        ''' <summary>
        ''' Path of the VistaDB file that every file connection targets; set at the start of Export,
        ''' HasHistory and CheckImport and read each time BestConnectionString is built.
        ''' </summary>
        Private Shared BestDatabaseLocation As String
        ''' <summary>
        ''' Site prefix used as the salt when Common.BestPassword is hashed into the file password,
        ''' both when the file is created and each time it is opened.
        ''' </summary>
        Private Shared SiteName As String

        ''' <summary>
        ''' Rebuilt on every read, so a connection obtained after the shared fields change points at
        ''' the new file with the new password; the file is opened in NonExclusiveReadWrite mode.
        ''' </summary>
        Private Shared ReadOnly Property BestConnectionString As String
            Get
                ' Hashes exactly as CreateBestDatabase does, so the password used to open the file
                ' matches the one it was created with as long as the prefix is the same.
                Dim bestPassword As String = Crypto.HashPassword(Common.BestPassword, SiteName)
                Return $"Data Source={BestDatabaseLocation};Open Mode=NonExclusiveReadWrite;Password={bestPassword};"
            End Get
        End Property
        ''' <summary>
        ''' Returns a new, unopened connection that the caller owns and disposes through Using.
        ''' </summary>
        Private Shared Function GetBestConnection() As VistaDBConnection
            Return New VistaDBConnection(BestConnectionString)
        End Function

        ''' <summary>
        ''' Runs four read queries for exportSite on one connection to the main database, then
        ''' reports duplicate card numbers, PINs over the limit, door groups without card formats,
        ''' locks over capacity and door groups with differing regional time zones.
        ''' duplicateCredentialNumbers, largePINs and doorGroupsMismatchTimeZones are appended to
        ''' and must be non-null, while noCardFormats and readerCardsNumber are replaced by new
        ''' lists. Returns True only when all five lists end up empty, so entries the caller already
        ''' put in the appended lists also fail the check.
        ''' </summary>
        Friend Shared Function CheckExport(exportSite As Global.Valvivio.Site, ByRef duplicateCredentialNumbers As List(Of String), ByRef largePINs As List(Of String), ByRef noCardFormats As List(Of String), ByRef readerCardsNumber As List(Of String), ByRef doorGroupsMismatchTimeZones As List(Of String)) As Boolean
            ' Selects, for the site, credentials that are not deleted, are active, have a card
            ' format and belong to an active person; Number identifies a credential in the
            ' messages and BestNumber is the card number checked for duplicates. The outer join to
            ' CredentialIssueCode adds no selected column.
            Const credentialsQuery As String = "SELECT [Credential].Number, [Credential].BestNumber, [Credential].PIN AS PIN " &
                                      "FROM [Credential] " &
                                      "JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                                      "LEFT OUTER JOIN CredentialIssueCode ON CredentialSettingsBySite.Site_ID = CredentialIssueCode.Site_ID " &
                                      "	AND [Credential].Number = CredentialIssueCode.CredentialNumber " &
                                      "JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                                      "JOIN Person ON PersonCredentials.Person_ID = Person.ID " &
                                      "WHERE [Credential].Deleted = 0 AND [Credential].IsActive = 1 AND Person.IsActive = 1 AND [Credential].CardFormat_ID IS NOT NULL " &
                                      "AND CredentialSettingsBySite.Site_ID = @Site_ID"
            ' The left outer join keeps every undeleted door group of the site; CardFormat_ID IS
            ' NULL then leaves only groups with no BestDoorGroupCardFormats row at all, and those
            ' names are what noCardFormats receives.
            Const cardFormatsQuery As String = "SELECT BestDoorGroup.Name " &
                                                "FROM BestDoorGroup " &
                                                "LEFT OUTER JOIN BestDoorGroupCardFormats ON BestDoorGroupCardFormats.BestDoorGroup_ID = BestDoorGroup.ID " &
                                                "WHERE BestDoorGroup.Deleted = 0 AND BestDoorGroup.Site_ID = @Site_ID AND CardFormat_ID IS NULL"
            ' Computes each lock's load in two steps. @Readers counts distinct card numbers per
            ' SysReaderID reachable through group access levels whose time zone is not the NA zone
            ' and whose door group accepts the credential's card format. @AllCountReaders then
            ' adds each door's GuestCardRange; Coalesce gives a door with no counted cards just
            ' its guest range, because adding to a missing count yields null. Example: 95 cards
            ' plus a guest range of 10 gives 105, which is returned when MaxCredentialsPerLock is
            ' 100, while 90 plus 10 is not. Rows come sorted by group name, then door name.
            Const readersQuery As String = "DECLARE @Readers TABLE (CardsNo int NOT NULL, SysReaderID int NOT NULL); 
	                    INSERT INTO @Readers 
		                    SELECT  COUNT(DISTINCT [Credential].BestNumber) AS CardsNo, BestDoor.SysReaderID 
		                    FROM CredentialSiteGroups 
		                    JOIN [Credential] ON CredentialSiteGroups.Credential_ID = [Credential].ID 		
		                    JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID 
		                    JOIN Person ON PersonCredentials.Person_ID = Person.ID
		                    JOIN BestGroupAccessLevel ON CredentialSiteGroups.Site_ID = BestGroupAccessLevel.Site_ID 
			                    AND CredentialSiteGroups.Group_ID = BestGroupAccessLevel.Group_ID 
		                    JOIN BestDoor ON BestGroupAccessLevel.BestDoor_ID = BestDoor.ID 
		                    JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID 
		                    JOIN BestDoorGroupCardFormats ON BestDoorGroupCardFormats.BestDoorGroup_ID = BestDoor.BestDoorGroup_ID 			
			                    AND BestDoorGroupCardFormats.CardFormat_ID = [Credential].CardFormat_ID
		                    WHERE CredentialSiteGroups.Site_ID = @Site_ID AND BestGroupAccessLevel.TimeZone_ID <> @NATimeZone_ID 
		                    AND BestDoor.Deleted = 0 AND BestDoorGroup.Deleted = 0 
		                    AND [Credential].Deleted = 0 AND [Credential].IsActive = 1 AND Person.IsActive = 1 
		                    GROUP BY SysReaderID; 
                    DECLARE @AllCountReaders TABLE (CardsNo int NOT NULL, Sys_Reader_ID int not null, BestDoorName nvarchar(33), BestDoorGroupName nvarchar(33)); 
	                    Insert Into @AllCountReaders
	                    SELECT	Coalesce(CardsNo + BestDoor.GuestCardRange, BestDoor.GuestCardRange) AS CardsNo, 
			                    BestDoor.SysReaderID AS Sys_Reader_ID, 
			                    BestDoor.Name As Name,
			                    BestDoorGroup.Name AS BestDoorGroupName 
	                    FROM BestDoor 
	                    LEFT OUTER JOIN @Readers r ON BestDoor.SysReaderID = r.SysReaderID 
	                    JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID 
	                    WHERE BestDoorGroup.Deleted = 0 AND BestDoor.Deleted = 0 AND BestDoorGroup.Site_ID = @Site_ID;
                    Select * from @AllCountReaders
                    where CardsNo > @MaxCredentialsPerLock
                    ORDER BY BestDoorGroupName, BestDoorName"
            ' One row per distinct RegionalTimeZone among the site's undeleted door groups, with
            ' the number of groups using it; two or more rows mean the groups disagree.
            Const regionalTZQuery As String = "SELECT RegionalTimeZone, COUNT(RegionalTimeZone) AS NumOccurrences " &
                                              "FROM BestDoorGroup " &
                                              "WHERE Deleted = 0 AND Site_ID = @Site_ID " &
                                              "GROUP BY RegionalTimeZone "
            ' The four tables are filled while the connection is open and evaluated after it
            ' closes.
            Dim credentialsDt As New DataTable
            Dim cardFormatsDt As New DataTable
            Dim readersDt As New DataTable
            Dim regionalTZDt As New DataTable

            'Check credential related issues
            Using myConnection As DbConnection = [Common].GetNewConnection
                ' On a failed open the method returns False before touching any list, so a False
                ' with no new list entries means the checks did not run.
                If [Common].OpenConnection(myConnection) = False Then
                    Return False
                End If
                ' Each of the four commands runs on the same open connection and gets its own
                ' @Site_ID parameter.
                Using myCommand As DbCommand = [Common].GetNewCommand(credentialsQuery, myConnection)
                    Using adapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand)
                        ' The parameter is added to the command the adapter wraps, so it is in
                        ' place when Fill executes that command.
                        myCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, exportSite.ID))
                        adapter.Fill(credentialsDt)
                    End Using
                End Using
                Using myCommand As DbCommand = [Common].GetNewCommand(cardFormatsQuery, myConnection)
                    Using adapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand)
                        myCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, exportSite.ID))
                        adapter.Fill(cardFormatsDt)
                    End Using
                End Using
                Using myCommand As DbCommand = [Common].GetNewCommand(readersQuery, myConnection)
                    Using adapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand)
                        myCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, exportSite.ID))
                        ' Access levels in the NA time zone are left out of the per-lock count.
                        myCommand.Parameters.Add(Common.CreateParameterWithValue("@NATimeZone_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))
                        ' The capacity limit is applied inside the SQL, so readersDt holds only
                        ' doors over it.
                        myCommand.Parameters.Add(Common.CreateParameterWithValue("@MaxCredentialsPerLock", Valvivio.Enums.DbDataType.Int, Global.Valvivio.BestDoor.MaxCredentialsPerLock))
                        adapter.Fill(readersDt)
                    End Using
                End Using
                Using myCommand As DbCommand = [Common].GetNewCommand(regionalTZQuery, myConnection)
                    Using adapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand)
                        myCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, exportSite.ID))
                        adapter.Fill(regionalTZDt)
                    End Using
                End Using
            End Using

            'Groups of credentials with the same cardNumber
            If credentialsDt.Rows.Count > 0 Then
                ' Groups credential rows by BestNumber and keeps the groups with more than one
                ' row. Example: credentials "A" and "B" that both have BestNumber 17 form one
                ' group, and both "A" and "B" are added. CInt requires BestNumber to be non-null
                ' in every row.
                Dim credsWithDuplicatesQuery =
                        From row As DataRow In credentialsDt
                        Select row, cardNumber = CInt(row("BestNumber"))
                        Group row By cardNumber Into duplicateCardNumbers = Group
                        Where duplicateCardNumbers.Count > 1
                        Select duplicateCardNumbers

                ' Each grouping is the set of rows sharing one card number, and every row in it is
                ' reported by its credential Number.
                For Each grouping In credsWithDuplicatesQuery
                    For Each group In grouping
                        duplicateCredentialNumbers.Add(CStr(group("Number")))
                    Next
                Next

                ' Picks credentials whose PIN exceeds ApplicationSettings.BestMaxPIN. Example:
                ' with a limit of 9999 a PIN of 12345 is reported and 9999 is not. Field(Of
                ' Integer) throws on a database null, so every row must carry a PIN.
                Dim query =
                    From row As DataRow In credentialsDt
                    Where row.Field(Of Integer)("PIN") > Global.Valvivio.ApplicationSettings.BestMaxPIN
                    Select row("Number")
                For Each pin As Object In query
                    largePINs.Add(CStr(pin))
                Next
            End If
            ' A single row means all door groups share one regional zone, so messages are written
            ' only for two or more rows. Example: three groups on zone X and one on zone Y give
            ' two messages, one with count 3 and one with count 1.
            If regionalTZDt.Rows.Count > 1 Then
                For Each row As DataRow In regionalTZDt.Rows
                    doorGroupsMismatchTimeZones.Add(
                        String.Format(Utils.GetResource("BestDoorGroupRegionalTZCount"), row("NumOccurrences"), row("RegionalTimeZone"))
                    )
                Next
            End If
            ' Replaces the caller's list with the names of door groups that have no card format.
            noCardFormats = (From dr As DataRow In cardFormatsDt.AsEnumerable()
                             Select name = dr("Name").ToString).ToList
            ' Replaces the caller's list with "group - door" labels for the locks over capacity,
            ' in the order the SQL returned them.
            readerCardsNumber = (From dr As DataRow In readersDt.AsEnumerable()
                                 Select (dr("BestDoorGroupName").ToString & " - " & dr("BestDoorName").ToString)).ToList

            ' An entry in any one of the five lists is enough to fail the check.
            If duplicateCredentialNumbers.Count > 0 OrElse largePINs.Count > 0 OrElse noCardFormats.Count > 0 OrElse readerCardsNumber.Count > 0 OrElse doorGroupsMismatchTimeZones.Count > 0 Then
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' Points the shared fields at exportFilePath and sitePrefix first, because every later
        ''' step opens the file through them. The steps run in a fixed order: create the file, run
        ''' the schema script, read the site's data, copy it in. Returns False only when
        ''' GetBestExport cannot reach the main database, and by then the file and its schema
        ''' already exist. Other failures are logged and rethrown wrapped in the
        ''' ErrorEncounteredDuringExport message, with the original as the inner exception.
        ''' </summary>
        Friend Shared Function Export(exportSite As Global.Valvivio.Site, exportFilePath As String, sitePrefix As String, password As String) As Boolean
            BestDatabaseLocation = exportFilePath
            SiteName = sitePrefix
            Try
                ' Must run before ExecuteBestScript, which opens the file created here.
                CreateBestDatabase()
                ' ExecuteBestScript logs its own failures and then throws them to this caller.
                ExecuteBestScript(exportSite.Name)
                ' password is the import password, stored hashed in Aurora_Data for CheckImport;
                ' it is separate from the file password built from the prefix.
                Dim exportDataSet As DataSet = GetBestExport(exportSite, password)
                If exportDataSet Is Nothing Then Return False
                ' ExportBest returns True after it commits and throws otherwise.
                Return ExportBest(exportDataSet)
            Catch ex As Exception
                ' Failures that the helpers already logged are logged again here, together with
                ' their full inner chain.
                ErrorManagement.LogError(ex.ToString)
                Throw New Exception(Utils.GetResource("ErrorEncounteredDuringExport"), ex)
            End Try
        End Function
        ''' <summary>
        ''' Assembles the DataSet that ExportBest copies, naming each table after its table in the
        ''' file because ExportBest finds tables by name. Aurora_Data is built here, nine result
        ''' sets come by position from the GetBestExport stored procedure, DST_Value is computed
        ''' from the site's regional time zone, and TimeZone is built from interval lists. Returns
        ''' Nothing when the main database connection cannot be opened.
        ''' </summary>
        Private Shared Function GetBestExport(exportSite As Global.Valvivio.Site, password As String) As DataSet

            Dim tmpDataSet As New DataSet
            Dim aExportDataSet As New DataSet
            ' The name must stay "Aurora_Data" so that ExportBest and CheckImport find this table.
            Dim databaseVersionTable As New DataTable("Aurora_Data")
            Dim cardFormat As New DataTable
            Dim daylightSavingsTable As New DataTable("DST_Value")
            Dim holidayTable As New DataTable
            Dim panelTable As New DataTable
            Dim readerTable As New DataTable
            Dim readerFormatTable As New DataTable
            Dim timeZoneTable As New DataTable("TimeZone")
            Dim readerModeTable As New DataTable
            Dim userReaderTzTable As New DataTable
            Dim usersTable As New DataTable
            Dim tmpTimeZoneTable As New DataTable("tmpTimeZone")
            Dim regionalTimeZone As String = String.Empty

            ' ExportBest copies rows by position, so these four columns must stay in the same
            ' order as the columns of Aurora_Data in the file.
            databaseVersionTable.Columns.Add(New DataColumn("Site_ID", GetType(Guid)))
            databaseVersionTable.Columns.Add(New DataColumn("Database_Version", GetType(Integer)))
            databaseVersionTable.Columns.Add(New DataColumn("Password", GetType(String)))
            databaseVersionTable.Columns.Add(New DataColumn("Salt", GetType(String)))

            Dim versionRow As DataRow = databaseVersionTable.NewRow
            versionRow.Item("Site_ID") = exportSite.ID
            versionRow.Item("Database_Version") = BestDatabaseVersion
            ' A new salt is made on every export and stored beside the hash, so CheckImport can
            ' rehash the entered password with the same salt.
            Dim salt As String = Crypto.GenerateSalt(64)
            versionRow.Item("Salt") = salt
            versionRow.Item("Password") = Crypto.HashPassword(password, salt)
            databaseVersionTable.Rows.Add(versionRow)

            'Get data from DB
            Using myConnection As DbConnection = [Common].GetNewConnection
                If [Common].OpenConnection(myConnection) = False Then
                    Return Nothing
                End If
                Using myCommand As DbCommand = [Common].GetNewCommand("GetBestExport", myConnection, 600)
                    ' Without StoredProcedure, the name would be sent as plain command text.
                    myCommand.CommandType = CommandType.StoredProcedure
                    Using adapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand, 0)
                        myCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, exportSite.ID))
                        ' Fill adds one table per result set, in the order the procedure returns
                        ' them.
                        adapter.Fill(tmpDataSet)
                    End Using
                End Using
            End Using
            ' Result sets are read by index: 0 card formats, 1 regional time zone, 2 holidays, 3
            ' panels, 4 readers, 5 reader formats, 6 reader modes, 7 users, 8
            ' user-reader-time-zone links. Changing the procedure's result order would put data
            ' under the wrong table name.
            cardFormat = tmpDataSet.Tables.Item(0)
            ' Only the first row's RegionalTimeZone is used; with no rows the value is empty and
            ' no DST_Value table is produced.
            regionalTimeZone = CStr(If(tmpDataSet.Tables.Item(1).Rows.Count > 0, tmpDataSet.Tables.Item(1).Rows.Item(0).Item("RegionalTimeZone"), String.Empty))
            holidayTable = tmpDataSet.Tables.Item(2)
            panelTable = tmpDataSet.Tables.Item(3)
            readerTable = tmpDataSet.Tables.Item(4)
            readerFormatTable = tmpDataSet.Tables.Item(5)
            readerModeTable = tmpDataSet.Tables.Item(6)
            usersTable = tmpDataSet.Tables.Item(7)
            userReaderTzTable = tmpDataSet.Tables.Item(8)

            'Rename tables before adding them in aExportDataSet
            tmpDataSet.Tables.Remove(cardFormat)
            ' A DataTable can belong to only one DataSet at a time, so each table is removed from
            ' tmpDataSet before it is added to aExportDataSet; table 1 stays behind because only
            ' its value is used.
            tmpDataSet.Tables.Remove(holidayTable)
            tmpDataSet.Tables.Remove(panelTable)
            tmpDataSet.Tables.Remove(readerTable)
            tmpDataSet.Tables.Remove(readerFormatTable)
            tmpDataSet.Tables.Remove(readerModeTable)
            tmpDataSet.Tables.Remove(usersTable)
            tmpDataSet.Tables.Remove(userReaderTzTable)
            ' These names must match the file's table names exactly, because ExportBest looks the
            ' tables up by name and selects from file tables with the same names.
            cardFormat.TableName = "Card_Format"
            holidayTable.TableName = "Holiday"
            panelTable.TableName = "Panel"
            readerTable.TableName = "Reader"
            readerFormatTable.TableName = "Reader_Format"
            readerModeTable.TableName = "Reader_Mode"
            usersTable.TableName = "Users"
            userReaderTzTable.TableName = "User_Reader_Tz"

            'Add tables in aExportDataSet
            aExportDataSet.Tables.Add(databaseVersionTable)
            aExportDataSet.Tables.Add(cardFormat)
            If Not String.IsNullOrEmpty(regionalTimeZone) Then
                ' An id the system does not know makes FindSystemTimeZoneById throw
                ' TimeZoneNotFoundException, which reaches Export's handler and ends the export.
                Dim timeZoneInfo As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(regionalTimeZone)
                If timeZoneInfo IsNot Nothing Then
                    ' Replaces the empty placeholder table with the computed one. The computed
                    ' table is itself empty when the zone has no daylight saving time, and
                    ' ExportBest then skips it.
                    daylightSavingsTable = GetDaylightSavings(timeZoneInfo)
                    aExportDataSet.Tables.Add(daylightSavingsTable)
                End If
            End If
            ' The order of adding does not matter to ExportBest, which picks tables by name and
            ' inserts them in its own fixed order.
            aExportDataSet.Tables.Add(holidayTable)
            aExportDataSet.Tables.Add(panelTable)
            aExportDataSet.Tables.Add(readerTable)
            aExportDataSet.Tables.Add(readerFormatTable)
            aExportDataSet.Tables.Add(readerModeTable)

            'Get the 24 hour best time zones
            timeZoneTable.Columns.Add(New DataColumn("TimeZone_ID", GetType(Integer)))
            ' Each row holds one interval, keyed by time-zone number and interval number within
            ' that zone.
            timeZoneTable.Columns.Add(New DataColumn("Interval_ID", GetType(Integer)))
            timeZoneTable.Columns.Add(New DataColumn("Start_Time", GetType(DateTime)))
            timeZoneTable.Columns.Add(New DataColumn("End_Time", GetType(DateTime)))
            timeZoneTable.Columns.Add(New DataColumn("Days_Of_Week", GetType(Byte)))
            timeZoneTable.Columns.Add(New DataColumn("Holiday_Types", GetType(Byte)))

            ' The 24-hour intervals are stored under the fixed time-zone number 4000 and numbered
            ' from 1. Example: three intervals give the rows (4000, 1), (4000, 2) and (4000, 3).
            Dim bestIntervals As List(Of BestTimeInterval) = Global.Valvivio.TimeZone.Get24HourBestTimeZoneIntervals
            Dim oneToOneIntervalNumber As Integer = 1
            For Each interval In bestIntervals
                Dim timeZoneRow As DataRow = timeZoneTable.NewRow
                timeZoneRow.Item("TimeZone_ID") = 4000
                timeZoneRow.Item("Interval_ID") = oneToOneIntervalNumber
                timeZoneRow.Item("Start_Time") = interval.StartTime
                timeZoneRow.Item("End_Time") = interval.EndTime
                timeZoneRow.Item("Days_Of_Week") = interval.DaysOfWeek
                timeZoneRow.Item("Holiday_Types") = interval.HolidayTypes

                timeZoneTable.Rows.Add(timeZoneRow)
                oneToOneIntervalNumber += 1
            Next

            ' Only site time zones of type BestSchedule are exported, each under its site Number,
            ' with interval numbering restarting at 1. The (TimeZone_ID, Interval_ID) pairs stay
            ' distinct only while no site Number is 4000 and no two site time zones share a
            ' Number.
            For Each siteTimeZone As TimeZoneSettingsBySite In exportSite.TimeZones
                If siteTimeZone.TimeZone.Type = Enums.ScheduleTypes.BestSchedule Then
                    Dim timeZoneIntervals As List(Of BestTimeInterval) = siteTimeZone.TimeZone.GetBestTimeIntervals
                    Dim intervalNumber As Integer = 1
                    For Each interval In timeZoneIntervals
                        Dim timeZoneRow As DataRow = timeZoneTable.NewRow
                        timeZoneRow.Item("TimeZone_ID") = siteTimeZone.Number
                        timeZoneRow.Item("Interval_ID") = intervalNumber
                        timeZoneRow.Item("Start_Time") = interval.StartTime
                        timeZoneRow.Item("End_Time") = interval.EndTime
                        timeZoneRow.Item("Days_Of_Week") = interval.DaysOfWeek
                        timeZoneRow.Item("Holiday_Types") = interval.HolidayTypes

                        timeZoneTable.Rows.Add(timeZoneRow)
                        intervalNumber += 1
                    Next
                End If
            Next
            ' The table is added even when it holds only the 4000 rows.
            aExportDataSet.Tables.Add(timeZoneTable)
            aExportDataSet.Tables.Add(userReaderTzTable)
            ' Users is added after User_Reader_Tz here, but ExportBest inserts Users first
            ' regardless.
            aExportDataSet.Tables.Add(usersTable)

            Return aExportDataSet
        End Function
        ''' <summary>
        ''' Produces ten DST_Value rows, one per year from the current local year to nine years
        ''' later, or an empty table when the zone has no daylight saving time. STD holds the
        ''' transition back to standard time and Daylight the transition into daylight time, both
        ''' taken from DaylightSavingsForTimeZone for that year's adjustment rule. STD_Bias is
        ''' written as 0 and Daylight_Bias as the rule's delta in minutes, or 60 when the year has
        ''' no rule. Example: a rule with a one-hour delta gives a Daylight_Bias of 60.
        ''' </summary>
        Private Shared Function GetDaylightSavings(tzInfo As TimeZoneInfo) As DataTable
            Dim daylightSavingsTable As New DataTable("DST_Value")
            daylightSavingsTable.Columns.Add("STD", GetType(DateTime))
            daylightSavingsTable.Columns.Add("Daylight", GetType(DateTime))
            daylightSavingsTable.Columns.Add("STD_Bias", GetType(Integer))
            daylightSavingsTable.Columns.Add("Daylight_Bias", GetType(Integer))

            'This method is only for regions using daylight savings
            If Not tzInfo.SupportsDaylightSavingTime Then
                ' The empty table still carries all four columns, and ExportBest skips it because
                ' it has no rows.
                Return daylightSavingsTable
            End If

            'Hard-coding these because the offset numbers from UCOMPACT were wrong
            Dim dstTransitionStartDate As DateTime, dstTransitionEndDate As DateTime
            Dim dstTimezoneOffset As Double = tzInfo.BaseUtcOffset.TotalMinutes - TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes
            dstTimezoneOffset = 0      'This is because the offset was already UTC (probably from UAUTOELO, not from user)
            Dim dstDelta As Double 'minutes
            ' Now.Year comes from the local clock, so the ten-year window moves with the date of
            ' the export.
            For year As Integer = Now.Year To Now.Year + 9
                Dim adjustmentRule As TimeZoneInfo.AdjustmentRule = DaylightSavingsForTimeZone.GetAdjustmentRuleForYear(tzInfo, year)
                ' The transition dates are requested before the Nothing check below, so the
                ' helpers receive the rule as found, including Nothing.
                dstTransitionStartDate = DaylightSavingsForTimeZone.GetDaylightTransitionStartForYear(adjustmentRule, year)
                dstTransitionEndDate = DaylightSavingsForTimeZone.GetDaylightTransitionEndForYear(adjustmentRule, year)
                If adjustmentRule Is Nothing Then
                    dstDelta = 60
                Else
                    dstDelta = adjustmentRule.DaylightDelta.TotalMinutes
                End If

                Dim dstRow As DataRow = daylightSavingsTable.NewRow
                ' STD takes the end of daylight time and Daylight takes its start.
                dstRow("STD") = dstTransitionEndDate
                dstRow("Daylight") = dstTransitionStartDate
                dstRow("STD_Bias") = dstTimezoneOffset
                dstRow("Daylight_Bias") = dstDelta

                daylightSavingsTable.Rows.Add(dstRow)
            Next

            Return daylightSavingsTable
        End Function

        ''' <summary>
        ''' Creates the empty VistaDB file at BestDatabaseLocation by running a CREATE DATABASE
        ''' statement on a connection built from the same location and password. Single quotes in
        ''' the path and in the password are doubled so that each stays one string literal. Example:
        ''' the path C:\Exports\Site's.vdb is written as 'C:\Exports\Site''s.vdb'. Failures are
        ''' logged with the stack trace and rethrown wrapped in the ErrorCreatingTheBestDatabase
        ''' message.
        ''' </summary>
        Private Shared Sub CreateBestDatabase()
            ' Uses the same hash as BestConnectionString, so later connections with the same
            ' prefix carry the password the file is created with.
            Dim bestPassword As String = Crypto.HashPassword(Common.BestPassword, SiteName)

            Const pageSize As Integer = 4           '4=2048 , 8=4096 , 16=8192   LCID = 0, CASE SENSITIVE = FALSE
            Const lcid As Integer = 0
            Const caseSensitive As Boolean = False
            Dim safeLocation As String = If(BestDatabaseLocation, String.Empty).Replace("'", "''")
            Dim safePassword As String = If(bestPassword, String.Empty).Replace("'", "''")
            ' String.Format writes the Boolean as False, giving CASE SENSITIVE False in the
            ' statement.
            Dim createDBCommand As String = String.Format("CREATE DATABASE '{0}', PAGE SIZE {1}, LCID {2}, CASE SENSITIVE {3}, PASSWORD '{4}';", safeLocation, pageSize, lcid, caseSensitive, safePassword)

            Try
                Using myConnection As VistaDBConnection = GetBestConnection()
                    Using myCommand As New VistaDBCommand(createDBCommand, myConnection)
                        myCommand.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                Throw New Exception(Utils.GetResource("ErrorCreatingTheBestDatabase"), ex)
            End Try
        End Sub
        ''' <summary>
        ''' Runs the embedded script as a single command inside one transaction with no command
        ''' timeout. If the resource is missing, it throws. Read or execution failures are logged,
        ''' rolled back and then thrown.
        ''' </summary>
        Private Shared Sub ExecuteBestScript(siteName As String)
            Dim bestScriptStream As Stream = Nothing
            Try
                ' GetManifestResourceStream returns Nothing for an unknown resource name instead
                ' of throwing, and the check below turns that case into an exception.
                bestScriptStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("Valvivio.BestScriptFile.vsql5")
            Catch ex As Exception
                ErrorManagement.LogError("Error accessing embedded Best script file! Exception: " & ex.ToString)
                Throw
            End Try

            If bestScriptStream Is Nothing Then
                Throw New InvalidOperationException("Embedded Best script file not found.")
            End If

            Dim commandsInStream As String
            ' Errors are held here and thrown only after the Using blocks close, so the reader,
            ' transaction and connection are disposed before the exception leaves the method.
            Dim scriptError As Exception = Nothing
            Using myConnection As VistaDBConnection = GetBestConnection()
                myConnection.Open()
                Using scriptTransaction As VistaDBTransaction = myConnection.BeginTransaction
                    'Read in the commands stored in the stream
                    Using reader As New StreamReader(bestScriptStream)
                        Try
                            ' An empty resource runs nothing, commits nothing, writes no log entry
                            ' and raises no error.
                            If reader.Peek() <> -1 Then
                                commandsInStream = reader.ReadToEnd
                                Try
                                    Using myCommand As New VistaDBCommand(commandsInStream, myConnection)
                                        ' Enlisting the command ties the whole script to
                                        ' scriptTransaction, so a Rollback undoes it as one unit.
                                        myCommand.Transaction = scriptTransaction
                                        myCommand.CommandTimeout = 0
                                        myCommand.ExecuteNonQuery()
                                    End Using
                                    scriptTransaction.Commit()
                                    ' The system log entry is written only after the commit
                                    ' succeeds, and it names the site.
                                    SystemTransaction.InsertNew(Enums.SystemTransactionType.Created, Enums.ObjectType.Export, Nothing, Nothing, DateTime.MinValue, Nothing, Nothing, "Exported Best database for site: " & siteName, Nothing)
                                Catch ex As Exception
                                    ErrorManagement.LogError("Error executing Best scripts! Exception: " & ex.ToString)
                                    scriptTransaction.Rollback()
                                    scriptError = ex
                                End Try
                            End If
                        Catch ex As Exception
                            ErrorManagement.LogError("Error reading Best script commands! Exception: " & ex.ToString)
                            scriptTransaction.Rollback()
                            scriptError = ex
                        End Try
                    End Using
                End Using
            End Using
            If scriptError IsNot Nothing Then
                ' Export wraps this exception once more before it reaches its own caller.
                Throw New Exception("Error running Best script.", scriptError)
            End If
        End Sub
        ''' <summary>
        ''' Copies the tables of ds into the same-named tables of the file inside one transaction.
        ''' Aurora_Data is copied unconditionally, so ds must contain it; each of the other ten
        ''' tables is skipped when it is missing or empty. For each table, SELECT * fills a local
        ''' table with the file's schema and current rows, a command builder supplies an INSERT
        ''' enlisted in the transaction, the source rows are appended by position, and Update
        ''' inserts them. Any failure rolls back every table, is logged and is rethrown; otherwise
        ''' the method returns True.
        ''' </summary>
        Private Shared Function ExportBest(ds As DataSet) As Boolean
            Dim bSuccessful As Boolean = False
            ' These local tables take the file's schema through Fill; their names mirror the
            ' file's tables.
            Dim Aurora_Data As New DataTable("Aurora_Data")
            Dim Card_Format As New DataTable("Card_Format")
            Dim DST_Value As New DataTable("DST_Value")
            Dim Holiday As New DataTable("Holiday")
            Dim Panel As New DataTable("Panel")
            Dim Reader As New DataTable("Reader")
            Dim Reader_Format As New DataTable("Reader_Format")
            Dim TimeZone As New DataTable("TimeZone")
            Dim Reader_Mode As New DataTable("Reader_Mode")
            Dim User_Reader_Tz As New DataTable("User_Reader_Tz")
            Dim Users As New DataTable("Users")

            Using myConnection As VistaDBConnection = GetBestConnection()
                myConnection.Open()
                ' One transaction spans all eleven tables, so a failure in a late table also
                ' undoes the inserts into earlier ones.
                Dim myTransaction As VistaDBTransaction = myConnection.BeginTransaction
                Try
                    'Save Aurora_Data
                    Using myCommand As New VistaDBCommand("SELECT * FROM Aurora_Data", myConnection)
                        Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                            Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                ' The builder derives the INSERT from the SELECT's schema, and it
                                ' is enlisted in myTransaction so that it runs inside the pending
                                ' transaction.
                                myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                myDataAdapter.InsertCommand.Transaction = myTransaction
                                ' Rows already in the file come in as Unchanged and are not sent
                                ' back; only the rows added below are inserted.
                                myDataAdapter.Fill(Aurora_Data)

                                'Copy from ds to storeDataset
                                For Each row As DataRow In ds.Tables.Item("Aurora_Data").Rows
                                    ' ItemArray copies values by position, so the source columns
                                    ' must line up with the file's column order; an array longer
                                    ' than the column count makes Rows.Add throw.
                                    Aurora_Data.Rows.Add(row.ItemArray)
                                Next
                                ' Update sends one INSERT for each row in the Added state.
                                myDataAdapter.Update(Aurora_Data)
                            End Using
                        End Using
                    End Using

                    ' Item returns Nothing for a name the DataSet lacks, so absent tables, such as
                    ' DST_Value when there is no regional time zone, are skipped along with empty
                    ' ones.
                    If ds.Tables.Item("Card_Format") IsNot Nothing AndAlso ds.Tables.Item("Card_Format").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM Card_Format", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(Card_Format)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("Card_Format").Rows
                                        Card_Format.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(Card_Format)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("DST_Value") IsNot Nothing AndAlso ds.Tables.Item("DST_Value").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM DST_Value", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(DST_Value)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("DST_Value").Rows
                                        DST_Value.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(DST_Value)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("Holiday") IsNot Nothing AndAlso ds.Tables.Item("Holiday").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM Holiday", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(Holiday)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("Holiday").Rows
                                        Holiday.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(Holiday)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("Panel") IsNot Nothing AndAlso ds.Tables.Item("Panel").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM Panel", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(Panel)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("Panel").Rows
                                        Panel.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(Panel)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("Reader") IsNot Nothing AndAlso ds.Tables.Item("Reader").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM Reader", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(Reader)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("Reader").Rows
                                        Reader.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(Reader)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("Reader_Format") IsNot Nothing AndAlso ds.Tables.Item("Reader_Format").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM Reader_Format", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(Reader_Format)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("Reader_Format").Rows
                                        Reader_Format.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(Reader_Format)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("TimeZone") IsNot Nothing AndAlso ds.Tables.Item("TimeZone").Rows.Count > 0 Then
                        ' TimeZone is bracketed so the table name is read as an identifier.
                        Using myCommand As New VistaDBCommand("SELECT * FROM [TimeZone]", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(TimeZone)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("TimeZone").Rows
                                        TimeZone.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(TimeZone)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("Reader_Mode") IsNot Nothing AndAlso ds.Tables.Item("Reader_Mode").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM Reader_Mode", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(Reader_Mode)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("Reader_Mode").Rows
                                        Reader_Mode.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(Reader_Mode)
                                End Using
                            End Using
                        End Using
                    End If

                    ' Users is inserted before User_Reader_Tz.
                    If ds.Tables.Item("Users") IsNot Nothing AndAlso ds.Tables.Item("Users").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM Users", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(Users)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("Users").Rows
                                        Users.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(Users)
                                End Using
                            End Using
                        End Using
                    End If

                    If ds.Tables.Item("User_Reader_Tz") IsNot Nothing AndAlso ds.Tables.Item("User_Reader_Tz").Rows.Count > 0 Then
                        Using myCommand As New VistaDBCommand("SELECT * FROM User_Reader_Tz", myConnection)
                            Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                                Using myCB As New VistaDBCommandBuilder(myDataAdapter)
                                    myDataAdapter.InsertCommand = myCB.GetInsertCommand()
                                    myDataAdapter.InsertCommand.Transaction = myTransaction
                                    myDataAdapter.Fill(User_Reader_Tz)

                                    'Copy from ds to storeDataset
                                    For Each row As DataRow In ds.Tables.Item("User_Reader_Tz").Rows
                                        User_Reader_Tz.Rows.Add(row.ItemArray)
                                    Next
                                    myDataAdapter.Update(User_Reader_Tz)
                                End Using
                            End Using
                        End Using
                    End If

                    ' Committed once, after all tables are written.
                    myTransaction.Commit()
                    bSuccessful = True
                Catch ex As Exception
                    ' The rollback comes before logging and rethrowing, so this run's inserts are
                    ' undone by the time the exception reaches Export.
                    myTransaction.Rollback()
                    ErrorManagement.LogError(ex.ToString)
                    Throw ex
                End Try
            End Using

            Return bSuccessful
        End Function

        ''' <summary>
        ''' Points the shared fields at the file and reports whether its History table holds at
        ''' least one row; SingleRow asks the reader for no more than the first row.
        ''' </summary>
        Friend Shared Function HasHistory(exportFilePath As String, sitePrefix As String) As Boolean
            BestDatabaseLocation = exportFilePath
            SiteName = sitePrefix
            Dim historyFound As Boolean = False
            Using myConnection As VistaDBConnection = GetBestConnection()
                myConnection.Open()
                Using myCmd As New VistaDBCommand("SELECT * FROM History", myConnection)
                    Using rData As VistaDBDataReader = myCmd.ExecuteReader(CommandBehavior.SingleRow)
                        If rData.Read Then
                            historyFound = True
                        End If
                    End Using
                End Using
            End Using
            Return historyFound
        End Function

        ''' <summary>
        ''' Points the shared location and prefix at the file to import and checks that it is
        ''' importSite's export: Aurora_Data must hold the site's ID, this class's database version and
        ''' the hash of password with the stored salt. Each problem is added to validationErrors;
        ''' True when there is none. Opening fails if the file was created with a different prefix.
        ''' </summary>
        Friend Shared Function CheckImport(importSite As Global.Valvivio.Site, importFilePath As String, sitePrefix As String, password As String, validationErrors As List(Of ValvivioValidationError)) As Boolean
            ' The shared fields set here stay in effect for the Import and DeleteHistory calls
            ' that follow.
            BestDatabaseLocation = importFilePath
            SiteName = sitePrefix
            Dim auroraData As New DataTable("Aurora_Data")
            Using myConnection As VistaDBConnection = GetBestConnection()
                myConnection.Open()
                Using myCommand As New VistaDBCommand("SELECT * FROM Aurora_Data", myConnection)
                    Using myDataAdapter As New VistaDBDataAdapter(myCommand)
                        myDataAdapter.Fill(auroraData)
                    End Using
                End Using
            End Using
            ' Only errors added by this call decide the result, since the list may already hold
            ' entries. Example: a list with 2 entries that gains 1 here ends at 3, which differs
            ' from 2, so the method returns False.
            Dim errorCount As Integer = validationErrors.Count
            ' A file whose Aurora_Data is empty gets one UnsupportedFileFormat error and skips the
            ' other checks.
            If auroraData.Rows.Count = 0 Then
                validationErrors.Add(New ValvivioValidationError(importSite, {"Aurora_Data"}, Utils.GetResource("UnsupportedFileFormat")))
            Else
                Dim versionRow As DataRow = auroraData.Rows(0)
                ' Guid.Equals(Object) is true only for a boxed Guid of equal value, so a null or
                ' differently typed Site_ID is also reported as BestImportOtherSite.
                If Not importSite.ID.Equals(versionRow("Site_ID")) Then
                    validationErrors.Add(New ValvivioValidationError(importSite, {"Site_ID"}, Utils.GetResource("BestImportOtherSite")))
                End If
                ' CInt throws on a null Database_Version rather than adding an error.
                If Not CInt(versionRow("Database_Version")) = BestDatabaseVersion Then
                    validationErrors.Add(New ValvivioValidationError(importSite, {"Database_Version"}, Utils.GetResource("DatabaseVersionIncorrect")))
                End If
                ' Convert.ToString turns a database null into an empty string, so missing hash or
                ' salt values are compared as empty strings instead of throwing; only the first
                ' Aurora_Data row is examined.
                If Not String.Equals(Convert.ToString(versionRow("Password")), Crypto.HashPassword(password, Convert.ToString(versionRow("Salt")))) Then
                    validationErrors.Add(New ValvivioValidationError(importSite, {"Password"}, Utils.GetResource("BestImportPasswordIncorrect")))
                End If
            End If
            Return validationErrors.Count = errorCount
        End Function

        ''' <summary>
        ''' Takes in the history of the file CheckImport pointed at: the file's History rows are
        ''' counted and the import is recorded in the system log for importSite, as Export records
        ''' its file. The lock history has no table of its own in the database.
        ''' </summary>
        Friend Shared Function Import(importSite As Global.Valvivio.Site) As Boolean
            ' Reads the file that CheckImport last named through the shared fields.
            Dim historyCount As Integer = 0
            Using myConnection As VistaDBConnection = GetBestConnection()
                myConnection.Open()
                Using myCmd As New VistaDBCommand("SELECT COUNT(*) FROM History", myConnection)
                    ' ExecuteScalar returns the single value that COUNT produces.
                    historyCount = Convert.ToInt32(myCmd.ExecuteScalar())
                End Using
            End Using
            ' Recorded as an Updated Export transaction tied to the site's ID; the method returns
            ' True whenever no exception is thrown.
            SystemTransaction.InsertNew(Enums.SystemTransactionType.Updated, Enums.ObjectType.Export, Nothing, importSite.ID, DateTime.MinValue, Nothing, Nothing, $"Imported Best database for site: {importSite.Name} ({historyCount} history records)", Nothing)
            Return True
        End Function

        ''' <summary>
        ''' Empties the History table of the file CheckImport pointed at, so the file no longer
        ''' blocks a new export to it (HasHistory).
        ''' </summary>
        Friend Shared Sub DeleteHistory()
            ' Runs as a single statement with no explicit transaction, against whichever file the
            ' shared fields name at the time of the call, including one named later by Export or
            ' HasHistory.
            Using myConnection As VistaDBConnection = GetBestConnection()
                myConnection.Open()
                Using myCmd As New VistaDBCommand("DELETE FROM History", myConnection)
                    myCmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Namespace
