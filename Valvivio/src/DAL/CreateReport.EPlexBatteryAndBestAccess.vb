' Builds parameterized SQL for two report families and returns the results as DataTables or
' DataSets: wireless EPlex doors, their battery status and their gateways and routers; and Best
' doors, readers and the people and credentials that can use those doors. Every method follows one
' path: define the result table or set, compose the SQL text, open a connection through
' GetNewConnection and OpenConnection, add the parameters, fill through a data adapter, and let
' Using blocks dispose the adapter, command and connection. If the connection cannot be opened,
' the method returns Nothing rather than an empty result. Lists of IDs become numbered or
' GUID-based placeholders, so each value is still passed as a parameter. Apart from the shared
' helpers and, in GatewayInformation, the thread's current principal, the methods share no state
' and may be called in any order.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Partial Friend Class CreateReport


    'Begin EPlex Door Battery Report*********************************************************
#Region "EPlex Door Battery Report"


    ''' <summary>
    ''' Returns the site's wireless, non-deleted EPlex doors that have a gateway, sorted by door
    ''' group name and then door name. The result is empty when no door qualifies and Nothing when
    ''' the connection cannot be opened.
    ''' </summary>
    Friend Shared Function GetEPlexLiveDoors(ByVal siteID As Guid) As DataTable

        ' The schema is defined before the fill, so Fill matches result columns to these names and
        ' keeps the declared types.
        Dim dt As New DataTable("EPlexLiveDoors")

        With dt
            .Columns.Add("ID", GetType(Guid))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("LockModel", GetType(Integer))
            .Columns.Add("IsWireless", GetType(Boolean))
            .Columns.Add("GatewayName", GetType(String))
            .Columns.Add("DoorGroupName", GetType(String))
            ' Because ID is the primary key, Fill updates any row whose ID is already in the table
            ' instead of adding a second row with that ID.
            .PrimaryKey = {.Columns(0)}
        End With

        ' The inner joins leave out any door whose gateway or door group row is missing.
        ' WITH(NOLOCK) reads without shared locks, so uncommitted rows can appear in the report.
        Dim sql As String = "SELECT EPlexDoor.ID, " &
                            "EPlexDoor.Name, " &
                            "EPlexDoor.LockModel, " &
                            "EPlexDoor.IsWireless, " &
                            "Gateway.Name AS GatewayName, " &
                            "DoorGroup.Name AS DoorGroupName " &
                            "FROM EPlexDoor WITH(NOLOCK) " &
                            "INNER JOIN Gateway WITH(NOLOCK) ON Gateway.ID = EPlexDoor.Gateway_ID " &
                            "INNER JOIN DoorGroup WITH(NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " &
                            "WHERE DoorGroup.Site_ID = @Site_ID " &
                            "AND EPlexDoor.Deleted = 0 " &
                            "AND EPlexDoor.IsWireless = 1 " &
                            "AND Gateway_ID IS NOT NULL " &
                            "ORDER BY DoorGroup.Name, EPlexDoor.Name "

        Using connection As DbConnection = GetNewConnection(True)

            ' Callers must test for Nothing here, because it differs from a successful query that
            ' returns no rows.
            If Not OpenConnection(connection) Then Return Nothing

            Using command As DbCommand = GetNewCommand(sql, connection)

                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                    ' This fill uses the adapter's default timeout; most other methods here pass
                    ' ReportTimeout.
                    adapter.Fill(dt)
                End Using

            End Using

        End Using

        Return dt

    End Function

    ''' <summary>
    ''' Returns battery status and voltage for the site's wireless doors. When allDoors is True, the
    ''' result holds every qualifying door and the ID list is left out of the SQL. When it is False,
    ''' only the doors in doorIDs are returned. doorIDs is projected in both cases, so it must not
    ''' be Nothing.
    ''' </summary>
    Friend Shared Function EPlexBatteryLevel(ByVal siteID As Guid, ByVal doorIDs As List(Of Guid), ByVal allDoors As Boolean) As DataTable

        ' No schema is declared, so the columns and their types come from the query's result set.
        Dim dt As New DataTable("LockInfo")

        ' Placeholder names come from list positions, so arr(I) always pairs with doorIDs(I) in
        ' the loop below. For example, three IDs give @DoorID0,@DoorID1,@DoorID2.
        Dim arr() As String = doorIDs.Select(Function(s As Guid, i As Integer) "@DoorID" & i.ToString).ToArray
        Dim paramList As String = String.Join(",", arr)

        Dim andClause As String = String.Empty
        If allDoors = False Then
            ' With those three IDs, the clause becomes "AND EPlexDoor.ID IN
            ' (@DoorID0,@DoorID1,@DoorID2) ".
            andClause = String.Format("AND EPlexDoor.ID IN ({0}) ", paramList)
        End If

        ' The inner join on DeviceStatus leaves out doors that have no status row. Sorting by
        ' BatteryStatus in descending order puts the highest status values first, and names break
        ' ties. The site and door group columns let the report group rows.
        Dim sql As String = String.Format("SELECT EPlexDoor.Name, " &
                             "EPlexDoor.LockModel, " &
                             "DeviceStatus.BatteryStatus, " &
                             "DeviceStatus.BatteryVoltage, " &
                             "DoorGroup.ID AS DG_ID, " &
                             "DoorGroup.Name AS DGName, " &
                             "EPlexDoor.BatteriesLastChanged, " &
                             "Site.ID AS Site_ID, " &
                             "Site.Name AS SiteName " &
                             "FROM EPlexDoor WITH(NOLOCK) " &
                             "INNER JOIN DeviceStatus WITH(NOLOCK) ON DeviceStatus.Device_ID = EPlexDoor.ID " &
                             "INNER JOIN DoorGroup WITH(NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " &
                             "INNER JOIN Site WITH(NOLOCK) ON Site.ID = DoorGroup.Site_ID " &
                             "WHERE DoorGroup.Site_ID = @Site_ID " &
                             "AND EPlexDoor.Deleted = 0 " &
                             "AND EPlexDoor.IsWireless = 1 " &
                             "AND Gateway_ID IS NOT NULL {0} " &
                             "ORDER BY DeviceStatus.BatteryStatus DESC, EPlexDoor.Name ", andClause)

        Using connection As DbConnection = GetNewConnection(True)

            If Not OpenConnection(connection) Then Return Nothing

            Using command As DbCommand = GetNewCommand(sql, connection)

                command.Parameters.Add(CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                ' Parameters are added only when the IN clause is present, so the command never
                ' carries door placeholders that the SQL does not contain.
                If allDoors = False Then
                    For I As Integer = 0 To arr.Length - 1
                        command.Parameters.Add(CreateParameterCheckValue(arr(I), DbDataType.UniqueIdentifier, doorIDs(I)))
                    Next
                End If

                ' ReportTimeout is passed here, so this query can run longer than the default
                ' command timeout allows.
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    adapter.Fill(dt)
                End Using

            End Using

        End Using

        Return dt

    End Function

    ''' <summary>
    ''' Returns Nothing when there is no ValvivioPrincipal or the connection cannot be opened.
    ''' </summary>
    Friend Shared Function GatewayInformation(ByVal GatewayIDs As List(Of Guid)) As DataSet

        ' The EPlexDoor query below is scoped by the current principal's ID and session. Without a
        ' ValvivioPrincipal on the thread, the method returns Nothing before opening a connection.
        Dim principal As Global.Valvivio.ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
        If principal Is Nothing Then Return Nothing

        ' The DataSet gets three tables in this order: Gateway, Router and EPlexDoor. All three
        ' are filled on one open connection.
        Dim ds As New DataSet

        Dim sql As String

        Using connection As DbConnection = GetNewConnection(True)
            If Not OpenConnection(connection) Then Return Nothing
            ' Each placeholder is the GUID's hex digits without dashes. For example,
            ' 1b4e28ba-2fa1-11d2-883f-0016d3cca427 becomes @1b4e28ba2fa111d2883f0016d3cca427. An
            ' empty list gives an empty string.
            Dim paramList As String = String.Join(",", (From ID As Guid In GatewayIDs Select "@" & ID.ToString.Replace("-", "")).ToArray)
            ' When GatewayIDs is empty, no filter is added and every gateway is returned. The same
            ' clause is reused in the Router subquery below.
            If Not String.IsNullOrWhiteSpace(paramList) Then paramList = $"AND Gateway.ID IN ({paramList}) "

            'Add and fill DataTable: Gateway
            sql = $"SELECT * " &
                    "FROM Gateway WITH(NOLOCK) " &
                    "INNER JOIN DeviceStatus WITH(NOLOCK) ON DeviceStatus.Device_ID = Gateway.ID " &
                    $"WHERE Gateway.IsGateway = 1 {paramList} " &
                    "ORDER BY Gateway.Name"
            ' Gateway rows need IsGateway = 1 and a matching DeviceStatus row.
            Using command As DbCommand = GetNewCommand(sql, connection)
                For Each ID As Guid In GatewayIDs
                    ' Each placeholder in the IN clause gets its own parameter, with a size of 16,
                    ' the byte length of a GUID.
                    command.Parameters.Add(CreateParameterCheckValue($"@{ID.ToString.Replace("-", "")}", DbDataType.UniqueIdentifier, 16, ID))
                Next
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    ' Filling by name creates a DataTable called Gateway inside ds.
                    adapter.Fill(ds, "Gateway")
                End Using
            End Using

            'Add and fill DataTable: Router
            sql = "SELECT Gateway.*," &
                    " DeviceStatus.LastPolled," &
                    " CASE WHEN DeviceStatus.SignalStrengthDecibels between -65 And -1 THEN 1" &
                    " WHEN DeviceStatus.SignalStrengthDecibels between -75 and -66 THEN 2" &
                    " WHEN DeviceStatus.SignalStrengthDecibels < -75 THEN 3" &
                    " ELSE 0 End As SignalStrength" &
                    " FROM Gateway WITH(NOLOCK)" &
                    " INNER JOIN DeviceStatus WITH(NOLOCK) ON DeviceStatus.Device_ID = Gateway.ID" &
                    $" WHERE Gateway.IsGateway = 0 AND Gateway.ParentNumber IN (SELECT Number FROM Gateway WHERE IsGateway = 1 {paramList})"
            ' Routers are rows with IsGateway = 0 whose ParentNumber matches the Number of a
            ' gateway in the filtered set. Signal strength becomes a band: -65 to -1 dB gives 1,
            ' -75 to -66 gives 2, below -75 gives 3, and anything else, including 0, positive
            ' values or NULL, gives 0. For example, -70 dB gives band 2.
            Using command As DbCommand = GetNewCommand(sql, connection)
                For Each ID As Guid In GatewayIDs
                    ' This is a new command, so it needs its own copy of the gateway parameters
                    ' for the IN clause inside the subquery.
                    command.Parameters.Add(CreateParameterCheckValue($"@{ID.ToString.Replace("-", "")}", DbDataType.UniqueIdentifier, 16, ID))
                Next
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    ' The Router table is added next to Gateway. Rows can be related through
                    ' ParentNumber and Number.
                    adapter.Fill(ds, "Router")
                End Using
            End Using

            'Add and fill DataTable: Device
            sql = "SELECT EPlexDoor.*," &
                    " DeviceStatus.Status," &
                    " DeviceStatus.LastPolled," &
                    " CASE WHEN DeviceStatus.SignalStrengthDecibels between -65 And -1 THEN 1" &
                    " WHEN DeviceStatus.SignalStrengthDecibels between -75 and -66 THEN 2" &
                    " WHEN DeviceStatus.SignalStrengthDecibels < -75 THEN 3" &
                    " ELSE 0 End As SignalStrength," &
                    " DoorGroup.ID As DG_ID," &
                    " DoorGroup.Name As DGName," &
                    " Site.ID As Site_ID," &
                    " Site.Name As SiteName" &
                    " FROM EPlexDoor With(NOLOCK)" &
                    " INNER JOIN DeviceStatus With(NOLOCK) On DeviceStatus.Device_ID = EPlexDoor.ID" &
                    " INNER JOIN DoorGroup With(NOLOCK) On DoorGroup.ID = EPlexDoor.DoorGroup_ID" &
                    " INNER JOIN Site With(NOLOCK) On Site.ID = DoorGroup.Site_ID" &
                    " INNER JOIN ValvivioPrincipalWorkingSites With(NOLOCK) On ValvivioPrincipalWorkingSites.Site_ID = DoorGroup.Site_ID" &
                    " WHERE EPlexDoor.Deleted = 0" &
                    " And EPlexDoor.IsWireless = 1" &
                    " And Gateway_ID Is Not NULL" &
                    " And ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID" &
                    " And ValvivioPrincipalWorkingSites.Session_ID = @Session_ID" &
                    " ORDER BY DoorGroup.Name, EPlexDoor.Name"
            ' This table ignores GatewayIDs. It holds every wireless, non-deleted door with a
            ' gateway across the sites listed in ValvivioPrincipalWorkingSites for this principal
            ' and session, and it uses the same signal bands as the Router query.
            Using command As DbCommand = GetNewCommand(sql, connection)
                ' Both values come from the principal taken at the start. They restrict rows to
                ' the working sites stored for this principal and session.
                command.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, principal.ID))
                command.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    ' The table is named EPlexDoor. Its rows include DG_ID, DGName, Site_ID and
                    ' SiteName for grouping.
                    adapter.Fill(ds, "EPlexDoor")
                End Using
            End Using
        End Using

        ' The DataSet always has all three tables when the connection opened. Each table may have
        ' no rows.
        Return ds

    End Function

