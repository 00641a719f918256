' Gathers everything a site setup or disaster recovery report prints into one DataSet by running
' fixed SQL queries, each keyed only on the site ID. One connection is opened for the whole call.
' The Site table is filled first, and then each group of queries runs only when its Boolean flag,
' and for EPlex and Best data an application setting, asks for it. Most tables are filled straight
' from a data adapter. The Holidays table is built row by row, because its observed-day text and
' recurrence label are computed in code. Related tables carry matching ID columns (PanelID,
' BankID, GroupID, TimeZoneID, ReaderID) so the report can pair parent and child rows.
Imports System.Drawing.Printing
Imports Valvivio.ApplicationSettings
Imports Valvivio.ApplicationSettings.AppSettings
Imports Valvivio.Engines
Imports Valvivio.Engines.BestEngine
Imports Valvivio.Enums
Imports Microsoft.Win32
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Valvivio.Engines.SynapseEngine

Namespace DAL

  Partial Friend Class CreateReport

#Region "Site Setup and Disaster Recovery"


    ''' <summary>
    ''' This function will return all relevent information for the Setup report
    ''' </summary>
    ''' <param name="siteID">The ID of the site this report is for.</param>
    Friend Shared Function SiteSetup(ByVal siteID As Guid, ByVal usersSelected As Boolean, ByVal panelsSelected As Boolean, _
                                     ByVal doorsSelected As Boolean, ByVal readersSelected As Boolean, ByVal auxiliaryOutputsSelected As Boolean, _
                                     ByVal inputsSelected As Boolean, ByVal iocbInputsSelected As Boolean, ByVal iocbOutputsSelected As Boolean, _
                                     ByVal iocbRulesSelected As Boolean, ByVal globalIOsSelected As Boolean, _
                                     ByVal banksSelected As Boolean, ByVal schedulesSelected As Boolean, ByVal doorSchedulesSelected As Boolean, _
                                     ByVal readerSchedulesSelected As Boolean, ByVal auxiliaryOutputSchedulesSelected As Boolean, _
                                     ByVal inputSchedulesSelected As Boolean, ByVal iocbInputSchedulesSelected As Boolean, ByVal iocbOutputSchedulesSelected As Boolean, _
                                     ByVal floorSchedulesSelected As Boolean, ByVal groupsSelected As Boolean, ByVal doorGALsSelected As Boolean, _
                                     ByVal elevatorGALsSelected As Boolean, ByVal present3Selected As Boolean, ByVal holidaysSelected As Boolean) As DataSet

      ' The left joins keep a site with no default time zone or no image. A site with several
      ' ImageLookup rows gives one row per image.
      Const SITE_SQL As String = _
          "SELECT [Site].*, TimeZone.Name AS TimeZoneName, ValvivioImage.Contents " & _
          "FROM [Site] " & _
          "LEFT JOIN TimeZone ON TimeZone.ID = [Site].DefaultTimeZone_ID " & _
          "LEFT JOIN ImageLookup ON ImageLookup.ObjectID = [Site].ID " & _
          "LEFT JOIN ValvivioImage ON ValvivioImage.ID = ImageLookup.ValvivioImage_ID " & _
          "WHERE [Site].ID = @ID"

      ' The role filter sits in the ON clause rather than the WHERE clause, so users with neither
      ' Master nor Administrator still appear, with a null Role. A user holding both roles appears
      ' twice.
      Const USERS_SQL As String = _
          "SELECT ValvivioPrincipal.*, ValvivioPrincipalRoles.Role " & _
          "FROM ValvivioPrincipal " & _
          "INNER JOIN ValvivioPrincipalSites ON ValvivioPrincipalSites.ValvivioPrincipal_ID = ValvivioPrincipal.ID " & _
          "LEFT OUTER JOIN ValvivioPrincipalRoles ON ValvivioPrincipalRoles.ValvivioPrincipal_ID = ValvivioPrincipal.ID AND " & _
          "     (ValvivioPrincipalRoles.Role ='Master' OR ValvivioPrincipalRoles.Role ='Administrator') " & _
          "WHERE ValvivioPrincipalSites.Site_ID = @ID AND ValvivioPrincipal.Deleted = 0"

      ' Panel, AntiPassback and CommunicationServers are selected with *, so shared column names
      ' such as ID or Name come back twice. The aliases PanelID, MasterSerialNumber and CommsName
      ' give the report names that are unambiguous. The self join on p looks up the serial number
      ' of the panel named in CommsMasterPanel_ID. That value is null when the panel has no comms
      ' master.
      Const PANELS_SQL As String = _
          "SELECT Panel.*, Panel.ID AS PanelID, p.SerialNumber AS MasterSerialNumber, AntiPassback.*, CommunicationServers.*, CommunicationServers.Name AS CommsName " & _
          "FROM Panel " & _
          "LEFT OUTER JOIN ACU ON ACU.Panel_ID = Panel.ID " & _
          "LEFT OUTER JOIN AntiPassback ON AntiPassback.ID = ACU.AntiPassback_ID " & _
          "LEFT OUTER JOIN Panel p ON p.ID = Panel.CommsMasterPanel_ID " & _
          "LEFT OUTER JOIN CommunicationServers ON CommunicationServers.ID = Panel.CommsLocation " & _
          "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
          "ORDER BY CommunicationServers.ID, CommsIPAddress, CommsPort, Panel.Name"

      ' Follows group to anti-passback to ACU to panel. The PanelID column lets each executive
      ' group row be matched to its row in the Panels table. A group linked to several panels
      ' appears once per panel.
      Const EXECUTIVEGROUPS_SQL As String = _
          "SELECT [Group].Number, [Group].Name, Panel.ID AS PanelID " & _
          "FROM [Group] " & _
          "INNER JOIN AntiPassbackGroups ON AntiPassbackGroups.Group_ID = [Group].ID " & _
          "INNER JOIN AntiPassback ON AntiPassback.ID = AntiPassbackGroups.AntiPassback_ID " & _
          "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " & _
          "INNER JOIN Panel ON Panel.ID = ACU.Panel_ID " & _
          "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
          "ORDER BY [Group].Number"

      ' The inner join on TimeZone drops any door whose TimeZone_ID has no match. The two
      ' AuxiliaryOutput joins are aliased FEO and DHO so the forced-entry and held-open output
      ' names land in separate columns, and either is null when unset.
      Const DOORS_SQL As String = _
          "SELECT Door.*, Panel.Name AS PanelName, FEO.Name as FEOName, DHO.Name AS DHOName, [TimeZone].Name AS TimeZoneName " & _
          "FROM Door " & _
          "INNER JOIN Panel ON Panel.ID = Door.Panel_ID " & _
          "INNER JOIN [TimeZone] ON [TimeZone].ID = Door.TimeZone_ID " & _
          "LEFT OUTER JOIN AuxiliaryOutput DHO ON DHO.ID = Door.DoorHeldOpenOutput_ID " & _
          "LEFT OUTER JOIN AuxiliaryOutput FEO ON FEO.ID = Door.ForcedEntryOutput_ID " & _
          "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
          "ORDER BY Panel.Name, Door.Number"

      ' Both the EPlex door and its door group must be undeleted. A door with no gateway is still
      ' listed, with a null GatewayName.
      Const EPLEXDOOR_SQL As String = _
          "SELECT EPlexDoor.*, DoorGroup.Name AS DG_Name, Gateway.Name AS GatewayName " & _
          "FROM EPlexDoor " & _
          "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
          "LEFT JOIN Gateway ON Gateway.ID = EPlexDoor.Gateway_ID " & _
          "WHERE DoorGroup.Site_ID = @ID AND EPlexDoor.Deleted = 0 AND DoorGroup.Deleted = 0 " & _
          "ORDER BY DoorGroup.Name, EPlexDoor.Name"

      ' Lists only undeleted Best doors whose undeleted group belongs to this site, sorted by
      ' group name and then door name.
      Const BESTDOORS_SQL As String = _
        "SELECT BestDoor.*, BestDoorGroup.Name AS BestDoorGroupName " & _
        "FROM BestDoor " & _
        "JOIN BestDoorGroup ON BestDoor.BestDoorGroup_ID = BestDoorGroup.ID " & _
        "WHERE BestDoorGroup.Deleted = 0 AND BestDoor.Deleted = 0 AND BestDoorGroup.Site_ID = @ID " & _
        "ORDER BY BestDoorGroup.Name, BestDoor.Name"

      ' DG_Name matches the alias used in the EPlex door query, so the report can use the same
      ' column name for both.
      Const DOORGROUPS_SQL As String = _
        "SELECT ID, Name AS DG_Name " & _
        "FROM DoorGroup " & _
        "WHERE Deleted = 0 AND Site_ID = @ID " & _
        "ORDER BY Name "

      ' DGS.* carries DoorGroup_ID, which the report can pair with the ID column of the DoorGroups
      ' table. A schedule whose time zone is missing is dropped by the inner join.
      Const DOORGROUPSCHED_SQL As String = _
        "SELECT TZ.Name AS TZ_Name, DGS.* " & _
        "FROM DoorGroup DG " & _
        "INNER JOIN DoorGroupSchedules DGS ON DGS.DoorGroup_ID = DG.ID " & _
        "INNER JOIN [TimeZone] TZ ON TZ.ID = DGS.TimeZone_ID " & _
        "WHERE DG.Deleted = 0 AND DG.Site_ID = @ID " & _
        "ORDER BY DG.Name, TZ.Name"


      ' Produces one row per schedule mode of each undeleted Best door group of this site,
      ' together with the group's ID and name and the name of the time zone.
      Const BGS_SQL As String = _
        "SELECT BestDoorGroupScheduleMode.*, BestDoorGroup.ID, BestDoorGroup.Name, [TimeZone].Name AS TimeZoneName " & _
        "FROM BestDoorGroup " & _
        "INNER JOIN BestDoorGroupScheduleMode ON BestDoorGroupScheduleMode.BestDoorGroup_ID = BestDoorGroup.ID " & _
        "INNER JOIN [TimeZone]  ON [TimeZone].ID = BestDoorGroupScheduleMode.TimeZone_ID " & _
        "WHERE BestDoorGroup.Deleted = 0 AND BestDoorGroup.Site_ID = @ID " & _
        "ORDER BY BestDoorGroup.Name, [TimeZone].Name"


      ' The left joins through DoorReaders keep readers that are not attached to a door, with a
      ' null DoorName. A reader on more than one door appears once per door. ReaderID gives the
      ' report a stable key next to Reader.*.
      Const READERS_SQL As String = _
        "SELECT Reader.*, Reader.ID AS ReaderID, Reader.TimeZone_ID, Door.Name AS DoorName, Panel.Name AS PanelName, [TimeZone].Name AS TimeZoneName " & _
        "FROM Reader " & _
        "LEFT JOIN DoorReaders ON DoorReaders.Reader_ID = Reader.ID " & _
        "LEFT JOIN Door ON Door.ID = DoorReaders.Door_ID " & _
        "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
        "INNER JOIN [TimeZone] ON [TimeZone].ID = Reader.TimeZone_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
        "ORDER BY Panel.Name, Reader.Number"

      ' Lists the auxiliary outputs on this site's undeleted panels, sorted by panel name and then
      ' output number. An output whose time zone is missing is dropped.
      Const AUXILIARYOUTPUTS_SQL As String = _
        "SELECT AuxiliaryOutput.*, Panel.Name AS PanelName, [TimeZone].Name AS TimeZoneName " & _
        "FROM AuxiliaryOutput " & _
        "INNER JOIN Panel ON Panel.ID = AuxiliaryOutput.Panel_ID " & _
        "INNER JOIN [TimeZone] ON [TimeZone].ID = AuxiliaryOutput.TimeZone_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
        "ORDER BY Panel.Name, AuxiliaryOutput.Number"

      ' Starts from Panel and inner-joins Input, so only inputs on this site's undeleted panels
      ' are listed. The assigned output is a left join: an input with no output gets null
      ' OutputNumber and OutputName.
      Const INPUTS_SQL As String = _
        "SELECT Input.*, AuxiliaryOutput.Number AS OutputNumber, AuxiliaryOutput.Name AS OutputName, Panel.Name AS PanelName, [TimeZone].Name AS TimeZoneName " & _
        "FROM Panel " & _
        "INNER JOIN Input ON Input.Panel_ID = Panel.ID " & _
        "LEFT OUTER JOIN AuxiliaryOutput ON AuxiliaryOutput.ID = Input.AssignedOutput_ID " & _
        "INNER JOIN [TimeZone] ON [TimeZone].ID = Input.TimeZone_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
        "ORDER BY Panel.Name, Input.Number"

      ' Produces one IOCB table that serves both the IOCB input and IOCB output sections of the
      ' report.
      Const IOCBS_SQL As String = _
        "SELECT IOCB.*, Panel.Name AS PanelName, [TimeZone].Name AS TimeZoneName " & _
        "FROM IOCB " & _
        "INNER JOIN Panel ON Panel.ID = IOCB.Panel_ID " & _
        "INNER JOIN [TimeZone] ON [TimeZone].ID = IOCB.TimeZone_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
        "ORDER BY Panel.Name, IOCB.Number"

      ' Each correlated subquery turns one IOCB ID on the rule into that IOCB's name. The extra
      ' inner join on the primary input is there to sort by IOCB number, and it also drops rules
      ' with no matching primary input.
      Const IOCBRULES_SQL As String = _
        "SELECT IOCBRule.InputOperator, IOCBRule.Mode, Panel.Name, " & _
        "(SELECT IOCB.Name FROM IOCB WHERE IOCB.ID = IOCBRule.PrimaryInput_ID) AS PIIOCB, " & _
        "(SELECT IOCB.Name FROM IOCB WHERE IOCB.ID = IOCBRule.SecondaryInput_ID) AS SIIOCB, " & _
        "(SELECT IOCB.Name FROM IOCB WHERE IOCB.ID = IOCBRule.Output_ID) AS OutIOCB " & _
        "FROM IOCBRule " & _
        "INNER JOIN Panel ON Panel.ID = IOCBRule.Panel_ID " & _
        "INNER JOIN IOCB ON IOCB.ID = IOCBRule.PrimaryInput_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
        "ORDER BY Panel.Name, IOCB.Number"

      ' Input_ID can match a door, an IOCB or an input, and Output_ID can match an IOCB or an
      ' auxiliary output. One subquery per target table returns the name where the ID matches and
      ' null elsewhere, so each row fills only the columns for the objects it refers to. Both the
      ' input panel and the output panel must be undeleted.
      Const GLOBALIOS_SQL As String = _
        "SELECT Panel.Name as PanelName, PanelOut.Name AS PanelOutName, " & _
        "(SELECT Door.Name FROM Door WHERE IORule.Input_ID = Door.ID) AS DoorName, " & _
        "(SELECT IOCB.Name FROM IOCB WHERE IORule.Input_ID = IOCB.ID) AS IOCBInName, " & _
        "(SELECT Input.Name FROM Input WHERE IORule.Input_ID = Input.ID) AS InputName, " & _
        "(SELECT IOCB.Name FROM IOCB WHERE IORule.Output_ID = IOCB.ID) AS IOCBOutName, " & _
        "(SELECT AuxiliaryOutput.Name FROM AuxiliaryOutput WHERE IORule.Output_ID = AuxiliaryOutput.ID) AS AOName " & _
        "FROM IORule " & _
        "INNER JOIN Panel ON Panel.ID = IORule.Panel_ID " & _
        "INNER JOIN Panel PanelOut ON PanelOut.ID = IORule.OutputPanel_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 AND PanelOut.Deleted = 0 " & _
        "ORDER BY Panel.Name, PanelOut.Name"

      ' BankID is the key the BankFloors and BankECUs tables use to attach to each bank.
      Const BANKS_SQL As String = _
          "SELECT Bank.Name, Bank.ID AS BankID " & _
          "FROM Bank " & _
          "WHERE Site_ID = @ID AND Bank.Deleted = 0 " & _
          "ORDER BY Bank.Name"

      ' A bank with no floors gives no rows, and a floor is dropped if its time zone is missing.
      Const BANKFLOORS_SQL As String = _
          "SELECT Bank.ID AS BankID, Bank.Name AS BankName, [Floor].*, [TimeZone].Name AS TimeZoneName " & _
          "FROM Bank " & _
          "INNER JOIN BankFLoors ON BankFLoors.Bank_ID = Bank.ID " & _
          "INNER JOIN [Floor] ON [Floor].ID = BankFloors.Floor_ID " & _
          "INNER JOIN [TimeZone] ON [TimeZone].ID = [Floor].TimeZone_ID " & _
          "WHERE Bank.Site_ID = @ID AND Bank.Deleted = 0 " & _
          "ORDER BY Bank.Name, [Floor].Number"

      ' Only ECUs that are not deleted are listed. Panel.Type is aliased PanelType so it stays
      ' distinct from any other column called Type.
      Const BANKECUS_SQL As String = _
        "SELECT Panel.Name, Panel.SerialNumber, Panel.[Type] AS PanelType, Bank.ID AS BankID " & _
        "FROM Bank " & _
        "INNER JOIN ECU ON ECU.Bank_ID = Bank.ID " & _
        "INNER JOIN Panel ON Panel.ID = ECU.Panel_ID " & _
        "WHERE Bank.Site_ID = @ID AND Bank.Deleted = 0 AND ECU.Deleted = 0 " & _
        "ORDER BY Bank.Name, Panel.Name"

      ' The left join on Schedule keeps time zones that have no schedule entries, as one row with
      ' null schedule columns. A time zone with several entries gives one row per entry.
      ' TimeZoneID is the key the ScheduleFPI table uses.
      Const SCHEDULES_SQL As String = _
          "SELECT TimeZone.Name AS TimeZoneName, TimeZone.ID AS TimeZoneID, TimeZone.[Type], Schedule.* " & _
          "FROM TimeZone JOIN SiteTimeZones ON TimeZone.ID = SiteTimeZones.TimeZone_ID " & _
          "LEFT JOIN Schedule ON TimeZone.ID = Schedule.TimeZone_ID " & _
          "WHERE TimeZone.Deleted = 0 AND SiteTimeZones.Site_ID = @ID " & _
          "ORDER BY TimeZone.[Type], TimeZone.Name"

      ' Ties each first-person-in reader to its door and panel. Readers not attached to a door
      ' drop out, because every join here is an inner join.
      Const SCHEDULES_FIRSTPERSONIN_SQL As String = _
        "SELECT FirstPersonIn.TimeZone_ID AS TimeZoneID, Door.[Name] AS DoorName, Reader.Direction, Panel.[Name] AS PanelName " & _
        "FROM FirstPersonIn JOIN SiteTimeZones ON FirstPersonIn.TimeZone_ID = SiteTimeZones.TimeZone_ID " & _
        "JOIN DoorReaders ON DoorReaders.Reader_ID = FirstPersonIn.Reader_ID JOIN Door ON Door.ID = DoorReaders.Door_ID " & _
        "JOIN Reader ON Reader.ID = DoorReaders.Reader_ID JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
        "WHERE SiteTimeZones.Site_ID = @ID " & _
        "ORDER BY FirstPersonIn.TimeZone_ID, Panel.[Name], Door.[Name], Reader.Direction"

      ' SELECT * also returns the SiteGroups columns. Only groups marked Active = 1 are listed.
      Const GROUPS_SQL As String = _
        "SELECT * FROM [Group] " & _
          "INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID " & _
          "WHERE SiteGroups.Site_ID = @ID AND [Group].Active = 1 " & _
          "ORDER BY [Group].Name"

      ' This smaller group list is the parent for the GAL tables, which join to it through
      ' GroupID.
      Const GROUPS_GC_SQL As String = _
       "SELECT [Group].ID AS GroupID, [Group].Name, [Group].Number, [Group].IsEPlex " & _
       "FROM [Group] " & _
       "INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID " & _
       "WHERE SiteGroups.Site_ID = @ID AND [Group].Active = 1 " & _
       "ORDER BY [Group].Name"


      ' Left joins keep an access level whose reader, panel or time zone is missing, with nulls in
      ' those columns. The DoorName subquery finds the door through DoorReaders, and gives null
      ' for a reader that is on no door.
      Const GAL_READERS_SQL As String = _
        "SELECT DGAL.Group_ID AS GroupID, Reader.Number, Reader.Direction, Panel.Name AS PanelName, TimeZone.Name AS TimeZoneName, DGAL.TimeZone_ID, " & _
        "(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID WHERE Reader.ID = DGAL.Reader_ID) AS DoorName " & _
        "FROM DoorGroupAccessLevel DGAL " & _
        "LEFT JOIN Reader ON Reader.ID = DGAL.Reader_ID " & _
        "LEFT JOIN Panel ON Panel.ID =  Reader.Panel_ID " & _
        "LEFT JOIN TimeZone ON TimeZone.ID = DGAL.TimeZone_ID " & _
        "WHERE DGAL.Site_ID = @ID " & _
        "ORDER BY Panel.Name, Reader.Number"

      ' Returns one row per EPlex access level of this site, with the door, door group and time
      ' zone names. Each name is null when its link is missing.
      Const GAL_EPLEX_SQL As String = _
        "SELECT EPGAL.Group_ID AS GroupID, EPlexDoor.Name, DoorGroup.Name AS DG_Name, TimeZone.Name AS TimeZoneName, EPGAL.TimeZone_ID " & _
        "FROM EPlexGroupAccessLevel EPGAL " & _
        "LEFT JOIN EPlexDoor ON EPlexDoor.ID = EPGAL.EPlexDoor_ID " & _
        "LEFT JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
        "LEFT JOIN TimeZone ON TimeZone.ID = EPGAL.TimeZone_ID " & _
        "WHERE EPGAL.Site_ID = @ID " & _
        "ORDER BY DoorGroup.Name, EPlexDoor.Name"

      ' Returns one row per Best access level of this site, keyed by GroupID. Left joins keep
      ' entries whose door, door group or time zone is missing.
      Const GAL_BEST_SQL As String = _
        "SELECT BGAL.Group_ID AS GroupID, BestDoor.Name, BestDoorGroup.Name AS BestDoorGroupName, TimeZone.Name AS TimeZoneName, BGAL.TimeZone_ID " & _
        "FROM BestGroupAccessLevel BGAL " & _
        "LEFT JOIN BestDoor ON BestDoor.ID = BGAL.BestDoor_ID " & _
        "LEFT JOIN BestDoorGroup ON BestDoorGroup.ID =  BestDoor.BestDoorGroup_ID " & _
        "LEFT JOIN TimeZone ON TimeZone.ID = BGAL.TimeZone_ID " & _
        "WHERE BGAL.Site_ID = @ID " & _
        "ORDER BY BestDoorGroup.Name, BestDoor.Name"

      ' A floor that belongs to several banks appears once per bank, and a floor in no bank gets a
      ' null BankName.
      Const GAL_ELEVATOR_SQL As String = _
    "SELECT EGAL.Group_ID AS GroupID, [Floor].Number, [Floor].Name, TimeZone.Name AS TimeZoneName, EGAL.TimeZone_ID, Bank.Name AS BankName " & _
    "FROM ElevatorGroupAccessLevel EGAL " & _
    "LEFT JOIN [Floor] ON [Floor].ID = EGAL.Floor_ID " & _
    "LEFT JOIN BankFloors ON BankFloors.Floor_ID = [Floor].ID " & _
    "LEFT JOIN Bank ON Bank.ID = BankFloors.Bank_ID " & _
    "LEFT JOIN TimeZone ON TimeZone.ID = EGAL.TimeZone_ID " & _
    "WHERE EGAL.Site_ID = @ID " & _
    "ORDER BY Bank.Name, [Floor].Number"

      ' Only readers that have a Present3 record and are attached to a door are listed. ReaderID
      ' is the key for the other three P3 tables.
      Const P3READERS_SQL As String = _
        "SELECT Reader.ID AS ReaderID, Reader.Number, Reader.Direction, Door.Name AS DoorName, Panel.Name AS PanelName, Present3.Mode " & _
        "FROM Reader " & _
        "INNER JOIN DoorReaders ON DoorReaders.Reader_ID = Reader.ID " & _
        "INNER JOIN Door ON Door.ID = DoorReaders.Door_ID " & _
        "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
        "INNER JOIN Present3 ON Present3.ID = Reader.Present3_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
        "ORDER BY Panel.Name, Reader.Number"


      ' Has no filter on the Present3 record itself, so each reader's Present3 groups come through
      ' its Present3_ID. The rows are sorted by type and then group number, not by reader.
      Const P3GROUPS_SQL As String = _
        "SELECT Reader.ID as ReaderID, [Group].Number, [Group].Name, Present3Groups.Type " & _
        "FROM Reader " & _
        "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
        "INNER JOIN Present3Groups ON Present3Groups.Present3_ID = Reader.Present3_ID " & _
        "INNER JOIN [Group] ON [Group].ID = Present3Groups.Group_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
        "ORDER BY Present3Groups.Type, [Group].Number"

      ' Has no ORDER BY, so rows come back in whatever order the server returns them.
      Const P3TIMEZONES_SQL As String = _
        "SELECT Reader.ID as ReaderID, [TimeZone].Name AS TimeZoneName " & _
        "FROM Reader " & _
        "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
        "INNER JOIN Present3TimeZones ON Present3TimeZones.Present3_ID = Reader.Present3_ID " & _
        "INNER JOIN [TimeZone] ON [TimeZone].ID = Present3TimeZones.TimeZone_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0"

      ' IntrusionPanelName is null when the partition entry names no intrusion panel. Like the
      ' time zone query, it has no ORDER BY.
      Const P3PARTITIONS_SQL As String = _
        "SELECT Reader.ID as ReaderID, IntrusionPartition.Name AS PartitionName, p.Name AS IntrusionPanelName " & _
        "FROM Reader " & _
        "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
        "INNER JOIN Present3IntrusionPartitions ON Present3IntrusionPartitions.Present3_ID = Reader.Present3_ID " & _
        "INNER JOIN IntrusionPartition ON IntrusionPartition.ID = Present3IntrusionPartitions.IntrusionPartition_ID " & _
        "LEFT OUTER JOIN Panel p ON p.ID = Present3IntrusionPartitions.IntrusionPanel_ID " & _
        "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0"

      ' HolidayType, IncludeInBEST and IncludeInEPlex are listed before Holiday.* so they can be
      ' read by name. Rows are sorted by start date.
      Const HOLIDAYS_SQL As String = _
        "SELECT HolidayType, IncludeInBEST, IncludeInEPlex, Holiday.* " & _
        "FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " & _
        "WHERE SiteHolidays.Site_ID = @ID AND Holiday.Deleted = 0 " & _
        "ORDER BY Holiday.HolidayDate ASC"

      ' Each table exists only if its section ran, so code that reads this DataSet must handle
      ' missing tables. The Site table is present whenever the connection opens.
      Dim output As New DataSet

      ' The Using block closes and disposes the single connection shared by every query below,
      ' including the data reader used for holidays.
      Using cn As DbConnection = Common.GetNewConnection(True)

        ' When the connection cannot be opened, the result is Nothing rather than an empty
        ' DataSet, and callers must tell the two apart.
        If Common.OpenConnection(cn) = False Then Return Nothing

        'Add the site name to the dataset
        Using cmd As DbCommand = Common.GetNewCommand(SITE_SQL, cn)
          ' Every query binds the same @ID parameter as a uniqueidentifier, so siteID is the only
          ' input that filters rows.
          cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
          Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
            ' Fill creates the table under the given name when it does not exist yet. An unknown
            ' site ID therefore gives an empty Site table, not an error.
            adp.Fill(output, "Site")
          End Using
        End Using

        'Add the users if selected to the dataset
        If usersSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(USERS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              ' Runs only when the users section is selected, producing a Users table with one row
              ' per user and matching role.
              adp.Fill(output, "Users")
            End Using
          End Using
        End If


        'Add the panels dataset
        If panelsSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(PANELS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              ' When panels are selected, both the Panels table and the ExecutiveGroups table are
              ' filled.
              adp.Fill(output, "Panels")
            End Using
          End Using


          'Get the executive groups
          Using cmd As DbCommand = Common.GetNewCommand(EXECUTIVEGROUPS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              ' ExecutiveGroups is filled only together with Panels, because its rows are matched
              ' to panels through PanelID.
              adp.Fill(output, "ExecutiveGroups")
            End Using
          End Using
        End If

        'Add the doors dataset
        If doorsSelected OrElse doorSchedulesSelected Then
          ' The Doors table is needed both for the doors section and for door schedules, so it is
          ' loaded when either flag is set.
          Using cmd As DbCommand = Common.GetNewCommand(DOORS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "Doors")
            End Using
          End Using

          ' The EPlex queries run only when EPlexVisible is on and one of the door flags is set.
          ' In particular, GALEPlex is filled only when door GALs and at least one of doors or
          ' door schedules are selected.
          If Global.Valvivio.ApplicationSettings.AppSettings.EPlexVisible Then
            If doorsSelected Then
              Using cmd As DbCommand = Common.GetNewCommand(EPLEXDOOR_SQL, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                  ' The table name is spelled EPLexDoors, and the report must look it up with this
                  ' exact spelling.
                  adp.Fill(output, "EPLexDoors")
                End Using
              End Using
            End If

            If doorSchedulesSelected Then
              Using cmd As DbCommand = Common.GetNewCommand(DOORGROUPS_SQL, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                  ' DoorGroups and DoorGroupSchedules are loaded as a pair, so schedules can be
                  ' grouped under their door group by ID.
                  adp.Fill(output, "DoorGroups")
                End Using
              End Using

              Using cmd As DbCommand = Common.GetNewCommand(DOORGROUPSCHED_SQL, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                  adp.Fill(output, "DoorGroupSchedules")
                End Using
              End Using
            End If


            If doorGALsSelected Then
              Using cmd As DbCommand = Common.GetNewCommand(GAL_EPLEX_SQL, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                  ' The GALEPlex rows join to GALGroups through GroupID. GALGroups is filled
                  ' further down, under the door or elevator GAL flag.
                  adp.Fill(output, "GALEPlex")
                End Using
              End Using
            End If
          End If

          ' The Best sections follow the same pattern as the EPlex ones, gated by BestVisible
          ' inside the door block. GALBest is filled only when door GALs and a door or door
          ' schedule flag are all selected.
          If Global.Valvivio.ApplicationSettings.AppSettings.BestVisible Then
            If doorsSelected Then
              Using cmd As DbCommand = Common.GetNewCommand(BESTDOORS_SQL, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                  adp.Fill(output, "BestDoors")
                End Using
              End Using
            End If

            If doorSchedulesSelected Then
              Using cmd As DbCommand = Common.GetNewCommand(BGS_SQL, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                  adp.Fill(output, "BestDoorGroupSchedules")
                End Using
              End Using
            End If

            If doorGALsSelected Then
              Using cmd As DbCommand = Common.GetNewCommand(GAL_BEST_SQL, cn)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                  adp.Fill(output, "GALBest")
                End Using
              End Using
            End If
          End If

        End If

        ' A single Readers table serves both the readers section and the reader schedules section.
        If readersSelected OrElse readerSchedulesSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(READERS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "Readers")
            End Using
          End Using
        End If


        ' A single AuxiliaryOutputs table serves both the outputs section and the output schedules
        ' section.
        If auxiliaryOutputsSelected OrElse auxiliaryOutputSchedulesSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(AUXILIARYOUTPUTS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "AuxiliaryOutputs")
            End Using
          End Using
        End If

        ' A single Inputs table serves both the inputs section and the input schedules section.
        If inputsSelected OrElse inputSchedulesSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(INPUTS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "Inputs")
            End Using
          End Using
        End If


        ' Any one of the four IOCB input or output flags loads the whole IOCBs table. The report
        ' must separate inputs from outputs itself.
        If iocbInputsSelected OrElse iocbInputSchedulesSelected Or iocbOutputsSelected OrElse iocbOutputSchedulesSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(IOCBS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "IOCBs")
            End Using
          End Using
        End If

        'Add the IOCB rules
        If iocbRulesSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(IOCBRULES_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "IOCBRules")
            End Using
          End Using
        End If

        'Add any global I/Os
        If globalIOsSelected Then
          ' Fills GlobalIOs only when global I/Os are selected. Each row names its input and
          ' output panels and whichever source and target objects matched.
          Using cmd As DbCommand = Common.GetNewCommand(GLOBALIOS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "GlobalIOs")
            End Using
          End Using
        End If

        ' BankFloors is loaded for either the banks section or floor schedules. Banks and BankECUs
        ' are loaded only when banks themselves are selected.
        If banksSelected OrElse floorSchedulesSelected Then
          If banksSelected Then
            'Add the banks dataset
            Using cmd As DbCommand = Common.GetNewCommand(BANKS_SQL, cn)
              cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
              Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                adp.Fill(output, "Banks")
              End Using
            End Using

            'Add the bank ECUs dataset
            Using cmd As DbCommand = Common.GetNewCommand(BANKECUS_SQL, cn)
              cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
              Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                adp.Fill(output, "BankECUs")
              End Using
            End Using
          End If


          'Add the bank floors dataset
          Using cmd As DbCommand = Common.GetNewCommand(BANKFLOORS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "BankFloors")
            End Using
          End Using
        End If

        'Add the schedules dataset
        If schedulesSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(SCHEDULES_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              ' Schedules and ScheduleFPI are always filled together, linked through TimeZoneID.
              adp.Fill(output, "Schedules")
            End Using
          End Using

          Using cmd As DbCommand = Common.GetNewCommand(SCHEDULES_FIRSTPERSONIN_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "ScheduleFPI")
            End Using
          End Using
        End If

        'Add the groups dataset
        If groupsSelected Then
          Using cmd As DbCommand = Common.GetNewCommand(GROUPS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              ' Fills Groups only when the groups section is selected. It is separate from the
              ' GALGroups list used by the GAL sections.
              adp.Fill(output, "Groups")
            End Using
          End Using
        End If

        'Add the door and elevator GALs
        If doorGALsSelected Or elevatorGALsSelected Then
          ' GALGroups is loaded whenever either kind of GAL is selected, because both the door and
          ' the elevator GAL tables hang off it by GroupID.
          Using cmd As DbCommand = Common.GetNewCommand(GROUPS_GC_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "GALGroups")
            End Using
          End Using

          If doorGALsSelected Then
            Using cmd As DbCommand = Common.GetNewCommand(GAL_READERS_SQL, cn)
              cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
              Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                adp.Fill(output, "GALReaders")
              End Using
            End Using
          End If

          If elevatorGALsSelected Then
            Using cmd As DbCommand = Common.GetNewCommand(GAL_ELEVATOR_SQL, cn)
              cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
              Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                ' GALFloors rows are keyed by GroupID and carry the bank name, so the report can
                ' place floors under each group and bank.
                adp.Fill(output, "GALFloors")
              End Using
            End Using
          End If
        End If


        ' The four Present3 tables are always filled together, and the last three join back to
        ' P3Readers through ReaderID.
        If present3Selected Then

          'Present3readers
          Using cmd As DbCommand = Common.GetNewCommand(P3READERS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "P3Readers")
            End Using
          End Using

          'Present3Groups
          Using cmd As DbCommand = Common.GetNewCommand(P3GROUPS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "P3Groups")
            End Using
          End Using

          'Present3TimeZones
          Using cmd As DbCommand = Common.GetNewCommand(P3TIMEZONES_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "P3TimeZones")
            End Using
          End Using

          'Present3Partitions
          Using cmd As DbCommand = Common.GetNewCommand(P3PARTITIONS_SQL, cn)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
            Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
              adp.Fill(output, "P3Partitions")
            End Using
          End Using

        End If


        If holidaysSelected Then

          ' The Holidays table is defined by hand because DayObserved and RecurrenceMode hold text
          ' computed in code, not the raw database values.
          Dim dt As New DataTable("Holidays")

          dt.Columns.Add(New DataColumn("DayObserved", GetType(String)))
          dt.Columns.Add(New DataColumn("Name", GetType(String)))
          dt.Columns.Add(New DataColumn("HolidayType", GetType(Integer)))
          dt.Columns.Add(New DataColumn("RecurrenceMode", GetType(String)))
          dt.Columns.Add(New DataColumn("IncludeInBEST", GetType(Boolean)))
          dt.Columns.Add(New DataColumn("IncludeInEPlex", GetType(Boolean)))

          ' The command is declared first and then handed to Using, so it is still disposed once
          ' the holiday rows have been read.
          Dim cmd As DbCommand = Common.GetNewCommand(HOLIDAYS_SQL, cn)

          Using cmd

            Dim recurrenceMode As HolidayRecurrenceMode

            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))

            ' A data reader is used instead of an adapter so each row can be converted while it is
            ' read. It must be closed before anything else runs on this connection.
            Using reader As DbDataReader = cmd.ExecuteReader
              ' When there are no holidays, the loop is skipped, but the empty Holidays table is
              ' still added below.
              If reader.HasRows Then
                Do While reader.Read

                  Dim newRow As DataRow = dt.NewRow

                  newRow.Item("Name") = reader.Item("Name")
                  ' The stored integer is cast to HolidayRecurrenceMode. A null RecurrenceMode
                  ' would make CInt throw and end the whole report.
                  recurrenceMode = CType(CInt(reader.Item("RecurrenceMode")), HolidayRecurrenceMode)
                  ' The report shows the text that Utils.GetEnumResource returns for the enum's
                  ' name, not the number.
                  newRow.Item("RecurrenceMode") = Utils.GetEnumResource(recurrenceMode.ToString)
                  ' The stored type is shifted up by one before display, so a stored 0 shows as 1
                  ' and a stored 2 shows as 3.
                  newRow.Item("HolidayType") = reader.Item("HolidayType") + 1

                  ' A recurrence mode other than the three handled here leaves DayObserved as
                  ' DBNull.
                  Select Case recurrenceMode

                    Case HolidayRecurrenceMode.Once
                      ' A null end date becomes Nothing, and CDate turns that into Date's default
                      ' value (midnight, 1 January of year 1). The Holiday helper therefore always
                      ' receives a Date.
                      newRow.Item("DayObserved") = Global.Valvivio.Holiday.GetObservedOnceDates(CDate(reader.Item("HolidayDate")), CDate(If(IsDBNull(reader.Item("HolidayEndDate")), Nothing, reader.Item("HolidayEndDate"))))
                    Case HolidayRecurrenceMode.Annually
                      newRow.Item("DayObserved") = Global.Valvivio.Holiday.GetObservedAnnualDates(CDate(reader.Item("HolidayDate")), CDate(If(IsDBNull(reader.Item("HolidayEndDate")), Nothing, reader.Item("HolidayEndDate"))))
                    Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                      ' Any null recurrence day, week or month is passed as -1, so the pattern
                      ' helper gets integers even for incomplete records.
                      newRow.Item("DayObserved") = Global.Valvivio.Holiday.GetObservedAnnualPatternDates(CInt(If(IsDBNull(reader.Item("RecurrenceDay")), -1, reader.Item("RecurrenceDay"))),
                                                                                         CInt(If(IsDBNull(reader.Item("RecurrenceWeek")), -1, reader.Item("RecurrenceWeek"))),
                                                                                         CInt(If(IsDBNull(reader.Item("RecurrenceMonth")), -1, reader.Item("RecurrenceMonth"))))

                  End Select

                  ' The two flags are copied as they are from the query's leading columns.
                  newRow.Item("IncludeInBEST") = reader.Item("IncludeInBEST")
                  newRow.Item("IncludeInEPlex") = reader.Item("IncludeInEPlex")

                  ' Rows are added in the query's date order, so the table keeps holidays sorted
                  ' by start date.
                  dt.Rows.Add(newRow)

                Loop
              End If
            End Using

          End Using

          ' The table is attached only after the reader and command are disposed, so it appears
          ' whenever holidays were selected, even with no rows.
          output.Tables.Add(dt)

        End If

      End Using

      ' Returns the filled DataSet. If the connection could not be opened, the method has already
      ' returned Nothing.
      Return output

    End Function

#End Region

  End Class

End Namespace
