' Records intrusion-panel events in the database and reads the list of panels to poll. Device
' lookups turn a panel ID plus a zone, partition or area number into a device row ID. UpdateStatus
' uses that ID to write DeviceStatus, and InsertAlarm uses it to fetch names, read transaction
' settings and insert an Alarm row. LoadICUList builds the array of panels this comms instance
' should poll, filtered by the shared NICCheckInactive flag and the instance's CommsID. Each
' method opens and closes its own connection from DAL.Common, and every method except the
' server-package one swallows errors, so a failed query ends the call quietly.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Math

Imports System.Data.SqlTypes

Partial Friend Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

    'Suspend the NIC check

    'This is used for the full database check

    'Comms_ID

    Public Sub UpdateStatus(ByVal currentstatus As Integer, ByVal Panel_ID As Guid, ByVal Device_Number As Integer, ByVal Type As Integer)
        ' Any exception during the device lookup jumps to ErrorHandler, which only exits, so the
        ' status update is skipped and the caller gets no signal.
        On Error GoTo ErrorHandler
        ' Guid.Empty stands for not found and stays that way when the lookup returns no row.
        Dim DeviceID As Guid = Guid.Empty

        Dim SQL As String
        Dim SQL_DeviceID As String

        ' Type 0 looks up a zone and 2 an area; every other value, including 1, falls through to
        ' the partition table.
        If Type = 0 Then 'Zone
            SQL_DeviceID = "SELECT IntrusionZone.ID FROM IntrusionZone WITH (NOLOCK) INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = IntrusionZone.Panel_ID WHERE Panel.ID = @Panel_ID AND IntrusionZone.Number = @Number"


            ' Each lookup opens its own connection and closes it before the status update below
            ' opens another one.
            Using DB_Connection As DbConnection = DAL.Common.GetNewConnection()
                Using DB_Command As DbCommand = DAL.Common.GetNewCommand(SQL_DeviceID, DB_Connection)
                    DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Device_Number))

                    DB_Connection.Open()

                    Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader()
                        ' Only the first returned row is read, so if several rows match, the first
                        ' ID the server returns is used.
                        If DB_DataReader.HasRows = True Then
                            DB_DataReader.Read()
                            ' Item returns Object, and the assignment to a Guid relies on implicit
                            ' conversion.
                            DeviceID = DB_DataReader.Item("ID")
                        End If
                    End Using
                    DB_Connection.Close()
                End Using
            End Using

        ElseIf Type = 2 Then 'Area
            SQL_DeviceID = "SELECT IntrusionArea.ID FROM IntrusionArea WITH (NOLOCK) INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = IntrusionArea.Panel_ID WHERE Panel.ID = @Panel_ID AND IntrusionArea.Number = @Number"

            Using DB_Connection As DbConnection = DAL.Common.GetNewConnection()
                Using DB_Command As DbCommand = DAL.Common.GetNewCommand(SQL_DeviceID, DB_Connection)
                    DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Device_Number))

                    DB_Connection.Open()

                    Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader()
                        If DB_DataReader.HasRows = True Then
                            DB_DataReader.Read()
                            DeviceID = DB_DataReader.Item("ID")
                        End If
                    End Using
                    DB_Connection.Close()
                End Using
            End Using
        Else                 'partition
            SQL_DeviceID = "SELECT IntrusionPartition.ID FROM IntrusionPartition WITH (NOLOCK) INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = IntrusionPartition.Panel_ID WHERE Panel.ID = @Panel_ID AND IntrusionPartition.Number = @Number"

            Using DB_Connection As DbConnection = DAL.Common.GetNewConnection()
                Using DB_Command As DbCommand = DAL.Common.GetNewCommand(SQL_DeviceID, DB_Connection)
                    DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Device_Number))

                    DB_Connection.Open()

                    Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader()
                        If DB_DataReader.HasRows = True Then
                            DB_DataReader.Read()
                            DeviceID = DB_DataReader.Item("ID")
                        End If
                    End Using
                    DB_Connection.Close()
                End Using
            End Using
        End If

        ' With no matching device there is nothing to update, so the call returns without touching
        ' DeviceStatus.
        If Object.Equals(DeviceID, Guid.Empty) Then
            Exit Sub
        End If

        'Set the status
        SQL = Nothing
        ' The status code picks the column. Codes 1 and 2 go to ArmedStatus for an area but to
        ' Status for zones and partitions, 652 and 655 always go to ArmedStatus, and any other
        ' code goes to Status. For example, currentstatus 2 with Type 0 updates Status, while 2
        ' with Type 2 updates ArmedStatus.
        Select Case currentstatus
            Case 1, 2
                If Type = 2 Then
                    SQL = "UPDATE DeviceStatus SET ArmedStatus = @CurrentStatus WHERE Device_ID = @Device_ID "
                Else
                    SQL = "UPDATE DeviceStatus SET Status = @CurrentStatus WHERE Device_ID = @Device_ID "
                End If
            Case 652, 655
                SQL = "UPDATE DeviceStatus SET ArmedStatus = @CurrentStatus WHERE Device_ID = @Device_ID "
            Case Else
                SQL = "UPDATE DeviceStatus SET Status = @CurrentStatus WHERE Device_ID = @Device_ID "
        End Select

        ' From here on, errors are skipped statement by statement, so a failed open or update
        ' falls through to the next line and the sub still ends normally.
        On Error Resume Next
        Using DB_Connection As DbConnection = DAL.Common.GetNewConnection()
            Using DB_Command As DbCommand = DAL.Common.GetNewCommand(SQL, DB_Connection)
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@CurrentStatus", DbDataType.Int, 4, currentstatus))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, DeviceID))
                DB_Connection.Open()
                ' Updates every DeviceStatus row for the device, and zero rows affected is not
                ' treated as an error.
                DB_Command.ExecuteNonQuery()
                DB_Connection.Close()
            End Using
        End Using
