' Runs report queries against lockdown devices and credential number history, and works out which
' guest credential numbers a door can still hand out. Each function opens its own connection
' through Common, adds parameters to each command, fills DataTables or a DataSet, and returns
' Nothing when the connection cannot be opened. For guest credentials,
' BestAvailableGuestCredentials loads the existing credentials and the card formats for a door. It
' then passes both tables, with its still-open connection, to GetAvailableBestCredentials. That
' function builds candidate numbers with ConstructCardNumber and checks each resulting hex value
' against the Credential table.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Partial Class CreateReport

	''' <summary>
	''' Fills one DataSet with four tables named Site, Panel, EPlexDoor and Schedule, each holding
	''' the LockdownDevice rows of one DeviceType for the given lockdown. Callers read each result
	''' by these table names, so renaming one breaks the lookup.
	''' </summary>
	Friend Shared Function EnhancedLockdown(ByVal id As Guid) As DataSet

		' DeviceType 0 rows are joined only to Site through LockdownDevice.Site_ID, so the device
		' itself is a site.
		Const getSites As String = "SELECT [Site].Name " &
				"FROM LockdownDevice " &
				"JOIN [Site] ON LockdownDevice.Site_ID = [Site].ID " &
				"WHERE LockdownDevice.DeviceType = 0 " &
				"AND LockdownDevice.Lockdown_ID = @ID " &
				"ORDER BY [Site].Name"

		' Unlike the other three queries, the site here comes from Panel.Site_ID rather than
		' LockdownDevice.Site_ID.
		Const getPanels As String = "SELECT Panel.Name, Panel.Type, [Site].Name as SiteName " &
				"FROM LockdownDevice " &
				"JOIN Panel ON LockdownDevice.Device_ID = Panel.ID " &
				"JOIN [Site] ON Panel.Site_ID = [Site].ID " &
				"WHERE LockdownDevice.DeviceType = 1 " &
				"AND LockdownDevice.Lockdown_ID = @ID " &
				"ORDER BY [Site].Name, Panel.Name"

		' These are inner joins, so a door without a matching DoorGroup row is left out of the
		' report.
		Const getDoors As String = "SELECT EPlexDoor.Number, EPlexDoor.Name, DoorGroup.Name AS DoorGroupName, [Site].Name as SiteName " &
			"FROM LockdownDevice " &
			"JOIN EPlexDoor ON LockdownDevice.Device_ID = EPlexDoor.ID " &
			"JOIN DoorGroup ON EPlexDoor.DoorGroup_ID = DoorGroup.ID " &
			"JOIN [Site] ON LockdownDevice.Site_ID = [Site].ID " &
			"WHERE LockdownDevice.DeviceType = 2 " &
			"AND LockdownDevice.Lockdown_ID = @ID " &
			"ORDER BY [Site].Name, DoorGroup.Name, EPlexDoor.Number"

		' Sorting on ToggleOn first keeps the rows with the same toggle state together, with site
		' and name order inside each group.
		Const getTimezones As String = "SELECT Timezone.Name, LockdownDevice.ToggleOn, [Site].Name as SiteName " &
				"FROM LockdownDevice " &
				"JOIN Timezone ON LockdownDevice.Device_ID = Timezone.ID " &
				"JOIN [Site] ON LockdownDevice.Site_ID = [Site].ID " &
				"WHERE LockdownDevice.DeviceType = 3 " &
				"AND LockdownDevice.Lockdown_ID = @ID " &
				"ORDER BY LockdownDevice.ToggleOn, [Site].Name, TimeZone.Name"

		Dim dSet As New DataSet

		' All four queries run in sequence on this one connection, which is opened once.
		Using dbConnection As DbConnection = Common.GetNewConnection
			If Common.OpenConnection(dbConnection) Then

				Using dbCommand As DbCommand = Common.GetNewCommand(getSites, dbConnection)
					' Parameters belong to a command, so each of the four commands gets its own
					' @ID parameter with the same value.
					dbCommand.Parameters.Add(Common.CreateParameterCheckValue("@ID", DbDataType.UniqueIdentifier, id))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(dSet, "Site")
					End Using
				End Using

				Using dbCommand As DbCommand = Common.GetNewCommand(getPanels, dbConnection)
					dbCommand.Parameters.Add(Common.CreateParameterCheckValue("@ID", DbDataType.UniqueIdentifier, id))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(dSet, "Panel")
					End Using
				End Using

				Using dbCommand As DbCommand = Common.GetNewCommand(getDoors, dbConnection)
					dbCommand.Parameters.Add(Common.CreateParameterCheckValue("@ID", DbDataType.UniqueIdentifier, id))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(dSet, "EPlexDoor")
					End Using
				End Using

				Using dbCommand As DbCommand = Common.GetNewCommand(getTimezones, dbConnection)
					dbCommand.Parameters.Add(Common.CreateParameterCheckValue("@ID", DbDataType.UniqueIdentifier, id))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						' The timezone rows go into a table called Schedule, not Timezone.
						dbDa.Fill(dSet, "Schedule")
					End Using
				End Using

			Else
				' Returning from inside the Using block still disposes the connection.
				Return Nothing
			End If
		End Using

		Return dSet

	End Function

	''' <summary>
	''' Lists the distinct BestNumber values used at one site. Any bestNumber of -1 or lower means
	''' no number filter. Otherwise the filter matches on substrings, so 12 also matches 112 or
	''' 1203.
	''' </summary>
	Friend Shared Function GetBestNumberBySite(ByVal siteID As Guid, ByVal bestNumber As Integer) As DataTable
		Dim dataTable As New DataTable()
		Using dbConnection As DbConnection = Common.GetNewConnection
			If Common.OpenConnection(dbConnection) Then
				' The command is created without text because the SQL gets an optional clause that
				' must come before ORDER BY. The text is assigned only after it is complete.
				Using dbCommand As DbCommand = Common.GetNewCommand
					Dim getRecord As String = "SELECT DISTINCT BestNumber, [Site].ID, [Site].Name " &
							"FROM BestCredentialHistory " &
						"JOIN [Site] ON BestCredentialHistory.Site_ID = [Site].ID " &
						"WHERE BestCredentialHistory.Site_ID = @Site_ID "

					' Zero counts as a real filter value here; only negative values skip the
					' filter.
					If bestNumber > -1 Then
						getRecord &= "AND BestNumber LIKE @BestNumber "
						dbCommand.Parameters.Add(Common.CreateParameterWithValue("@BestNumber", DbDataType.NVarChar, 50, String.Format("%{0}%", bestNumber)))
					End If

					getRecord &= "ORDER BY BestNumber, [Site].Name"

					dbCommand.Connection = dbConnection
					dbCommand.CommandText = getRecord
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
					' In the BestNumber lookups the report timeout is given to the data adapter;
					' the other report functions pass it to GetNewCommand.
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, ReportTimeout)
						dbDa.Fill(dataTable)
					End Using
				End Using
			Else
				Return Nothing
			End If
		End Using
		Return dataTable
	End Function

	''' <summary>
	''' Works like GetBestNumberBySite, but the sites come from the ValvivioPrincipalWorkingSites
	''' rows for the session. A site is only included when it has history and is listed for that
	''' session.
	''' </summary>
	Friend Shared Function GetBestNumberBySession(ByVal sessionID As Guid, ByVal bestNumber As Integer) As DataTable
		Dim dataTable As New DataTable()
		Using dbConnection As DbConnection = Common.GetNewConnection
			If Common.OpenConnection(dbConnection) Then
				Using dbCommand As DbCommand = Common.GetNewCommand
					Dim getRecord As String = "SELECT DISTINCT BestNumber, [Site].ID, [Site].Name " &
							"FROM BestCredentialHistory " &
						"JOIN ValvivioPrincipalWorkingSites ON BestCredentialHistory.Site_ID = ValvivioPrincipalWorkingSites.Site_ID " &
						"JOIN [Site] ON BestCredentialHistory.Site_ID = [Site].ID " &
						"WHERE ValvivioPrincipalWorkingSites.Session_ID = @Session_ID "

					If bestNumber > -1 Then
						getRecord &= "AND BestNumber LIKE @BestNumber "
						dbCommand.Parameters.Add(Common.CreateParameterWithValue("@BestNumber", DbDataType.NVarChar, 50, String.Format("%{0}%", bestNumber)))
					End If

					getRecord &= "ORDER BY BestNumber, [Site].Name"
					dbCommand.Connection = dbConnection
					dbCommand.CommandText = getRecord
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, ReportTimeout)
						dbDa.Fill(dataTable)
					End Using
				End Using
			Else
				Return Nothing
			End If
		End Using
		Return dataTable
	End Function

	''' <summary>
	''' Returns every assignment of one BestNumber at one site, newest first. The Assigned and
	''' Removed times are shifted by a minute offset and each row carries a PersonName column.
	''' </summary>
	Friend Shared Function BestCredentialHistory(ByVal bestNumber As Integer, ByVal siteID As Guid, ByVal printMiddleName As Boolean) As DataTable
		Dim dataTable As New DataTable()

		Dim currentDateTime As Date = Now()
		' The offset is the difference in whole minutes between Now and the value
		' Utils.ConvertDateToUTCDate returns for it. For example, a difference of -5 hours gives
		' -300. That single value, taken at call time, is applied to every row.
		Dim utcOffset As Integer = CInt((currentDateTime - Utils.ConvertDateToUTCDate(currentDateTime)).TotalMinutes)

		' GetPersonName supplies an SQL expression that is inserted into the query text, not
		' passed as a parameter. The middle-name flag decides which expression is used.
		Dim getRecord As String = String.Format("SELECT BestCredentialHistory.BestNumber, [Credential].Number, BestCredentialHistory.IssueCode, Person.Surname, Person.GivenName, Person.MiddleName, " &
				"{0} AS PersonName, " &
				"[Site].Name, Person.IsActive AS PersonActive, [Credential].IsActive AS CredentialActive, " &
				"DATEADD(Minute, @utcMinutes, BestCredentialHistory.Assigned) AS Assigned, " &
				"DATEADD(Minute, @utcMinutes, BestCredentialHistory.Removed) AS Removed " &
				"FROM BestCredentialHistory " &
				"JOIN Person ON BestCredentialHistory.Person_ID = Person.ID " &
				"JOIN [Credential] ON BestCredentialHistory.Credential_ID = [Credential].ID " &
				"JOIN [Site] ON BestCredentialHistory.Site_ID = [Site].ID " &
				"WHERE BestCredentialHistory.BestNumber = @BestNumber " &
				"AND BestCredentialHistory.Site_ID = @SiteID " &
				"ORDER BY BestCredentialHistory.Assigned DESC", GetPersonName(printMiddleName))

		Using dbConnection As DbConnection = Common.GetNewConnection
			If Common.OpenConnection(dbConnection) Then
				Using dbCommand As DbCommand = Common.GetNewCommand(getRecord, dbConnection, ReportTimeout)
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@utcMinutes", DbDataType.Int, utcOffset))
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@BestNumber", DbDataType.Int, bestNumber))
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, siteID))

					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(dataTable)
					End Using
				End Using
			Else
				Return Nothing
			End If
		End Using

		Return dataTable
	End Function

	''' <summary>
	''' Lists the guest card ranges of G-series doors at a site, excluding deleted doors and groups,
	''' common doors and doors with guest operation off. EndCardNumber is inclusive: FirstCardNumber
	''' 1000 with GuestCardRange 50 gives 1049.
	''' </summary>
	Friend Shared Function GetBestAvailableGuestRanges(ByVal siteID As Guid) As DataTable
		Dim dataTable As New DataTable()
		Const getRecord As String = "SELECT " &
				"FirstCardNumber, " &
				"FirstCardNumber + GuestCardRange - 1 AS EndCardNumber, " &
				"GuestCardRange " &
				"FROM BestDoor " &
				"JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID " &
				"WHERE BestDoorGroup.Site_ID = @SiteID " &
				"AND BestDoorGroup.Deleted = 0 " &
				"AND BestDoorGroup.DoorGroupType = @DoorGroupType " &
				"AND BestDoor.Deleted = 0 " &
				"AND BestDoor.EnableGuestOperation = 1 " &
				"AND BestDoor.IsCommon = 0 " &
				"ORDER BY BestDoor.FirstCardNumber"
		Using dbConnection As DbConnection = Common.GetNewConnection
			If Common.OpenConnection(dbConnection) Then
				Using dbCommand As DbCommand = Common.GetNewCommand(getRecord, dbConnection, ReportTimeout)
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@DoorGroupType", DbDataType.Int, DoorGroupType.BestDoorGroupGSeries))
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, siteID))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(dataTable)
					End Using
				End Using
			Else
				Return Nothing
			End If
		End Using
		Return dataTable
	End Function

	''' <summary>
	''' Uses the same filters and range arithmetic as GetBestAvailableGuestRanges, but also returns
	''' the door and door group names for each range.
	''' </summary>
	Friend Shared Function GetBestUsedGuestRanges(ByVal siteID As Guid) As DataTable
		Dim dataTable As New DataTable()
		Const getRecord As String = "SELECT " &
				"BestDoor.Name AS BestDoor, " &
				"BestDoorGroup.Name AS BestDoorGroup, " &
				"FirstCardNumber, " &
				"FirstCardNumber + GuestCardRange - 1 AS EndCardNumber, " &
				"GuestCardRange " &
				"FROM BestDoor " &
				"JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID " &
				"WHERE BestDoorGroup.Site_ID = @SiteID " &
				"AND BestDoorGroup.Deleted = 0 " &
				"AND BestDoorGroup.DoorGroupType = @DoorGroupType " &
				"AND BestDoor.Deleted = 0 " &
				"AND BestDoor.EnableGuestOperation = 1 " &
				"AND BestDoor.IsCommon = 0 " &
				"ORDER BY BestDoor.FirstCardNumber"
		Using dbConnection As DbConnection = Common.GetNewConnection
			If Common.OpenConnection(dbConnection) Then
				Using dbCommand As DbCommand = Common.GetNewCommand(getRecord, dbConnection, ReportTimeout)
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@DoorGroupType", DbDataType.Int, DoorGroupType.BestDoorGroupGSeries))
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, siteID))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(dataTable)
					End Using
				End Using
			Else
				Return Nothing
			End If
		End Using
		Return dataTable
	End Function

	''' <summary>
	''' Returns the guest credential numbers that a door can issue: existing credentials in its
	''' range that have expired, plus newly constructed numbers nobody holds. Returns Nothing if the
	''' connection fails.
	''' </summary>
	Public Shared Function BestAvailableGuestCredentials(ByVal bestDoorID As Guid) As DataTable

		Dim existingDataTable As New DataTable()
		Dim cardFormatDataTable As New DataTable()

		' Finds non-deleted credentials whose card format is linked to the door's group with
		' CardFormatFlags 4. Each credential must also have site settings at the group's site and
		' a BestNumber inside the door's inclusive guest range.
		Const getBestCredentials As String = "SELECT [Credential].Number, [Credential].BestNumber, ValidTo, CardFormat.Name " &
			"FROM BestDoor " &
			"JOIN BestDoorGroup				ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID " &
			"JOIN BestDoorGroupCardFormats	ON BestDoorGroup.ID = BestDoorGroupCardFormats.BestDoorGroup_ID	" &
			"JOIN CardFormat				ON BestDoorGroupCardFormats.CardFormat_ID = CardFormat.ID " &
			"JOIN [Credential]				ON BestDoorGroupCardFormats.CardFormat_ID = [Credential].CardFormat_ID " &
			"JOIN CredentialSettingsBySite  ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
			"WHERE BestDoor.ID = @BestDoorID " &
			"AND CardFormat.CardFormatFlags = 4 " &
			"AND CredentialSettingsBySite.Site_ID = BestDoorGroup.Site_ID " &
			"AND [Credential].Deleted = 0 " &
			"AND [Credential].BestNumber BETWEEN BestDoor.FirstCardNumber AND BestDoor.FirstCardNumber + BestDoor.GuestCardRange - 1 " &
			"ORDER BY [Credential].BestNumber"

		' Returns one row per matching card format, and each row repeats the same door range.
		' GetAvailableBestCredentials reads FacilityCode, FacilityCodeLength, CardNumberLength and
		' Name from the CardFormat columns.
		Const getCardFormats As String = "SELECT FirstCardNumber, FirstCardNumber + GuestCardRange - 1 AS EndCardNumber, CardFormat.* " &
			"FROM BestDoor " &
			"JOIN BestDoorGroup				ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID " &
			"JOIN BestDoorGroupCardFormats	ON BestDoorGroup.ID = BestDoorGroupCardFormats.BestDoorGroup_ID	" &
			"JOIN CardFormat				ON BestDoorGroupCardFormats.CardFormat_ID = CardFormat.ID " &
			"WHERE BestDoor.ID = @BestDoorID " &
			"AND CardFormat.CardFormatFlags = 4"

		Using dbConnection As DbConnection = Common.GetNewConnection
			If Common.OpenConnection(dbConnection) Then
				Using dbCommand As DbCommand = Common.GetNewCommand(getBestCredentials, dbConnection, ReportTimeout)
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@BestDoorID", DbDataType.UniqueIdentifier, bestDoorID))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(existingDataTable)
					End Using
				End Using

				Using dbCommand As DbCommand = Common.GetNewCommand(getCardFormats, dbConnection, ReportTimeout)
					dbCommand.Parameters.Add(Common.CreateParameterWithValue("@BestDoorID", DbDataType.UniqueIdentifier, bestDoorID))
					Using dbDa As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
						dbDa.Fill(cardFormatDataTable)
					End Using
				End Using

				' This call stays inside the open-connection branch because
				' GetAvailableBestCredentials runs its hash checks on this same connection.
				Return GetAvailableBestCredentials(existingDataTable, cardFormatDataTable, dbConnection)
			Else
				Return Nothing
			End If
		End Using
	End Function

	''' <summary>
	''' Builds the result in two passes. First it copies existing credentials whose ValidTo has
	''' passed. Then, for each card format, it adds a constructed number for every BestNumber in the
	''' range that no existing credential uses and whose hex value no non-deleted credential has.
	''' Constructed rows leave ValidTo empty.
	''' </summary>
	Private Shared Function GetAvailableBestCredentials(ByVal existingDataTable As DataTable, ByVal cardFormatDataTable As DataTable, ByVal connection As DbConnection) As DataTable

		Dim dataRow As DataRow
		Dim dataTable As New DataTable()
		dataTable.Columns.Add(New DataColumn("Number", GetType(String)))
		dataTable.Columns.Add(New DataColumn("BestNumber", GetType(Integer)))
		dataTable.Columns.Add(New DataColumn("ValidTo", GetType(Date)))
		dataTable.Columns.Add(New DataColumn("CardFormat", GetType(String)))

		Dim currentTime As Date = Now() 'current local time

		For Each row As DataRow In existingDataTable.Rows
			' A credential counts as reusable only if its ValidTo is earlier than the current
			' local time; credentials that are still valid are skipped.
			If Date.Compare(row("ValidTo"), currentTime) < 0 Then 'expired credential
				dataRow = dataTable.NewRow
				dataRow("Number") = row("Number")
				dataRow("BestNumber") = row("BestNumber")
				dataRow("ValidTo") = row("ValidTo")
				dataRow("CardFormat") = row("Name")
				dataTable.Rows.Add(dataRow)
			End If
		Next

		Dim unusedBestNumbers As New List(Of Integer)

		' The range is read from the first card format row because every row repeats the same door
		' range. With no rows, both ends become 0 and the later loop has nothing to add.
		Dim firstCardNumber As Integer = CType(cardFormatDataTable.Rows.Cast(Of Object).Select(Function(row) row("FirstCardNumber")).FirstOrDefault, Integer)

		Dim endCardNumber As Integer = CType(cardFormatDataTable.Rows.Cast(Of Object).Select(Function(row) row("EndCardNumber")).FirstOrDefault, Integer)

		' Each number is added and then removed again if any existing credential, expired or not,
		' has that BestNumber. For example, range 1000–1003 with an existing 1001 leaves 1000,
		' 1002 and 1003.
		For i As Integer = firstCardNumber To endCardNumber
			unusedBestNumbers.Add(i)
			For Each row As DataRow In existingDataTable.Rows
				If row("BestNumber") = i Then
					unusedBestNumbers.Remove(i)
					Exit For
				End If
			Next
		Next


		' A candidate is rejected if its hex value matches either the HexNumber or the
		' EPlexHexNumber of any non-deleted credential.
		Const checkHash As String = "SELECT * FROM [Credential] WHERE Deleted = 0 AND (HexNumber = @HexNumber OR EPlexHexNumber = @HexNumber)"

		' Every unused number is tried for each card format, so the same BestNumber can appear
		' once per format, each with that format's card number.
		For Each guestRange In cardFormatDataTable.Rows

			Dim facilityCode As Integer = guestRange("FacilityCode")
			Dim facilityCodeLength As Integer = guestRange("FacilityCodeLength")
			Dim cardNumberLength As Integer = guestRange("CardNumberLength")

			For Each bestNumber As Integer In unusedBestNumbers
				Dim cardNumber As String = String.Empty
				' cardNumber is passed ByRef and comes back holding the display form, while the
				' return value is the 16-character hex used for the lookup.
				Dim hexNumber As String = ConstructCardNumber(cardNumber, CStr(facilityCode), CStr(bestNumber), facilityCodeLength, cardNumberLength)

				' One query runs per candidate per format. Each reader is disposed before the next
				' command runs on the shared connection.
				Using dbcommand As DbCommand = Common.GetNewCommand(checkHash, connection)
					dbcommand.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, hexNumber))
					Using reader As DbDataReader = dbcommand.ExecuteReader
						' No matching rows means the constructed hex is not in use, so the
						' candidate is added.
						If reader.HasRows = False Then
							dataRow = dataTable.NewRow
							dataRow("Number") = cardNumber
							dataRow("BestNumber") = bestNumber
							dataRow("CardFormat") = guestRange("Name")
							dataTable.Rows.Add(dataRow)
						End If
					End Using
				End Using
			Next
		Next

		Return dataTable

	End Function

	''' <summary>
	''' With facilityCode "12" of length 3 and cardNumber "1005" of length 5, the constructed
	''' credential is ".012-01005". The hex parts are "00C" and "003ED", so the return value is
	''' "0000000000C003ED".
	''' </summary>
	Friend Shared Function ConstructCardNumber(ByRef constructedCredential As String,
												ByVal facilityCode As String,
												ByVal cardNumber As String,
												ByVal facilityCodeLength As Integer,
												ByVal cardNumberLength As Integer) As String

		'Description:	Returns the hex number of the constructed credential based on the facility code and card number information 
		'				passed to the method. The constructed credential (passed to the method) will be loaded 
		'				with the constructed credential information.
		'Assumptions:	Decimal numbers only.

		Dim hexNumber As String = String.Empty

		' When the facility code length is zero or less, the facility part is omitted. Card "7"
		' with length 4 gives ".0007" and returns "0000000000000007".
		If facilityCodeLength > 0 Then

			Dim paddedFacilityCode As String = facilityCode.PadLeft(facilityCodeLength, "0"c)
			constructedCredential = String.Format(".{0}-{1}", paddedFacilityCode, cardNumber.PadLeft(cardNumberLength, "0"c))
			' Hex turns each decimal string into its numeric value first. The hex digits are then
			' padded to the decimal field lengths, and PadLeft never shortens a value that is
			' already longer.
			hexNumber = Hex(facilityCode).PadLeft(facilityCodeLength, "0"c) & Hex(cardNumber).PadLeft(cardNumberLength, "0"c)

		Else

			constructedCredential = "." & cardNumber.PadLeft(cardNumberLength, "0"c)
			hexNumber = Hex(cardNumber).PadLeft(cardNumberLength, "0"c)

		End If

		'pad the hex number out to 16 characters

		Return hexNumber.PadLeft(16, "0"c)

	End Function
End Class
End Namespace
