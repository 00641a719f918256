' Builds lookup tables that map database IDs to display names for reports, and assembles the time
' zone assignment report, which lists everything that uses a given schedule. Each lookup function
' takes a connection from its caller, fills a DataTable from one SQL query and keys it on the ID
' column so callers can find rows by ID. Transaction names start from the TransactionType enum and
' are then overlaid with custom names from the database. TimeZoneAssignment opens its own
' connection, runs queries chosen by schedule type, then adds localized header rows through
' AddRow. Because the final view sorts by RowType and then Name, the numeric RowType values alone
' decide the report's layout.
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Valvivio.PollingEngine

Imports Valvivio.Enums

Namespace DAL
Partial Friend Class CreateReport

    ''' <summary>
    ''' Builds a .NET date/time format string from the current culture's short date pattern, a space
    ''' and the long time pattern, with milliseconds added after the seconds token.
    ''' </summary>
    Private Shared Function DateFormat() As String
        ' The regex alternation tries ":ss" before ":s", so a two-digit seconds token is matched
        ' whole and gets ".fff" after it, e.g. "h:mm:ss tt" becomes "h:mm:ss.fff tt". A time
        ' pattern with no colon-prefixed seconds token is left unchanged and shows no
        ' milliseconds.
        Return $"{System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern} {Regex.Replace(System.Globalization.DateTimeFormatInfo.CurrentInfo.LongTimePattern, "(:ss|:s)", "$1.fff")}"
        'need to set milliseconds as time is different in VInt because of client overhead
    End Function

    ''' <summary>
    ''' Reads every Site row's ID and Name into a table named "SiteNames" keyed on the first column
    ''' (ID), so callers can look a name up with Rows.Find. The caller owns conn, and it is not
    ''' disposed here. Setting the primary key requires the IDs to be unique.
    ''' </summary>
    Private Shared Function GetAllSiteNames(conn As DbConnection) As DataTable
        Dim SiteNamesTable As New DataTable("SiteNames")

        Using cmd As DbCommand = GetNewCommand("SELECT ID, Name FROM Site",
                                                      conn)
            Using da = GetNewDataAdapter(cmd)
                da.Fill(SiteNamesTable)
            End Using
        End Using

        'Add primary key
        SiteNamesTable.PrimaryKey = {SiteNamesTable.Columns.Item(0)}

        ' The key column is the first column of the SELECT, so reordering the query's columns
        ' would change which column is keyed.
        Return SiteNamesTable
    End Function

    ''' <summary>
    ''' Collects IDs and names from Panel, DoorGroup and BestDoorGroup into one "PanelNames" table,
    ''' so a single lookup resolves any of these owners by ID. UNION only drops rows that are
    ''' identical in both columns. The same ID appearing in two of the tables with different names
    ''' would therefore yield two rows, and making ID the primary key would then throw.
    ''' </summary>
    Private Shared Function GetPanelNames(conn As DbConnection) As DataTable
        Dim PanelNamesTable As New DataTable("PanelNames")

        Using cmd As DbCommand = GetNewCommand("SELECT ID, Name FROM Panel " &
                                                      "UNION " &
                                                      "SELECT ID, Name FROM DoorGroup " &
                                                      "UNION " &
                                                      "SELECT ID, Name FROM BestDoorGroup",
                                                      conn)
            Using da = GetNewDataAdapter(cmd)
                da.Fill(PanelNamesTable)
            End Using
        End Using

        'Add primary key
        PanelNamesTable.PrimaryKey = {PanelNamesTable.Columns.Item(0)}

        Return PanelNamesTable
    End Function

    ''' <summary>
    ''' Gathers ID, Name and a Direction value for every kind of device into one "DeviceNames" table
    ''' keyed on ID. Readers attached to a door take the door's name and their own Direction. Doors
    ''' carry 5. Readers not linked to any door are named CabA, or CabB when their Number is 2, and
    ''' carry 10. Every other source, time zones included, carries 0. IDs must be unique across all
    ''' the unioned sources for the primary key assignment to succeed.
    ''' </summary>
    Private Shared Function GetAllDeviceNames(conn As DbConnection) As DataTable
        Dim DeviceNamesTable As New DataTable("DeviceNames")

        Using cmd As DbCommand = GetNewCommand("SELECT ID, [Name], 0 AS Direction FROM TimeZone " &
                                                        "UNION " &
                                                        "SELECT Reader_ID, Door.[Name], Reader.Direction FROM Reader " &
                                                        "INNER JOIN DoorReaders ON DoorReaders.Reader_ID = Reader.ID " &
                                                        "INNER JOIN Door ON Door.ID = DoorReaders.Door_ID " &
                                                        "UNION SELECT ID, [Name], 5 FROM Door " &
                                                        "UNION SELECT ID, [Name], 0 FROM Input " &
                                                        "UNION SELECT ID, [Name], 0 FROM AuxiliaryOutput " &
                                                        "UNION SELECT ID, [Name], 0 FROM IOCB " &
                                                        "UNION SELECT ID, [Name], 0 FROM [Floor] " &
                                                        "UNION SELECT ID, CASE WHEN Reader.Number = 2 THEN 'CabB' ELSE 'CabA' END AS Name, 10 FROM Reader WHERE ID NOT IN (SELECT Reader_ID FROM DoorReaders) " &
                                                        "UNION SELECT ID, [Name], 0 FROM IntrusionZone " &
                                                        "UNION SELECT ID, [Name], 0 FROM IntrusionPartition " &
                                                        "UNION SELECT ID, [Name], 0 FROM IntrusionArea " &
                                                        "UNION SELECT ID, [Name], 0 FROM EPlexDoor " &
                                                        "UNION SELECT ID, [Name], 0 FROM BestDoor",
                                                       conn)
            ' This union spans many tables, so it uses ReportTimeout, unlike the other name
            ' lookups in this file.
            Using da = GetNewDataAdapter(cmd, ReportTimeout)
                da.Fill(DeviceNamesTable)
            End Using
        End Using

        'Add primary key
        DeviceNamesTable.PrimaryKey = {DeviceNamesTable.Columns.Item(0)}

        Return DeviceNamesTable
    End Function

    ''' <summary>
    ''' Starts from a table generated from the TransactionType enum, which this code reads through
    ''' its "Value" and "Description" columns. It then adds a DeviceType column, which stays null
    ''' unless a custom name supplies it. Where CustomTransactionName has a row for a transaction
    ''' type, that row's Name and DeviceType replace the enum defaults.
    ''' </summary>
    Private Shared Function GetTransactionNames(conn As DbConnection) As DataTable
        Dim TransactionsTable As New DataTable

        ' The table created on the previous line is replaced by the one EnumToDataTable returns,
        ' so only the returned table's columns and rows matter.
        Dim et As Type = GetType(Enums.TransactionType)
        TransactionsTable = EnumToDataTable(et)
        TransactionsTable.Columns.Add("DeviceType", GetType(Enums.DeviceType))
        TransactionsTable.TableName = "TransactionNames"

        'Add custom names if applicable
        Dim CustomNamesTable As New DataTable

        Using cmd As DbCommand = GetNewCommand("SELECT TransactionType, Name, DeviceType FROM CustomTransactionName",
                                                      conn)
            Using da = GetNewDataAdapter(cmd)
                da.Fill(CustomNamesTable)
            End Using
        End Using

        ' With no custom names there is nothing to overlay, so the per-row filtering is skipped
        ' entirely.
        If CustomNamesTable.Rows.Count > 0 Then
            'update names
            For Each TransactionRow As DataRow In TransactionsTable.Rows
                ' The filter expression is built from the numeric enum value, e.g. Value 5 gives
                ' "TransactionType=5". If several custom rows share a type, only the first one
                ' returned is used.
                Dim Row = CustomNamesTable.Select("TransactionType=" & TransactionRow("Value"))
                If Row.Length > 0 Then
                    TransactionRow("Description") = Row(0)("Name")
                    TransactionRow("DeviceType") = Row(0)("DeviceType")
                End If
            Next
        End If

        Return TransactionsTable
    End Function

    ''' <summary>
    ''' Loads the names of the optional fields whose IDs are given, and tags each row with the
    ''' report column it maps to. The name of each row read is appended to commonOptionalFields. The
    ''' list must contain at least one ID: the SQL IN list is built from it, and element 0 is used
    ''' to pick the first field.
    ''' </summary>
    Private Shared Function GetOptionalFieldNames(conn As DbConnection, commonOptionalFieldIDs As List(Of Guid), ByRef commonOptionalFields As List(Of String)) As DataTable
        Dim ReturnTable As New DataTable("OptionalFieldNames")

        ' Creates one parameter name per ID using its index, e.g. two IDs give
        ' "@CommonOptionalFieldID0" and "@CommonOptionalFieldID1", which are joined into the IN
        ' list below.
        Dim cmdArgs = commonOptionalFieldIDs.Select(Function(s, i) "@CommonOptionalFieldID" & i.ToString).ToArray
        ' OptionalFieldNumber is selected as an empty string only so the column exists in the
        ' filled table and can be set per row afterwards.
        Dim cmdStr = $"SELECT ID, Name, '' AS OptionalFieldNumber FROM OptionalField WHERE ID IN ({String.Join(",", cmdArgs)})"

        Using cmd As DbCommand = GetNewCommand(cmdStr, conn)
            ' Parameters are added in the same index order as cmdArgs, so parameter i carries
            ' commonOptionalFieldIDs(i).
            For counter = 0 To cmdArgs.Length - 1
                cmd.Parameters.Add(
                        CreateParameterCheckValue(cmdArgs(counter), Enums.DbDataType.UniqueIdentifier, commonOptionalFieldIDs(counter)))
            Next counter

            Using da = GetNewDataAdapter(cmd)
                da.Fill(ReturnTable)
            End Using
        End Using

        'Add primary key
        ReturnTable.PrimaryKey = {ReturnTable.Columns.Item(0)}

        ' The query has no ORDER BY, so names are appended in the order the database returns them,
        ' not necessarily the order of the ID list. The row matching the first ID becomes
        ' "OptionalField1" and every other row becomes "OptionalField2". For example, IDs {A, B}
        ' tag A's row OptionalField1 and B's row OptionalField2.
        For Each r As DataRow In ReturnTable.Rows
            commonOptionalFields.Add(CStr(r("Name")))
            ' Object.Equals compares the boxed Guid from the row with the list's Guid by value.
            If Equals(r("ID"), commonOptionalFieldIDs(0)) Then
                r("OptionalFieldNumber") = "OptionalField1"
            Else
                r("OptionalFieldNumber") = "OptionalField2"
            End If
        Next

        Return ReturnTable
    End Function

    ''' <summary>
    ''' Returns a view listing everything assigned to one time zone for the given schedule type.
    ''' Each row has RowType, AssignedTo, Name and Name2, and the view is sorted by RowType and then
    ''' Name. Data rows come from SQL with fixed RowType values, and header rows are added with
    ''' smaller RowTypes so they sort just ahead of their data. Nothing is returned if the
    ''' connection cannot be opened. A schedule type not handled below yields an empty view.
    ''' </summary>
    Friend Shared Function TimeZoneAssignment(siteID As Guid, timeZoneID As Guid, timeZoneType As Enums.ScheduleTypes) As DataView

        Dim ReturnDataTable As New DataTable

        ' The columns are defined up front so that Fill maps the query results into them by column
        ' name, and AddRow can rely on all four columns existing.
        ReturnDataTable.Columns.Add(New DataColumn("RowType", GetType(Integer)))
        ReturnDataTable.Columns.Add(New DataColumn("AssignedTo", GetType(String)))
        ReturnDataTable.Columns.Add(New DataColumn("Name", GetType(String)))
        ReturnDataTable.Columns.Add(New DataColumn("Name2", GetType(String)))

        Select Case timeZoneType
            Case Enums.ScheduleTypes.ValvivioSchedule
                ' Event-setting rows are read into this separate table first because they are
                ' renumbered with their own sequential RowTypes before being copied into the
                ' result.
                Dim extraRowsDT As New DataTable

                extraRowsDT.Columns.Add(New DataColumn("Name", GetType(String)))
                extraRowsDT.Columns.Add(New DataColumn("Name2", GetType(String)))

                'Add Devices
                Dim SQLAddDeviceCommand As String = "DECLARE @Readers TABLE (ID uniqueidentifier NOT NULL, TimeZone_ID uniqueidentifier NOT NULL,         Present3_ID uniqueidentifier NOT NULL, Name nvarchar(MAX) NOT NULL, Name2 nvarchar(MAX) NOT NULL); " &
                                                    "INSERT INTO @Readers " &
                                                     " 	SELECT Reader.ID, Reader.TimeZone_ID, Reader.Present3_ID, '#' + FORMAT(Reader.Number, '00') + ' - ' + Door.Name AS Name, Panel.Name AS Name2 " &
                                                     "	FROM Reader JOIN Panel ON Reader.Panel_ID = Panel.ID " &
                                                     "	JOIN DoorReaders ON Reader.ID = DoorReaders.Reader_ID " &
                                                     "	JOIN Door ON DoorReaders.Door_ID = Door.ID " &
                                                     "	WHERE Panel.Deleted = 0 AND Panel.Site_ID = @Site_ID; " &
                                                    "DECLARE @Panels TABLE (ID uniqueidentifier NOT NULL, Name nvarchar(MAX) NOT NULL); " &
                                                    "INSERT INTO @Panels " &
                                                    "	SELECT ID, Name FROM Panel WHERE Deleted = 0 AND Site_ID = @Site_ID; " &
                                                    "SELECT 10 AS RowType, '' AS AssignedTo, '#' + FORMAT(Door.Number, '00') + ' - ' + Door.Name AS Name, p.Name AS Name2" &
                                                    " FROM Door JOIN @Panels p ON Door.Panel_ID = p.ID WHERE Door.TimeZone_ID = @TimeZone_ID" &
                                                    " UNION " &
                                                    "SELECT 20 AS RowType, '' AS AssignedTo, Name, Name2" &
                                                    " FROM @Readers WHERE TimeZone_ID = @TimeZone_ID" &
                                                    " UNION " &
                                                    "SELECT 30 AS RowType, '' AS AssignedTo, '#' + FORMAT(AuxiliaryOutput.Number, '00') + ' - ' + AuxiliaryOutput.Name AS Name, p.Name AS Name2" &
                                                    " FROM AuxiliaryOutput JOIN @Panels p ON AuxiliaryOutput.Panel_ID = p.ID" &
                                                    " WHERE TimeZone_ID = @TimeZone_ID" &
                                                    " UNION " &
                                                    "SELECT 40 AS RowType, '' AS AssignedTo, '#' + FORMAT(Input.Number, '000') + ' - ' + Input.Name AS Name, p.Name AS Name2" &
                                                    " FROM Input JOIN @Panels p ON Input.Panel_ID = p.ID" &
                                                    " WHERE TimeZone_ID = @TimeZone_ID" &
                                                    " UNION " &
                                                    "SELECT 50 AS RowType, '' AS AssignedTo,'#' + FORMAT(IOCB.Number, '000') + ' - ' + IOCB.Name AS Name, p.Name AS Name2" &
                                                    " FROM IOCB JOIN @Panels p ON IOCB.Panel_ID = p.ID" &
                                                    " WHERE TimeZone_ID = @TimeZone_ID AND [Type] = 1" &
                                                    " UNION " &
                                                    "SELECT 60 AS RowType, '' AS AssignedTo,'#' + FORMAT(IOCB.Number, '000') + ' - ' + IOCB.Name AS Name, p.Name AS Name2" &
                                                    " FROM IOCB JOIN @Panels p ON IOCB.Panel_ID = p.ID" &
                                                    " WHERE TimeZone_ID = @TimeZone_ID AND [Type] = 0" &
                                                    " UNION " &
                                                    "SELECT 70 AS RowType, '' AS AssignedTo, '#' + FORMAT([Floor].Number, '00') + ' - ' + [Floor].Name AS Name, Bank.Name AS Name2" &
                                                    " FROM [Floor] " &
                                                    " JOIN BankFloors ON [Floor].ID = BankFloors.Floor_ID" &
                                                    " JOIN Bank ON BankFloors.Bank_ID = Bank.ID" &
                                                    " WHERE TimeZone_ID = @TimeZone_ID AND [Floor].Deleted = 0" &
                                                    " UNION " &
                                                    "SELECT 80 AS RowType, '' AS AssignedTo, '#' + FORMAT([Group].Number, '000') + ' - ' + [Group].Name AS Name, r.Name AS Name2" &
                                                    " FROM DoorGroupAccessLevel" &
                                                    " JOIN @Readers r ON DoorGroupAccessLevel.Reader_ID = r.ID" &
                                                    " JOIN [Group] ON DoorGroupAccessLevel.Group_ID = [Group].ID" &
                                                    " WHERE DoorGroupAccessLevel.TimeZone_ID = @TimeZone_ID" &
                                                    " UNION " &
                                                    "SELECT 90 AS RowType, '' AS AssignedTo, '#' + FORMAT([Group].Number, '000') + ' - ' + [Group].Name AS Name, [Floor].Name AS Name2" &
                                                    " FROM ElevatorGroupAccessLevel" &
                                                    " JOIN [Floor] ON ElevatorGroupAccessLevel.Floor_ID = [Floor].ID" &
                                                    " JOIN [Group] ON ElevatorGroupAccessLevel.Group_ID = [Group].ID" &
                                                    " WHERE ElevatorGroupAccessLevel.TimeZone_ID = @TimeZone_ID AND [Floor].Deleted = 0" &
                                                    " UNION " &
                                                    "SELECT 100 AS RowType, '' AS AssignedTo, '#' + FORMAT(Door.Number, '000') + ' - ' + Door.Name AS Name, p.Name AS Name2 " &
                                                    " FROM Door JOIN @Panels p ON Door.Panel_ID = p.ID" &
                                                    " WHERE DualCustodyTimeZone_ID = @TimeZone_ID" &
                                                    " UNION " &
                                                    "SELECT 110 AS RowType, '' AS AssignedTo, r.Name, r.Name2" &
                                                    " FROM Present3TimeZones " &
                                                    " JOIN Present3 ON Present3TimeZones.Present3_ID = Present3.ID" &
                                                    " JOIN @Readers r ON Present3.ID = r.Present3_ID" &
                                                    " WHERE Present3TimeZones.TimeZone_ID = @TimeZone_ID; "

                ' The whole batch runs only when the site has at least one TransactionSettings
                ' row. Otherwise no SELECT executes and extraRowsDT stays empty. Name2 holds a
                ' fixed resource key naming the action kind, translated later. ORDER BY Name
                ' applies to the complete union.
                Dim SQLAddEventsCommand As String = "IF EXISTS (SELECT TOP 1 ID FROM TransactionSettings WHERE Site_ID = @Site_ID) BEGIN" &
                                                        "	 " &
                                                        "	SELECT TransactionSettings.Name, 'CommandAction' AS Name2 " &
                                                        "	FROM CommandAction  " &
                                                        "	JOIN TransactionSettingsCommandActions ON TransactionSettingsCommandActions.CommandAction_ID = CommandAction.ID " &
                                                        "	JOIN TransactionSettings ON TransactionSettingsCommandActions.TransactionSettings_ID = TransactionSettings.ID " &
                                                        "	WHERE TimeZone_ID = @TimeZone_ID " &
                                                        "	UNION " &
                                                        "	SELECT TransactionSettings.Name, 'EmailAction' AS Name2 " &
                                                        "	FROM EmailAction  " &
                                                        "	JOIN TransactionSettingsEmailActions ON TransactionSettingsEmailActions.EmailAction_ID = EmailAction.ID " &
                                                        "	JOIN TransactionSettings ON TransactionSettingsEmailActions.TransactionSettings_ID = TransactionSettings.ID " &
                                                        "	WHERE TimeZone_ID = @TimeZone_ID " &
                                                        "	UNION " &
                                                        "	SELECT TransactionSettings.Name, 'MapAction' AS Name2 " &
                                                        "	FROM MapAction  " &
                                                        "	JOIN TransactionSettingsMapActions ON TransactionSettingsMapActions.MapAction_ID = MapAction.ID " &
                                                        "	JOIN TransactionSettings ON TransactionSettingsMapActions.TransactionSettings_ID = TransactionSettings.ID " &
                                                        "	WHERE TimeZone_ID = @TimeZone_ID " &
                                                        "	UNION " &
                                                        "	SELECT TransactionSettings.Name, 'VideoAction' AS Name2 " &
                                                        "	FROM VideoAction  " &
                                                        "	JOIN TransactionSettingsVideoActions ON TransactionSettingsVideoActions.VideoAction_ID = VideoAction.ID " &
                                                        "	JOIN TransactionSettings ON TransactionSettingsVideoActions.TransactionSettings_ID = TransactionSettings.ID " &
                                                        "	WHERE TimeZone_ID = @TimeZone_ID " &
                                                        "	UNION " &
                                                        "	SELECT TransactionSettings.Name, 'ViewFilter' AS Name2 " &
                                                        "	FROM ViewFilter  " &
                                                        "	JOIN TransactionSettingsViewFilters ON TransactionSettingsViewFilters.ViewFilter_ID = ViewFilter.ID " &
                                                        "	JOIN TransactionSettings ON TransactionSettingsViewFilters.TransactionSettings_ID = TransactionSettings.ID " &
                                                        "	WHERE TimeZone_ID = @TimeZone_ID " &
                                                        "	UNION " &
                                                        "	SELECT TransactionSettings.Name, 'Escalation' AS Name2 " &
                                                        "	FROM Escalation    " &
                                                        " JOIN TransactionSettingsEscalations ON TransactionSettingsEscalations.Escalation_ID = Escalation.ID " &
                                                        "	JOIN TransactionSettings ON TransactionSettingsEscalations.TransactionSettings_ID = TransactionSettings.ID " &
                                                        "	WHERE TimeZone_ID = @TimeZone_ID " &
                                                        "	UNION " &
                                                        "	SELECT TransactionSettings.Name, 'LoggingFilter' AS Name2 " &
                                                        "	FROM LoggingFilter  " &
                                                        "	JOIN TransactionSettings ON LoggingFilter.TransactionSettings_ID = TransactionSettings.ID " &
                                                        "	WHERE TimeZone_ID = @TimeZone_ID    ORDER BY Name" &
                                                     " END;"

                ' Both queries share one connection. Returning Nothing from inside the Using still
                ' disposes the connection.
                Using conn As DbConnection = GetNewConnection()
                    If Not OpenConnection(conn) Then Return Nothing

                    ' The device query first caches, in table variables, the readers on the site's
                    ' non-deleted panels (labeled like "#03 - Front Door", with the panel name)
                    ' and the site's non-deleted panels. Each union branch then tags one category
                    ' with RowType 10 through 110 in steps of ten. The floor (70) and elevator
                    ' group (90) branches join through banks and floors rather than @Panels, so
                    ' @Site_ID does not filter them.
                    Using cmd As DbCommand = GetNewCommand(SQLAddDeviceCommand, conn)
                        cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, siteID))
                        cmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                        Using cmdAdapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            ' The device rows land directly in the result table, each already
                            ' carrying its RowType category.
                            cmdAdapter.Fill(ReturnDataTable)
                        End Using
                    End Using

                    Using cmd As DbCommand = GetNewCommand(SQLAddEventsCommand, conn)
                        cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, siteID))
                        cmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                        Using cmdAdapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            ' The event query has its own column set (Name, Name2), so it fills
                            ' the side table instead of the result table.
                            cmdAdapter.Fill(extraRowsDT)
                        End Using
                    End Using

                End Using


                ' Header rows use RowTypes just below their data so the sort places them first.
                ' Section title 1 precedes categories 10 to 70, and each category gets a
                ' column-header row one less than its RowType, e.g. 19 ("Reader", "ACU") precedes
                ' reader rows at 20. Headers appear only when their category has rows.
                If ReturnDataTable.Select("RowType >= 10 AND RowType <= 70").Count > 0 Then AddRow(ReturnDataTable, 1, "TimeZoneAssignment", String.Empty, String.Empty)
                If ReturnDataTable.Select("RowType = 10").Count > 0 Then AddRow(ReturnDataTable, 9, String.Empty, "Door", "ACU")
                If ReturnDataTable.Select("RowType = 20").Count > 0 Then AddRow(ReturnDataTable, 19, String.Empty, "Reader", "ACU")
                If ReturnDataTable.Select("RowType = 30").Count > 0 Then AddRow(ReturnDataTable, 29, String.Empty, "AuxiliaryOutput", "ACU")
                If ReturnDataTable.Select("RowType = 40").Count > 0 Then AddRow(ReturnDataTable, 39, String.Empty, "Input", "ACU")
                If ReturnDataTable.Select("RowType = 50").Count > 0 Then AddRow(ReturnDataTable, 49, String.Empty, "IOCBInput", "ACU")
                If ReturnDataTable.Select("RowType = 60").Count > 0 Then AddRow(ReturnDataTable, 59, String.Empty, "IOCBOutput", "ACU")
                If ReturnDataTable.Select("RowType = 70").Count > 0 Then AddRow(ReturnDataTable, 69, String.Empty, "Floor", "Bank")
                ' Categories 80 to 110 each get their own section title, three below the data (77,
                ' 87, 97, 107), plus a column header one below it, so each forms a separate block
                ' in the report.
                If ReturnDataTable.Select("RowType = 80").Count > 0 Then
                    AddRow(ReturnDataTable, 77, "DoorGroupAccess", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 79, String.Empty, "Group", "Reader")
                End If
                If ReturnDataTable.Select("RowType = 90").Count > 0 Then
                    AddRow(ReturnDataTable, 87, "ElevatorGroupAccess", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 89, String.Empty, "Group", "Floor")
                End If
                If ReturnDataTable.Select("RowType = 100").Count > 0 Then
                    AddRow(ReturnDataTable, 97, "DualCustody", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 99, String.Empty, "Door", "ACU")
                End If
                If ReturnDataTable.Select("RowType = 110").Count > 0 Then
                    AddRow(ReturnDataTable, 107, "Present3", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 109, String.Empty, "Reader", "ACU")
                End If

                ' Event settings get title row 115 and an all-empty row 116. Each event then gets
                ' its own RowType starting at 118, in steps of two. Since the view sorts by
                ' RowType first, these increasing values keep the query's name order: three events
                ' become 118, 120 and 122.
                If extraRowsDT.Rows.Count > 0 Then
                    AddRow(ReturnDataTable, 115, "EventSettings", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 116, String.Empty, String.Empty, String.Empty)

                    Dim newRow As DataRow
                    Dim rowType As Integer = 118

                    For Each row As DataRow In extraRowsDT.Rows
                        newRow = ReturnDataTable.NewRow
                        newRow("RowType") = rowType
                        newRow("Name") = row("Name")
                        ' Name2 holds an action-kind key such as "EmailAction", so it is
                        ' translated here. Name is the user-defined setting name and is copied as
                        ' is.
                        newRow("Name2") = GetResource(row("Name2"))
                        ReturnDataTable.Rows.Add(newRow)

                        rowType += 2
                    Next
                End If
            ' For this schedule type, RowType 4 rows pair a door with a group that has access
            ' through it, and RowType 8 rows name door groups using the schedule. Header rows 1/3
            ' and 5/7 sort just before them.
            Case Enums.ScheduleTypes.EPlexSchedule

                Dim SQLAddDevicesCommand As String = "SELECT 4 AS RowType, '' AS AssignedTo, EPlexDoor.Name, '#'+FORMAT([Group].Number, '000')+' - '+[Group].Name AS Name2" &
                                                        " FROM EPlexGroupAccessLevel JOIN EPlexDoor ON EPlexGroupAccessLevel.EPlexDoor_ID = EPlexDoor.ID" &
                                                        " JOIN [Group] ON EPlexGroupAccessLevel.Group_ID = [Group].ID" &
                                                        " WHERE EPlexGroupAccessLevel.TimeZone_ID = @TimeZone_ID"

                ' This query returns only three columns, so Name2 stays null for door group rows.
                Dim SQLAddGroupsCommand As String = "SELECT 8 AS RowType, '' AS AssignedTo, DoorGroup.Name" &
                                                        " FROM DoorGroupSchedules" &
                                                        " JOIN DoorGroup ON DoorGroupSchedules.DoorGroup_ID = DoorGroup.ID" &
                                                        " WHERE TimeZone_ID = @TimeZone_ID"

                ' Neither query here takes @Site_ID; rows are selected only by time zone. Both
                ' fill the same result table.
                Using conn As DbConnection = GetNewConnection()
                    If Not OpenConnection(conn) Then Return Nothing

                    Using cmd As DbCommand = GetNewCommand(SQLAddDevicesCommand, conn)
                        cmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                        Using cmdAdapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            cmdAdapter.Fill(ReturnDataTable)
                        End Using
                    End Using

                    Using cmd As DbCommand = GetNewCommand(SQLAddGroupsCommand, conn)
                        cmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                        Using cmdAdapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            cmdAdapter.Fill(ReturnDataTable)
                        End Using
                    End Using

                End Using

                ' A section title and a column-header row are added only when the matching data
                ' rows exist.
                If ReturnDataTable.Select("RowType=4").Count > 0 Then
                    AddRow(ReturnDataTable, 1, "EPlexGroupAccessLevel", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 3, String.Empty, "EPlexDoor", "EPlexDoorGroup")
                End If

                If ReturnDataTable.Select("RowType=8").Count > 0 Then
                    AddRow(ReturnDataTable, 5, "EPlexDoorGroupSchedule", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 7, String.Empty, "EPlexDoorGroup", String.Empty)
                End If

            Case Enums.ScheduleTypes.BestSchedule

                ' A single union returns group access rows tagged 10 and door-group schedule-mode
                ' rows tagged 20, the latter with an empty Name2.
                Dim SQLAddDevicesCommand As String = "SELECT 10 AS RowType, '' AS AssignedTo, BestDoor.Name, '#'+FORMAT([Group].Number, '000')+' - '+[Group].Name AS Name2" &
                                                        " FROM BestGroupAccessLevel JOIN BestDoor ON BestGroupAccessLevel.BestDoor_ID = BestDoor.ID" &
                                                        " JOIN [Group] ON BestGroupAccessLevel.Group_ID = [Group].ID" &
                                                        " WHERE BestGroupAccessLevel.TimeZone_ID = @TimeZone_ID" &
                                                        " UNION " &
                                                        "SELECT 20, '', BestDoorGroup.Name, ''" &
                                                        " FROM BestDoorGroupScheduleMode" &
                                                        " JOIN BestDoorGroup ON BestDoorGroupScheduleMode.BestDoorGroup_ID = BestDoorGroup.ID" &
                                                        " WHERE TimeZone_ID = @TimeZone_ID "

                Using conn As DbConnection = GetNewConnection()
                    If Not OpenConnection(conn) Then Return Nothing

                    Using cmd As DbCommand = GetNewCommand(SQLAddDevicesCommand, conn)
                        cmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                        Using cmdAdapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            cmdAdapter.Fill(ReturnDataTable)
                        End Using
                    End Using

                End Using

                ' Titles at 7 and 17 and column headers at 9 and 19 sort directly before their
                ' data rows at 10 and 20.
                If ReturnDataTable.Select("RowType = 10").Count > 0 Then
                    AddRow(ReturnDataTable, 7, "BestGroupAccessLevels", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 9, String.Empty, "BestDoor", "BestDoorGroup")
                End If


                If ReturnDataTable.Select("RowType = 20").Count > 0 Then
                    AddRow(ReturnDataTable, 17, "BestDoorGroupScheduleMode", String.Empty, String.Empty)
                    AddRow(ReturnDataTable, 19, String.Empty, "BestDoorGroup", String.Empty)
                End If

        End Select

        'Sort data and return dataview
        Return New DataView(ReturnDataTable) With {.Sort = "RowType ASC, Name ASC"}

    End Function

    ''' <summary>
    ''' Appends one header row with the given RowType. All three text values are passed through
    ''' Utils.GetResource as keys, String.Empty included, so headers appear in the user's language.
    ''' The row's position in the table does not matter, because TimeZoneAssignment returns a view
    ''' sorted by RowType.
    ''' </summary>
    Private Shared Sub AddRow(ByRef dt As DataTable, rowType As Integer, assignedTo As String, name As String, name2 As String)
        Dim newRow = dt.NewRow
        newRow("RowType") = rowType

        newRow("AssignedTo") = Utils.GetResource(assignedTo)
        newRow("Name") = Utils.GetResource(name)
        newRow("Name2") = Utils.GetResource(name2)
        dt.Rows.Add(newRow)
    End Sub

End Class
End Namespace