ErrorHandler:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Alarm is True for an alarm and False for a restore. GetDeviceNameFromDB replaces the passed
    ''' Device_Name with the stored name, and UserNumber, when numeric, is resolved to a user name
    ''' for GivenName.
    ''' </summary>
    Public Sub InsertAlarm(ByVal TransCode As Integer, ByVal Device_Name As String, ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ByVal Device_Number As Integer, ByVal Type As Integer, ByVal Alarm As Boolean, GetDeviceNameFromDB As Boolean, Optional ByVal UserNumber As String = "")
        'Reduces unhandled exceptions in services
        On Error GoTo ErrorHandler

        ' DatabaseFull is class state; while it is set, the event is dropped and no lookup or
        ' insert runs.
        If Not DatabaseFull Then
            Dim DeviceSql As String = Nothing
            Dim DeviceID As Guid = Guid.Empty
            Dim TransType As String
            Dim AccessType_ID As Guid
            Dim UserName As String = String.Empty

            'if is an alarm set type = N 
            If Alarm Then
                ' The starting status is N for an alarm and C for a restore; transaction settings
                ' below may replace it.
                TransType = "N"
            Else : TransType = "C"
            End If

            ' A Type other than 0, 1 or 2 leaves DeviceSql as Nothing and skips the device lookup,
            ' so DeviceID stays empty and the alarm is tied to the panel alone.
            Select Case Type 'This is Access Type
                Case 0 'Zone
                    DeviceSql = "SELECT IntrusionZone.ID FROM Panel WITH (NOLOCK) INNER JOIN IntrusionZone WITH (NOLOCK) ON IntrusionZone.Panel_ID = Panel.ID WHERE IntrusionZone.Panel_ID = @Panel_ID AND IntrusionZone.Number = @Number "
                Case 1 'Partition
                    DeviceSql = "SELECT IntrusionPartition.ID FROM Panel WITH (NOLOCK) INNER JOIN IntrusionPartition WITH (NOLOCK) ON IntrusionPartition.Panel_ID = Panel.ID WHERE IntrusionPartition.Panel_ID = @Panel_ID AND IntrusionPartition.Number = @Number "
                Case 2 'Area
                    DeviceSql = "SELECT IntrusionArea.ID FROM Panel WITH (NOLOCK) INNER JOIN IntrusionArea WITH (NOLOCK) ON IntrusionArea.Panel_ID = Panel.ID WHERE IntrusionArea.Panel_ID = @Panel_ID AND IntrusionArea.Number = @Number "
            End Select

            If Type = 0 Or Type = 1 Or Type = 2 Then 'its zone, partition or area
                Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
                    Using DB_Command As DbCommand = DAL.Common.GetNewCommand(DeviceSql, DB_Connection)
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Device_Number))

                        DB_Connection.Open()

                        Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader()
                            If DB_DataReader.HasRows = True Then
                                DB_DataReader.Read()
                                ' This captures the device row ID that later drives the name
                                ' query, the settings lookup and the inserted row.
                                DeviceID = DB_DataReader.Item("ID")
                            End If
                        End Using
                        DB_Connection.Close()
                    End Using
                End Using

                ' A zone, partition or area that is not configured for this panel produces no
                ' alarm at all.
                If Object.Equals(DeviceID, Guid.Empty) Then
                    '--- Just exit sub
                    Exit Sub
                End If

            End If

            'Get Device Name
            If GetDeviceNameFromDB Then
                ' The name is read by the device ID found above; if no row comes back, Device_Name
                ' keeps the caller's value. Only types 0 to 2 set a name query here.
                Select Case Type
                    Case 0
                        'Get the Zone Name
                        DeviceSql = "SELECT Name FROM IntrusionZone WHERE ID = @Device_ID "
                    Case 1
                        'Get the Partition Name
                        DeviceSql = "SELECT Name FROM IntrusionPartition WHERE ID = @Device_ID "
                    Case 2
                        'Get the Area Name
                        DeviceSql = "SELECT Name FROM IntrusionArea WHERE ID = @Device_ID "
                End Select

                Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
                    Using DB_Command As DbCommand = DAL.Common.GetNewCommand(DeviceSql, DB_Connection)
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, DeviceID))

                        DB_Connection.Open()

                        Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader()
                            If DB_DataReader.HasRows = True Then
                                DB_DataReader.Read()
                                Device_Name = DB_DataReader.Item("Name")
                            End If
                        End Using
                        DB_Connection.Close()
                    End Using
                End Using
            End If

            'Get TransactionSettings
            AccessType_ID = GetTransactionSettings(If(Not Object.Equals(DeviceID, Guid.Empty), DeviceID, Panel_ID), TransCode)
            ' Settings are looked up by the device ID when one was found, otherwise by the panel
            ' ID, together with the transaction code. Guid.Empty means no settings, which leaves
            ' TransType at its N or C default. When settings exist, the logging filter for the
            ' current time and site replaces TransType. A restore that the filter marks N then
            ' takes its value from the response-instruction setting instead.
            If Not Object.Equals(AccessType_ID, Guid.Empty) Then
                'Set the logging filter
                TransType = GetTransSettingsLoggingFileter(AccessType_ID, Now, Site_ID)

                If Not Alarm AndAlso TransType = "N" Then
                    TransType = GetTransSettingsResponseInstructions(AccessType_ID)
                End If
            End If

            ' Status D suppresses the insert; any other letter is written to Alarm.Status.
            If TransType <> "D" Then 'don't insert disabled alarm transaction

                ' IsNumeric guards the integer parameter. A blank or non-numeric user number
                ' leaves UserName empty, and that empty value becomes NULL in GivenName.
                If Not String.IsNullOrWhiteSpace(UserNumber) AndAlso IsNumeric(UserNumber) Then
                    Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
                        ' The user is matched by panel and number, and the first returned row
                        ' supplies UserName.
                        Using DB_Command As DbCommand = DAL.Common.GetNewCommand("SELECT Name FROM IntrusionUser WHERE Panel_ID = @Panel_ID AND Number = @UserNumber ", DB_Connection)
                            DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@UserNumber", DbDataType.Int, 4, UserNumber))
                            DB_Connection.Open()
                            Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader()
                                If DB_DataReader.HasRows = True Then
                                    DB_DataReader.Read()
                                    UserName = DB_DataReader.Item("Name")
                                End If
                            End Using
                            DB_Connection.Close()
                        End Using
                    End Using
                End If

                ' NewID() creates the row key on the server. DateTime and DateTimeDone both get
                ' the current UTC time formatted to whole seconds.
                Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
                    Using DB_Command As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, DateTimeDone, Type, AccessType_ID, Location, DeviceType, GivenName, Device_Number)" + _
                                                                             " VALUES (NewID(), @Site_ID, @Panel_ID, @TransType, @DateTime, @Status, @DateTimeDone, @Type, @AccessType_ID, @Location, @DeviceType, @UserName, @Device_Number)", DB_Connection)
                        ' Blank names are sent as DBNull, so these columns hold NULL rather than
                        ' empty strings.
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@UserName", DbDataType.NVarChar, 50, If(String.IsNullOrWhiteSpace(UserName), DBNull.Value, UserName)))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, If(Alarm, 1, 2))) '1 = Alarm, 2 = Restore 
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.NVarChar, 1, TransType))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTimeDone", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        ' The TransType column receives the numeric transaction code, while the
                        ' status letter goes into Status.
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, TransCode))
                        ' This column gets the device row ID found above, or NULL when none was
                        ' found; the settings ID from GetTransactionSettings is used only for the
                        ' filter lookups.
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@AccessType_ID", DbDataType.UniqueIdentifier, 16, If(Not Object.Equals(DeviceID, Guid.Empty), DeviceID, DBNull.Value)))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DbDataType.NVarChar, 60, If(String.IsNullOrWhiteSpace(Device_Name), DBNull.Value, Device_Name)))
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Device_Number))
                        ' DeviceType maps Type 0, 1 and 2 to 30, 31 and 32; any other Type, such
                        ' as a panel-level event, gets 6.
                        Dim DeviceType As Integer
                        If Type = 0 Then : DeviceType = 30
                        ElseIf Type = 1 Then : DeviceType = 31
                        ElseIf Type = 2 Then : DeviceType = 32
                        Else : DeviceType = 6
                        End If
                        DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DeviceType", DbDataType.Int, 4, DeviceType))

                        DB_Connection.Open()
                        DB_Command.ExecuteNonQuery()
                        DB_Connection.Close()
                    End Using
                End Using
            End If
        End If
ErrorHandler:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Renames every zone with this number on the panel. A missing zone updates nothing, and errors
    ''' exit silently through ErrorHandler.
    ''' </summary>
    Public Sub UpdateZoneName(ByVal Name As String, ByVal Zone_Number As Integer, ByVal Panel_ID As Guid)
        On Error GoTo ErrorHandler
        Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
            Using DB_Command As DbCommand = DAL.Common.GetNewCommand("UPDATE IntrusionZone SET Name = @Name WHERE Number = @Number AND Panel_ID = @Panel_ID ", DB_Connection)
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Zone_Number))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, Name))
                DB_Connection.Open()
                DB_Command.ExecuteNonQuery()
                DB_Connection.Close()
            End Using
        End Using
ErrorHandler:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Works like UpdateZoneName but against IntrusionPartition, matching on partition number and
    ''' panel.
    ''' </summary>
    Public Sub UpdatePartitionName(ByVal Name As String, ByVal Partition_Number As Integer, ByVal Panel_ID As Guid)
        On Error GoTo ErrorHandler
        Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
            Using DB_Command As DbCommand = DAL.Common.GetNewCommand("UPDATE IntrusionPartition SET Name = @Name WHERE Number = @Number AND Panel_ID = @Panel_ID ", DB_Connection)
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Partition_Number))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, Name))
                DB_Connection.Open()
                DB_Command.ExecuteNonQuery()
                DB_Connection.Close()
            End Using
        End Using
ErrorHandler:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the number of panels loaded, or -1 when no row was read, including when the query
    ''' fails before the first row. ICU always holds at least one element, a placeholder with Status
    ''' -1 when nothing loaded.
    ''' </summary>
    Public Function LoadICUList(ByVal pSiteID As Guid, ByRef ICU() As ICUListType, ByVal IP As String) As Integer
        Dim Counter As Integer
        On Error GoTo ErrorHandler

        LoadICUList = -1

        ' Resets ICU to one placeholder element before the query; the first row read overwrites
        ' it. Counter is still 0 at this point, so ICU(Counter) is ICU(0).
        ReDim ICU(0)
        ICU(0).ID = Guid.Empty
        ICU(0).Type = 0
        ICU(0).AccountNumber = "00000"
        ICU(0).Port = 1
        ICU(0).IP = ""
        ICU(0).Site_ID = Guid.Empty
        ICU(0).Name = String.Empty
        ICU(0).CommsErrorCount = 0
        ICU(Counter).Status = -1

        ' The query selects non-deleted panels of this site with CommsType 1, a Type from 6 to 9
        ' or 11, an address equal to IP, a CommsLocation equal to this instance's CommsID, and
        ' polling not suspended on the site. NICCheckInactive sets the status filter: when it is
        ' set, any status other than 1 qualifies; otherwise only 0 or 3 qualify.
        Dim SQL As String

        '----------------------------------------------------------------------------------------------------------------------------
        '--- Load the ICUs
        '----------------------------------------------------------------------------------------------------------------------------

        SQL = String.Format("SELECT Panel.ID, Panel.AccountNumber, Panel.Type, Panel.CommsPort, Panel.CommsIPAddress, " +
                "Panel.Site_ID, Panel.Name, DeviceStatus.CommsErrorCount, DeviceStatus.Status, Panel.Number" +
                " FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID" +
                " INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID" +
                " WHERE Panel.Site_ID = @Site_ID AND Panel.Deleted = 0 AND Panel.CommsType = 1 AND (Panel.Type BETWEEN 6 AND 9" +
                " OR Panel.Type = 11) AND {0} AND CommsIPAddress = @IP" +
                " AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 ", If(NICCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))

        Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
            Using DB_Command As DbCommand = DAL.Common.GetNewCommand(SQL, DB_Connection)
                ' @ID is bound to Me.CommsID, so only panels assigned to this comms instance are
                ' returned.
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Me.CommsID))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, pSiteID))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@IP", DbDataType.NVarChar, -1, IP))
                DB_Connection.Open()

                Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader
                    If DB_DataReader.HasRows = True Then
                        While DB_DataReader.Read = True
                            ' The count goes -1, 1, 2, 3 as rows arrive, and Counter is the count
                            ' minus one. The first row therefore reuses the placeholder slot
                            ' ICU(0), and each later row adds one element. For three rows the
                            ' function returns 3, with ICU(0) to ICU(2) filled.
                            LoadICUList = IIf(LoadICUList = -1, 1, LoadICUList + 1)
                            Counter = LoadICUList - 1

                            ' ReDim Preserve copies the array for every row, so the cost grows
                            ' with the number of panels.
                            ReDim Preserve ICU(Counter)

                            ICU(Counter).ID = DB_DataReader.Item("ID")
                            ICU(Counter).Number = CType(DB_DataReader.Item("Number"), Integer)

                            ' AccountNumber is left-padded with spaces to five characters, so 123
                            ' becomes two spaces followed by 123; longer values are kept as they
                            ' are.
                            ICU(Counter).AccountNumber = DB_DataReader.Item("AccountNumber").ToString().PadLeft(5, " "c)

                            ' Only types 6 to 9 and 11 are copied, which matches the query's type
                            ' filter; any other value would leave Type at 0.
                            Select Case DB_DataReader.Item("Type")
                                Case 6 : ICU(Counter).Type = 6
                                Case 7 : ICU(Counter).Type = 7
                                Case 8 : ICU(Counter).Type = 8
                                Case 9 : ICU(Counter).Type = 9
                                Case 11 : ICU(Counter).Type = 11
                            End Select

                            ICU(Counter).Port = CType(DB_DataReader.Item("CommsPort"), Integer)

                            ' A NULL address is stored as an empty string.
                            If Not IsDBNull(DB_DataReader.Item("CommsIPAddress")) Then
                                ICU(Counter).IP = DB_DataReader.Item("CommsIPAddress")
                            Else : ICU(Counter).IP = ""
                            End If

                            ICU(Counter).Site_ID = DB_DataReader.Item("Site_ID")

                            ICU(Counter).Name = DB_DataReader.Item("Name")

                            ' A NULL error count leaves the field unchanged, which is 0 for both
                            ' the placeholder and newly added elements.
                            If Not IsDBNull(DB_DataReader.Item("CommsErrorCount")) Then
                                ICU(Counter).CommsErrorCount = DB_DataReader.Item("CommsErrorCount")
                            End If

                            ICU(Counter).Status = CType(DB_DataReader.Item("Status"), Integer)
                        End While
                    End If
                End Using

                DB_Connection.Close()
            End Using
        End Using