#End Region
    'End EPlex Door Battery Report*********************************************************

    'Begin BestDoor Access Report************************************************************
#Region "Best Access"

    ''' <summary>
    ''' Returns the readers on non-deleted panels in the given sites, with the number and name of
    ''' the door each reader is linked to, sorted by site, panel and door number.
    ''' </summary>
    Friend Shared Function GetReaders(ByVal siteIDs As List(Of Guid)) As DataTable

        Dim dt As New DataTable("Reader")
        With dt
            .Columns.Add("ID", GetType(Guid))
            .Columns.Add("Direction", GetType(Boolean))
            .Columns.Add("Number", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("PanelName", GetType(String))
            .Columns.Add("SiteName", GetType(String))
            ' A reader linked to more than one door keeps only one row, because Fill merges rows
            ' that share the ID key.
            .PrimaryKey = {.Columns(0)}
        End With

        ' Positional names such as @ID0 and @ID1 keep arr(I) paired with siteIDs(I) in the loop
        ' that adds the parameters.
        Dim arr() As String = siteIDs.Select(Function(s As Guid, i As Integer) "@ID" & i.ToString).ToArray
        Dim paramList As String = String.Join(",", arr)
        Dim sql As String = String.Format(
            "SELECT Reader.ID, " &
            "Reader.Direction, " &
            "Door.Number, " &
            "Door.Name, " &
            "Panel.Name AS PanelName, " &
            "[Site].Name AS SiteName " &
            "FROM Reader " &
            "JOIN DoorReaders ON DoorReaders.Reader_ID = Reader.ID " &
            "JOIN Door ON Door.ID = DoorReaders.Door_ID " &
            "JOIN Panel ON Reader.Panel_ID = Panel.ID " &
            "JOIN [Site] ON Panel.Site_ID = [Site].ID " &
            "WHERE Panel.Deleted = 0 " &
            "AND [Site].ID IN ({0}) " &
            "ORDER BY [Site].Name, Panel.Name, Door.Number", paramList)

        Using connection As DbConnection = GetNewConnection(True)

            If Not OpenConnection(connection) Then Return Nothing

            Using command As DbCommand = GetNewCommand(sql, connection)

                For I As Integer = 0 To arr.Length - 1
                    ' Each site ID is bound to the placeholder at the same index. For two sites,
                    ' the SQL reads "[Site].ID IN (@ID0,@ID1)".
                    command.Parameters.Add(CreateParameterWithValue(arr(I), DbDataType.UniqueIdentifier, siteIDs(I)))
                Next

                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    adapter.Fill(dt)
                End Using

            End Using

        End Using

        Return dt

    End Function

    ''' <summary>
    ''' Returns the site's non-deleted Best doors in non-deleted door groups. reportName selects
    ''' extra filters for the guest reports. Any other name leaves the filter empty and returns all
    ''' such doors.
    ''' </summary>
    Friend Shared Function GetBestDoors(ByVal siteID As Guid, ByVal reportName As String) As DataTable

        Dim dt As New DataTable("BestDoor")

        With dt
            .Columns.Add("ID", GetType(Guid))
            .Columns.Add("Number", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("LockModel", GetType(Integer))
            ' LastCardNumber is computed in SQL as FirstCardNumber + GuestCardRange - 1, which is
            ' the inclusive end of the guest card range. For example, 100 with a range of 10 gives
            ' 109.
            .Columns.Add("FirstCardNumber", GetType(Integer))
            .Columns.Add("LastCardNumber", GetType(Integer))
            .Columns.Add("IsCommon", GetType(Boolean))
            .Columns.Add("BestDoorGroupName", GetType(String))
            .Columns.Add("DoorGroupType", GetType(String))
            .PrimaryKey = {.Columns(0)}
        End With

        Dim additionalFilters As String = String.Empty
        ' Both guest reports limit rows to G-series door groups with guest operation enabled. The
        ' available-credentials report also leaves out common doors (IsCommon = 0).
        Select Case reportName
            Case "BestAvailableGuestCredentialsReport"
                additionalFilters = "AND BestDoorGroup.DoorGroupType = @DoorGroupType AND BestDoor.EnableGuestOperation = 1 AND BestDoor.IsCommon = 0 "
            Case "BestGuestDoorAccessReport"
                additionalFilters = "AND BestDoorGroup.DoorGroupType = @DoorGroupType AND BestDoor.EnableGuestOperation = 1 "
        End Select

        Dim sql As String = String.Format("SELECT BestDoor.ID, " &
                                          "SysReaderID AS Number, " &
                                          "BestDoor.Name, " &
                                          "BestDoor.LockModel, " &
                                          "BestDoor.FirstCardNumber, " &
                                          "BestDoor.FirstCardNumber + BestDoor.GuestCardRange - 1 AS LastCardNumber, " &
                                          "BestDoor.IsCommon, " &
                                          "BestDoorGroup.Name AS BestDoorGroupName, " &
                                          "BestDoorGroup.DoorGroupType " &
                                          "FROM BestDoor " &
                                          "JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID " &
                                          "WHERE BestDoorGroup.Site_ID = @Site_ID " &
                                          "AND BestDoor.Deleted = 0 " &
                                          "AND BestDoorGroup.Deleted = 0 " &
                                          "{0} " &
                                          "ORDER BY BestDoorGroup.Name, BestDoor.Name", additionalFilters)

        Using connection As DbConnection = GetNewConnection(True)

            If Not OpenConnection(connection) Then Return Nothing

            Using command As DbCommand = GetNewCommand(sql, connection)

                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                ' The enum value is bound as an Int. Only the two guest filter strings reference
                ' @DoorGroupType.
                command.Parameters.Add(CreateParameterWithValue("@DoorGroupType", DbDataType.Int, DoorGroupType.BestDoorGroupGSeries))

                ' This fill uses the default adapter timeout, not ReportTimeout.
                Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                    adapter.Fill(dt)
                End Using

            End Using

        End Using

        Return dt

    End Function


    ''' <summary>
    ''' Returns a DataSet with a BestDoors table and a People table. The People table lists who can
    ''' open each door, by credential, group and time zone. An empty bestDoorIDs selects every
    ''' non-deleted door at the site for both tables. A non-empty list limits both tables to those
    ''' IDs.
    ''' </summary>
    Friend Shared Function BestDoorAccess(ByVal siteID As Guid, ByVal bestDoorIDs As List(Of Guid), ByVal printMiddleName As Boolean) As DataSet

        Dim sqlDoors As String = "SELECT BestDoor.ID, BestDoor.Name " &
                                 "FROM BestDoor " &
                                 "JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID " &
                                 "WHERE BestDoorGroup.Site_ID = @Site_ID " &
                                 "AND BestDoorGroup.Deleted = 0 " &
                                 "AND BestDoor.Deleted = 0 "

        Dim ds As New DataSet
        ' The @ID0, @ID1 and later names are built once and used in both queries, through
        ' paramList and filter.
        Dim arr() As String = bestDoorIDs.Select(Function(s As Guid, i As Integer) "@ID" & i.ToString).ToArray
        Dim paramList As String = String.Join(",", arr)
        ' filter stays empty unless door IDs are given. It is later placed into both halves of the
        ' People query.
        Dim filter As String = String.Empty

        Using connection As DbConnection = GetNewConnection(True)

            If Not OpenConnection(connection) Then Return Nothing

            'Fill BestDoors table.
            Using command As DbCommand = GetNewCommand()

                ' The command is created with no text. The connection and SQL are set later, after
                ' the optional IN clause has been appended.
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                If bestDoorIDs.Count > 0 Then

                    For I As Integer = 0 To arr.Length - 1
                        command.Parameters.Add(CreateParameterCheckValue(arr(I), DbDataType.UniqueIdentifier, bestDoorIDs(I)))
                    Next

                    ' sqlDoors gets the clause now. filter holds the same text for the People
                    ' query, which is built after this command is disposed.
                    sqlDoors &= String.Format("AND BestDoor.ID IN ({0}) ", paramList)
                    filter = String.Format("AND BestDoor.ID IN ({0}) ", paramList)

                End If

                ' ORDER BY has to come after any appended AND clause, so it is concatenated last.
                sqlDoors &= "ORDER BY BestDoor.Name"
                command.Connection = connection
                command.CommandText = sqlDoors

                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    adapter.Fill(ds, "BestDoors")
                End Using

            End Using

            'Fill People table.
            Dim sqlPeople As String = String.Format("SELECT DISTINCT BestDoor_ID, Person.Surname, Person.GivenName, {0} AS PersonName, " &
                                                    "[Credential].Number,        " &
                                                    "[Group].Name AS GroupName, " &
                                                    "TimeZone.Name AS TimeZoneName, " &
                                                    "TimeZone.ID AS TimeZone_ID " &
                                                    "FROM CredentialSiteGroups " &
                                                    "JOIN [Credential] ON CredentialSiteGroups.Credential_ID = [Credential].ID " &
                                                    "JOIN PersonCredentials ON [Credential].ID = PersonCredentials.Credential_ID " &
                                                    "JOIN Person ON PersonCredentials.Person_ID = Person.ID " &
                                                    "JOIN BestGroupAccessLevel ON CredentialSiteGroups.Site_ID = BestGroupAccessLevel.Site_ID " &
                                                    "	AND CredentialSiteGroups.Group_ID = BestGroupAccessLevel.Group_ID " &
                                                    "JOIN SiteTimeZones ON BestGroupAccessLevel.TimeZone_ID = SiteTimeZones.TimeZone_ID " &
                                                    "JOIN [Group] ON BestGroupAccessLevel.Group_ID = [Group].ID  " &
                                                    "JOIN TimeZone ON BestGroupAccessLevel.TimeZone_ID = TimeZone.ID " &
                                                    "JOIN BestDoor ON BestGroupAccessLevel.BestDoor_ID = BestDoor.ID " &
                                                    "JOIN BestDoorGroupCardFormats ON BestDoorGroupCardFormats.BestDoorGroup_ID = BestDoor.BestDoorGroup_ID " &
                                                    "   AND BestDoorGroupCardFormats.CardFormat_ID = [Credential].CardFormat_ID " &
                                                    "WHERE CredentialSiteGroups.Site_ID = @Site_ID AND BestGroupAccessLevel.TimeZone_ID <> @NATimeZone_ID {1}" &
                                                    " UNION " &
                                                    "SELECT DISTINCT BestDoor_ID, Person.Surname, Person.GivenName, {0} AS PersonName, " &
                                                    "[Credential].Number,        " &
                                                    "[Group].Name AS GroupName, " &
                                                    "TimeZone.Name AS TimeZoneName, " &
                                                    "TimeZone.ID AS TimeZone_ID " &
                                                    "FROM CredentialSiteGroups " &
                                                    "JOIN [Credential] ON CredentialSiteGroups.Credential_ID = [Credential].ID " &
                                                    "JOIN PersonCredentials ON [Credential].ID = PersonCredentials.Credential_ID " &
                                                    "JOIN Person ON PersonCredentials.Person_ID = Person.ID " &
                                                    "JOIN BestGroupAccessLevel ON CredentialSiteGroups.Site_ID = BestGroupAccessLevel.Site_ID " &
                                                    "	AND CredentialSiteGroups.Group_ID = BestGroupAccessLevel.Group_ID " &
                                                    "JOIN [Group] ON BestGroupAccessLevel.Group_ID = [Group].ID  " &
                                                    "JOIN TimeZone ON BestGroupAccessLevel.TimeZone_ID = TimeZone.ID " &
                                                    "JOIN BestDoor ON BestGroupAccessLevel.BestDoor_ID = BestDoor.ID " &
                                                    "JOIN BestDoorGroupCardFormats ON BestDoorGroupCardFormats.BestDoorGroup_ID = BestDoor.BestDoorGroup_ID " &
                                                    "   AND BestDoorGroupCardFormats.CardFormat_ID = [Credential].CardFormat_ID " &
                                                    "WHERE CredentialSiteGroups.Site_ID = @Site_ID AND BestGroupAccessLevel.TimeZone_ID = @AllDayTimeZone_ID {1}" &
                                                    " ORDER BY BestDoor_ID, Person.Surname, Person.GivenName, [Credential].Number, [Group].Name", GetPersonName(printMiddleName), filter)

            ' The People query is a UNION of two selects. The first keeps access levels whose time
            ' zone is in SiteTimeZones and is not the NA time zone. The second adds access levels
            ' in the all-day time zone without the SiteTimeZones join. UNION removes rows that
            ' appear in both. The final ORDER BY sorts the combined result by door, then surname,
            ' given name, credential number and group. Only credentials whose card format is
            ' allowed for the door's group are included.
            Using command As DbCommand = GetNewCommand(sqlPeople, connection)

                command.Parameters.Add(CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                ' These two IDs separate the halves of the union. One excludes @NATimeZone_ID, and
                ' the other matches only @AllDayTimeZone_ID.
                command.Parameters.Add(CreateParameterCheckValue("@NATimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))
                command.Parameters.Add(CreateParameterCheckValue("@AllDayTimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.AllDayTimeZoneID))

                ' This is a separate command, so the same door placeholders have to be added again
                ' for the filter text in both union halves.
                If bestDoorIDs.Count > 0 Then
                    For I As Integer = 0 To arr.Length - 1
                        command.Parameters.Add(CreateParameterCheckValue(arr(I), DbDataType.UniqueIdentifier, bestDoorIDs(I)))
                    Next
                End If

                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    ' People rows link to BestDoors rows through BestDoor_ID.
                    adapter.Fill(ds, "People")
                End Using

            End Using

        End Using

        Return ds

    End Function

    ''' <summary>
    ''' Returns Nothing at once when bestDoors has no rows. Otherwise, only its row count is read.
    ''' The query covers every door at the site with EnableGuestOperation = 1 and lists who has
    ''' all-day access through an allowed card format.
    ''' </summary>
    Friend Shared Function BestGuestDoorAccess(ByVal siteID As Guid, ByVal bestDoors As DataTable, ByVal printMiddleName As Boolean) As DataTable

        If bestDoors.Rows.Count = 0 Then Return Nothing

        ' No schema is declared, so the columns come from the query. PersonName uses the SQL
        ' expression returned by GetPersonName.
        Dim dt As New DataTable("People")
        Dim sql As String = String.Format("SELECT DISTINCT BestDoor_ID, Person.Surname, Person.GivenName, {0} AS PersonName, " &
                                          "[Credential].Number, " &
                                          "[Group].Name AS GroupName " &
                                          "FROM CredentialSiteGroups " &
                                          "JOIN [Credential] ON CredentialSiteGroups.Credential_ID = [Credential].ID " &
                                          "JOIN PersonCredentials ON [Credential].ID = PersonCredentials.Credential_ID " &
                                          "JOIN Person ON PersonCredentials.Person_ID = Person.ID " &
                                          "JOIN BestGroupAccessLevel ON CredentialSiteGroups.Site_ID = BestGroupAccessLevel.Site_ID " &
                                          "	AND CredentialSiteGroups.Group_ID = BestGroupAccessLevel.Group_ID " &
                                          "JOIN [Group] ON BestGroupAccessLevel.Group_ID = [Group].ID  " &
                                          "JOIN BestDoor ON BestGroupAccessLevel.BestDoor_ID = BestDoor.ID " &
                                          "JOIN BestDoorGroupCardFormats ON BestDoorGroupCardFormats.BestDoorGroup_ID = BestDoor.BestDoorGroup_ID " &
                                          "   AND BestDoorGroupCardFormats.CardFormat_ID = [Credential].CardFormat_ID " &
                                          "WHERE CredentialSiteGroups.Site_ID = @Site_ID AND BestGroupAccessLevel.TimeZone_ID = @AllDayTimeZone_ID AND BestDoor.EnableGuestOperation = 1" &
                                          " ORDER BY BestDoor_ID, Person.Surname, Person.GivenName, [Credential].Number, [Group].Name", GetPersonName(printMiddleName))

        Using connection As DbConnection = GetNewConnection(True)

            If Not OpenConnection(connection) Then Return Nothing

            Using command As DbCommand = GetNewCommand(sql, connection)

                command.Parameters.Add(CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                ' Only the all-day time zone is matched, so access levels in any other time zone
                ' are left out of this list.
                command.Parameters.Add(CreateParameterCheckValue("@AllDayTimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.AllDayTimeZoneID))

                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    adapter.Fill(dt)
                End Using

            End Using

        End Using

        Return dt

    End Function

    Friend Shared Function BestDoorCredentialAssignment(ByVal siteID As Guid) As DataTable

        Dim sql As String =
            "DECLARE @Readers TABLE (CredentialsNo int NOT NULL, Sys_Reader_ID int NOT NULL); 
                INSERT INTO @Readers 
	                SELECT  COUNT(DISTINCT [Credential].BestNumber) AS CredentialsNo, BestDoor.SysReaderID AS Sys_Reader_ID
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
                DECLARE @AllCountReaders TABLE (CredentialsNo int NOT NULL, Sys_Reader_ID int not null, Name nvarchar(33), BestDoorGroupName nvarchar(33)); 
	                Insert Into @AllCountReaders
	                SELECT	Coalesce(CredentialsNo + BestDoor.GuestCardRange, BestDoor.GuestCardRange) AS CredentialsNo, 
			                BestDoor.SysReaderID AS Sys_Reader_ID, 
			                BestDoor.Name As Name,
			                BestDoorGroup.Name AS BestDoorGroupName 
	                FROM BestDoor 
		                LEFT OUTER JOIN @Readers r ON BestDoor.SysReaderID = r.Sys_Reader_ID 
		                JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID 
	                WHERE BestDoorGroup.Deleted = 0 AND BestDoor.Deleted = 0 AND BestDoorGroup.Site_ID = @Site_ID;

                Select  * from @AllCountReaders
                ORDER BY BestDoorGroupName, Name"

        ' The table is untyped. Its columns come from the final SELECT of @AllCountReaders:
        ' CredentialsNo, Sys_Reader_ID, Name and BestDoorGroupName.
        Dim dt As New DataTable

        Using connection As DbConnection = GetNewConnection(True)

            If Not OpenConnection(connection) Then Return Nothing

            Using command As DbCommand = GetNewCommand(sql, connection)

                command.Parameters.Add(CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                ' @NATimeZone_ID is used only in the first INSERT. Access levels in the NA time
                ' zone are not counted.
                command.Parameters.Add(CreateParameterCheckValue("@NATimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                    ' The DECLARE and INSERT statements return no result sets, so Fill loads the
                    ' final SELECT, sorted by door group name and door name.
                    adapter.Fill(dt)
                End Using

            End Using

        End Using

        Return dt

    End Function

#End Region 'End Best Access Report*******************************************************

End Class
End Namespace