' Errors jump here and return the count reached so far, so a partly filled list can be returned.
ErrorHandler:
        Return LoadICUList

    End Function

    ''' <summary>
    ''' Writes a Comms entry to SystemTransaction. Site_ID is a string, so callers can pass Nothing
    ''' for a system-wide entry, and every error is swallowed by the empty Catch.
    ''' </summary>
    Private Sub WriteSystemLog(ByVal Site_ID As String, ByVal SysTransType As Integer, ByVal Description As String)
        Dim Sql As String
        Try
            If Description = Nothing Then Description = String.Empty
            ' In VB, comparing a string with = Nothing is also true for an empty string, so both
            ' Nothing and an empty Site_ID choose the insert without a Site_ID column.
            If Site_ID = Nothing Then
                Sql = "INSERT INTO SystemTransaction (ID, TransactionDate, Type, ObjectType, ObjectString, ValvivioPrincipal_ID, " +
                     " Workstation,  DescriptionFormat) " +
                     "VALUES (NEWID(), @DateTime, @SysTransType, 'Comms', @Workstation, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @Workstation, @Description)"
            Else
                Sql = "INSERT INTO SystemTransaction (ID, Site_ID,  TransactionDate,  Type, ObjectType, ObjectString, ValvivioPrincipal_ID, " +
                                    " Workstation,  DescriptionFormat) " +
                                    "VALUES (NEWID(), @Site_ID, @DateTime, @SysTransType, 'Comms', @Workstation, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @Workstation, @Description)"
            End If

            Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
            command = DAL.Common.GetNewCommand(Sql, DB_Connection)
            ' IsNullOrEmpty matches the test above, so @Site_ID is added exactly when the query
            ' names it. A string that is not a GUID throws in New Guid, and the entry is dropped.
            If Not String.IsNullOrEmpty(Site_ID) Then
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, New Guid(Site_ID)))
            End If
            ' The timestamp is the current UTC time truncated to whole seconds.
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SysTransType", DbDataType.Int, 4, SysTransType))
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Description", DbDataType.NVarChar, -1, Description))
            ' The one @Workstation parameter fills both ObjectString and Workstation with the
            ' machine name.
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, -1, System.Environment.MachineName))
            command.Connection.Open()
            command.ExecuteNonQuery()
            command.Connection.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues a server package for a panel through the InsertServerPackage stored procedure, with a
    ''' new ID and DSC_SETDATETIME as the requested action. It has no error handling of its own, so
    ''' a failure reaches the caller.
    ''' </summary>
    Private Sub CreatePackageToGetHeartBeatForMaxsys(ByVal Panel_ID As Guid, ByVal Site_ID As Guid)
        Using DB_Connection As DbConnection = DAL.Common.GetNewConnection
            Using DB_Command As DbCommand = DAL.Common.GetNewCommand("[InsertServerPackage]", DB_Connection)
                DB_Command.CommandType = CommandType.StoredProcedure
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Guid.NewGuid()))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                DB_Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@RequestedAction", DbDataType.Int, 4, DSC_SETDATETIME))
                DB_Command.Connection.Open()
                DB_Command.ExecuteNonQuery()
                DB_Command.Connection.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads SERVERPROPERTY('EngineEdition') over a connection from GetNewConnection(True) and
    ''' returns True only when the value is 4. No row, any other value, or any exception gives
    ''' False.
    ''' </summary>
    Public Shared Function IsSQLServerExpress() As Boolean
        Dim MSSQLServerEngineEditionProperty As Integer
        Try
            Using DB_Connection As DbConnection = DAL.Common.GetNewConnection(True)
                Using DB_Command As DbCommand = DAL.Common.GetNewCommand("SELECT SERVERPROPERTY ('EngineEdition')", DB_Connection)
                    DB_Connection.Open()
                    Using DB_DataReader As DbDataReader = DB_Command.ExecuteReader
                        If DB_DataReader.HasRows = True AndAlso DB_DataReader.Read Then
                            ' The property comes back as sql_variant, and the assignment converts
                            ' it implicitly to Integer.
                            MSSQLServerEngineEditionProperty = DB_DataReader(0)
                        End If
                    End Using
                    DB_Connection.Close()
                End Using
            End Using
            If MSSQLServerEngineEditionProperty = 4 Then : Return True
            Else : Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
