' Processes a buffer of fixed-length panel transaction records. Each pass of the loop cuts one
' record of Panel.TransactionLength characters from DataPkg, parses it into a TransactionData,
' resolves the device and the credential holder through database lookups, and maps the panel's
' transaction type to a transaction code. That code drives the rest of the pass: an Alarm row is
' inserted and the event is forwarded through OutputModuleSettings.Send, unless the code is 124 or
' the transaction settings give status "D". After that, limited-use counters, credential state,
' panel uploads, TimeZoneStatus and DeviceStatus rows are updated. The class-level In17ByteMode
' and AutoDeleteOnExpiryType settings also shape the pass, and a record that throws is written to
' the system log before the loop moves on. On return DataPkg holds the records again in their
' original order, with a date and time appended to those that reached the logging step.
Imports System.Data.Common
Imports GalriVex.DAL

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' DataPkg is consumed from the front and then rewritten in place, so the caller gets the
    ''' processed records back in it. Panel supplies the record length, ID, name, site fields,
    ''' serial, type and regional time zone. Site_ID scopes the credential and intrusion lookups. A
    ''' nonzero Alarm marks every logged row as an alarm (Type 1, status "N" before settings) and
    ''' skips the card-number lookups. ACUType is passed only to the upload routines run after a
    ''' new-password transaction.
    ''' </summary>
    Public Sub AssembleTransNew(ByRef DataPkg As String, ByRef Site_ID As Guid, ByRef Panel As ACUListType, ByRef Alarm As Integer, ByRef ACUType As Integer)
        ' thispass holds the current raw record and User its parsed form. Both are declared
        ' outside the loop so that the Catch block and the accumulation after End Try can still
        ' reach them.
        Dim thispass As String = String.Empty, User As New TransactionData
        Dim SqlString As String, Panels As String
        Dim LimitedUses As Integer
        ' DoorName becomes the Alarm row's Location and the location passed to the output send. It
        ' comes from a device's Name or OffName, from a reader's door name plus direction, or from
        ' a fixed elevator label.
        Dim DoorName As String = Nothing
        Dim Device_ID As Guid
        Dim FirstName As String, LastName As String, Email As String
        Dim User_ID As Guid
        Dim EntranceReader2 As Guid
        Dim CustomID As String
        Dim Direction As Integer
        Dim Status As String = Nothing
        ' Assigning Nothing to an Integer gives 0, so a transaction type that the mapping below
        ' does not list leaves TransCode at 0.
        Dim TransCode As Integer = Nothing
        ' BlankCredNumber is assigned only in the 17-byte fallback lookup and is not part of the
        ' per-record reset at the top of the loop.
        Dim BlankCredNumber As String = Nothing

        ' Panels collects each record after it has been processed. Concatenating onto Nothing
        ' behaves like concatenating onto an empty string, so the first += needs no special case.
        Panels = Nothing
        ' Each pass removes one record from the front of DataPkg through the Mid call at the end
        ' of the loop. A tail shorter than TransactionLength is still taken whole by Left and
        ' processed as a record; Mid then returns an empty string and the loop ends.
        While Len(DataPkg) > 0
            Try
                ' Per-record reset. Direction defaults to 1 when no reader row is found. The Guid
                ' fields fall back to Guid.Empty (Nothing for a Guid is Guid.Empty), which later
                ' steps treat as not found and store as NULL.
                Direction = 1
                Device_ID = Guid.Empty
                FirstName = String.Empty
                LastName = String.Empty
                Email = String.Empty
                CustomID = String.Empty
                DoorName = Nothing
                User_ID = Nothing
                EntranceReader2 = Nothing
                Status = Nothing
                TransCode = Nothing

                thispass = Left(DataPkg, Panel.TransactionLength)

                ' The TransactionData constructor parses the raw record. DeviceType, DeviceNumber,
                ' TransactionType, CardNumber, TimeStamp and SettingSiteNumber are read from it
                ' below, and several of them are rewritten in place before logging.
                User = New TransactionData(thispass)

                ' A Visual Basic local declared in a loop body without an initializer keeps its
                ' value between passes. The explicit reset to Guid.Empty before the credential
                ' step is therefore what clears it for each record.
                Dim Credential_ID As Guid

                ' Device types 4, 11 and SETPANEL_READERNAMES have their device number raised by
                ' one before any lookup. Both the @Number parameters and the logged Device_Number
                ' then use the shifted value; for example, a raw number 0 becomes 1.
                Select Case User.DeviceType
                    Case 4, 11, SETPANEL_READERNAMES
                        User.DeviceNumber += 1
                End Select

                ' If SqlString is left as Nothing, the device lookup below is skipped and
                ' Device_ID stays Guid.Empty. This happens for device types 6, 9 and 23, for types
                ' not listed here, and for elevator types other than 12 and 13 when their device
                ' number is 0.
                SqlString = Nothing
                Select Case User.DeviceType

                    ' Door-related device types. The inner Select sets Status to "ON" for the
                    ' SETPANEL_DOORTIMER3 value and "OFF" for 22, and turns those records into
                    ' device type 1. They then skip the door query and go through the reader
                    ' lookup further down. Status is read again only by the intrusion arm/disarm
                    ' step of transaction type 54.
                    Case 2, 5, 8, 21, 22

                        Select Case User.DeviceType
                            Case SETPANEL_DOORTIMER3
                                Status = "ON"
                                User.DeviceType = 1
                            Case 22
                                Status = "OFF"
                                User.DeviceType = 1
                            Case Else
                                Status = ""
                        End Select

                        ' Only records still of type 2, 5 or 8 after the rewrite above look up the
                        ' door by its number on this panel.
                        If User.DeviceType = 2 Or User.DeviceType = 8 Or User.DeviceType = 5 Then
                            SqlString = "SELECT Door.ID, Door.Name, Panel.RegionalTimeZone " &
                                " FROM Door WITH (NOLOCK) " &
                                "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = Door.Panel_ID " &
                                "WHERE Door.Number = @Number AND Door.Panel_ID = @Panel_ID "
                        End If
                    ' Inputs are looked up by number on this panel. Two transaction types are
                    ' renumbered here, ALARM_REQ to 112 and 119 to 113, before the credential step
                    ' and the code mapping. The mapping then turns 112 into
                    ' SetAntiPassBackResetTimer and 113 into TOGGLE_LDOFF.
                    Case 3
                        SqlString = "SELECT Input.ID, Input.Number, Input.Name, Panel.RegionalTimeZone " &
                        " FROM Input WITH (NOLOCK) " &
                        "INNER JOIN Panel WITH (NOLOCK) On Panel.ID = Input.Panel_ID " &
                        "WHERE Input.Panel_ID = @Panel_ID AND Input.Number = @Number "
                        If User.TransactionType = ALARM_REQ Then
                            User.TransactionType = 112
                        End If
                        If User.TransactionType = 119 Then
                            User.TransactionType = 113
                        End If

                    ' Type 7 resolves a site time zone by its TimeZoneNumber through the panel's
                    ' site. Types 6 and 9 take the panel's own number as their device number and
                    ' run no lookup, so they are logged against the panel number with no device
                    ' ID. Type 23 does neither.
                    Case 6, 7, 9, 23
                        If User.DeviceType = 7 Then
                            SqlString = "SELECT DISTINCT [TimeZone].ID, [TimeZone].Name, Panel.RegionalTimeZone " &
                                "FROM [TimeZone] WITH (NOLOCK) " &
                                "INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " &
                                "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID " &
                                "WHERE Panel.ID = @Panel_ID AND SiteTimeZones.TimeZoneNumber = @Number "
                        ElseIf User.DeviceType = 6 OrElse User.DeviceType = 9 Then
                            User.DeviceNumber = Panel.Number
                        End If

                    ' Of the device lookups, only the auxiliary-output query returns an OffName
                    ' column. The override after the skipdeviceNum label reads that column for two
                    ' transaction types.
                    Case 10, 32
                        SqlString = "SELECT AuxiliaryOutput.ID, AuxiliaryOutput.Number, AuxiliaryOutput.Name, AuxiliaryOutput.OffName, Panel.RegionalTimeZone " &
                        " FROM AuxiliaryOutput WITH (NOLOCK) " &
                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = AuxiliaryOutput.Panel_ID " &
                        "WHERE AuxiliaryOutput.Panel_ID = @Panel_ID AND AuxiliaryOutput.Number = @Number "
                    ' Elevator device types. With a nonzero device number, the floor is found by
                    ' floor number through the panel's ECU, bank and bank floors. With device
                    ' number 0, type 12 resolves reader 1 and type 13 resolves reader 2 of the
                    ' panel; the other elevator types run no query.
                    Case 12, 13, 14, 16, 17
                        If User.DeviceNumber <> 0 Then
                            SqlString = "SELECT Floor.ID, Floor.Number, Floor.Name, Panel.RegionalTimeZone " &
                            "FROM ECU WITH (NOLOCK) " &
                            "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = ECU.Bank_ID " &
                            "INNER JOIN BankFloors ON BankFloors.Bank_ID = Bank.ID " &
                            "INNER JOIN Floor WITH (NOLOCK) ON Floor.ID = BankFloors.Floor_ID " &
                            "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ECU.Panel_ID " &
                            "WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Number "
                        Else
                            'Fetch Reader 1 & 2 to assign to Elevator Access
                            Select Case User.DeviceType
                                Case 12
                                    SqlString = "SELECT Reader.ID, Reader.Number, Panel.RegionalTimeZone " &
                                            "FROM Panel WITH (NOLOCK) " &
                                            "INNER JOIN Reader On Reader.Panel_ID = Panel.ID " &
                                            "WHERE Panel.ID = @Panel_ID and Reader.Number = 1"
                                Case 13
                                    SqlString = "SELECT Reader.ID, Reader.Number, Panel.RegionalTimeZone " &
                                            "FROM Panel WITH (NOLOCK) " &
                                            "INNER JOIN Reader On Reader.Panel_ID = Panel.ID " &
                                            "WHERE Panel.ID = @Panel_ID and Reader.Number = 2"
                            End Select
                        End If
                    ' IOCB rows are split by their Type column. Transaction types in the
                    ' SETPANEL_DOORTIMER3 to +4 range or the DOORALARM_STATUS to +3 range select
                    ' Type '1'; every other transaction type selects Type '0'.
                    Case 15
                        Select Case User.TransactionType
                            Case SETPANEL_DOORTIMER3 To SETPANEL_DOORTIMER3 + 4, DOORALARM_STATUS To DOORALARM_STATUS + 3
                                SqlString = "SELECT IOCB.ID, IOCB.Number, IOCB.Name, Panel.RegionalTimeZone " &
                            "FROM IOCB WITH (NOLOCK) " &
                            "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = IOCB.Panel_ID " &
                            "WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Number = @Number AND IOCB.Type = '1' "
                            Case Else
                                SqlString = "SELECT IOCB.ID, IOCB.Number, IOCB.Name, Panel.RegionalTimeZone " &
                            "FROM IOCB WITH (NOLOCK) " &
                            "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = IOCB.Panel_ID " &
                            "WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Number = @Number AND IOCB.Type = '0' "
                        End Select
                End Select

                ' Shared execution for whichever query was chosen above. Every variant is given
                ' @Panel_ID and @Number; the reader-1 and reader-2 queries carry @Number without
                ' referencing it. Only the first returned row is read.
                If SqlString IsNot Nothing Then
                    Using conn As DbConnection = Common.GetNewConnection()
                        Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                            ' Panel.Id restricts every device lookup to the panel that sent the
                            ' data, and @Number carries the possibly shifted DeviceNumber.
                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, User.DeviceNumber))
                            conn.Open()

                            Using reader As DbDataReader = cmd.ExecuteReader
                                ' With no rows, Device_ID and DoorName keep their reset values,
                                ' and the Alarm row later gets NULL for AccessType_ID and
                                ' Location.
                                If reader.HasRows Then
                                    reader.Read()

                                    ' Zero-numbered records of device type SETPANEL_DOORNAMES or
                                    ' SETPANEL_AUXINPUTNAMES jump past the Name read, because the
                                    ' reader-1 and reader-2 queries return no Name column. Their
                                    ' label comes from the inner Select instead, which assigns one
                                    ' only for 12 and 13 and otherwise leaves DoorName as Nothing.
                                    If User.DeviceNumber = 0 Then
                                        If User.DeviceType = SETPANEL_DOORNAMES OrElse User.DeviceType = SETPANEL_AUXINPUTNAMES Then
                                            Select Case User.DeviceType
                                                Case 12
                                                    DoorName = "A - Elevator Access"
                                                Case 13
                                                    DoorName = "B - Elevator Access"
                                                Case Else
                                            End Select
                                            GoTo skipdeviceNum
                                        End If
                                    End If

                                    ' Name becomes the location text. A NULL name leaves DoorName
                                    ' as Nothing, which the insert stores as NULL.
                                    If Not IsDBNull(reader("Name")) Then
                                        DoorName = reader("Name").ToString
                                    End If


skipdeviceNum:
                                    ' For the two transaction types below, the output's off-state
                                    ' name replaces Name as the location, except on
                                    ' SETPANEL_READERNAMES devices. Reading OffName depends on the
                                    ' auxiliary-output query having run, since it is the only
                                    ' lookup that selects that column.
                                    If User.DeviceType <> SETPANEL_READERNAMES Then
                                        Select Case User.TransactionType
                                            Case SETPANEL_AUXOUTPUTPOWERFAILURE, SETPANEL_SETREADERACCESSMODES
                                                If Not IsDBNull(reader("OffName")) Then
                                                    DoorName = reader("OffName").ToString
                                                End If
                                        End Select
                                    End If


                                    ' Device_ID keys most of what follows: the transaction
                                    ' settings lookup, the Alarm row's AccessType_ID, last-seen
                                    ' updates, time zone status and the DeviceStatus updates.
                                    If Not IsDBNull(reader("ID")) Then
                                        Device_ID = CType(reader("ID"), Guid)
                                    End If

                                End If
                            End Using

                            conn.Close()
                        End Using
                    End Using
                End If

                ' Reader-level detail for device type 1, including records rewritten to 1 above,
                ' when a reader number is present and the transaction type is one of the listed
                ' access events. Device_ID becomes the reader's ID, and only the first matching
                ' row is used.
                If User.DeviceType = 1 And User.DeviceNumber <> 0 Then
                    Select Case User.TransactionType
                        Case 1 To 10, 13, 54, 55, 81 To 90, 123, 127, 130, 131, 134
                            SqlString = "SELECT Reader.ID, Reader.Direction, Door.Name, Door.ID AS Door_ID, Panel.RegionalTimeZone " &
                                    "FROM Reader WITH (NOLOCK) " &
                                    "INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Reader_ID = Reader.ID " &
                                    "INNER JOIN Door WITH (NOLOCK) ON Door.ID = DoorReaders.Door_ID " &
                                    "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = Door.Panel_ID " &
                                    "WHERE Reader.Number = @Number AND Panel.ID = @Panel_ID "
                            Using conn As DbConnection = Common.GetNewConnection()
                                Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, User.DeviceNumber))
                                    conn.Open()

                                    Using reader As DbDataReader = cmd.ExecuteReader
                                        If reader.HasRows Then
                                            reader.Read()
                                            ' Direction keeps its default of 1 when no row is
                                            ' found or the column is NULL. It is written to the
                                            ' Alarm row only for device type 1 combined with the
                                            ' transaction types listed where @readerdirection is
                                            ' set.
                                            If Not IsDBNull(reader("Direction")) Then
                                                Direction = CType(reader("Direction"), Integer)
                                            End If
                                            ' The door name gets " (In)" for direction 0 and "
                                            ' (Out)" for any other value. For example, door
                                            ' "Lobby" with direction 0 becomes "Lobby (In)", and
                                            ' with direction 1 it becomes "Lobby (Out)".
                                            If Not IsDBNull(reader("Name")) And Not IsDBNull(reader("Direction")) Then
                                                DoorName = reader("Name") & If(reader("Direction") = 0, " (In)", " (Out)")
                                            End If
                                            Device_ID = CType(reader("ID"), Guid)
                                            ' EntranceReader2 receives the door's ID. It is used
                                            ' only by the TransCode 1 DeviceStatus update near the
                                            ' end, which sets TroubleStatus on this ID rather than
                                            ' on Device_ID.
                                            EntranceReader2 = CType(reader("Door_ID"), Guid)
                                        End If
                                    End Using

                                    conn.Close()
                                End Using
                            End Using
                    End Select
                End If

                ' Credential resolution starts from Guid.Empty for every record. The listed
                ' transaction types carry a card number and go through the lookups below; all
                ' other types clear both the credential and the card number.
                Credential_ID = Guid.Empty
                Select Case User.TransactionType
                    Case 1 To 8, 10 To 14, CHECKCOMM_SERVERSTATUS, RESETAP_STATUS, 98, 84 To 90, 123, 134
                        ' The class-level In17ByteMode flag picks between two lookup schemes. When
                        ' it is off, the record's card number is matched directly against
                        ' HexNumber or PIN. When it is on, a padded 34-character match by site
                        ' credential number is tried first, followed by a fallback that also
                        ' accepts the last 16 characters.
                        If In17ByteMode = False Then
                            If Not Credential_ID.Equals(Guid.Empty) Then
                                SqlString = "SELECT Person.GivenName, Person.Surname, Person.ID, Person.Email, Person.CustomID, Credential.Number " &
                                        "FROM PersonCredentials WITH (NOLOCK) " &
                                        "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                        "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = PersonCredentials.Credential_ID " &
                                        "WHERE PersonCredentials.Credential_ID = @Credential_ID "
                                Using conn As DbConnection = Common.GetNewConnection()
                                    Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                        conn.Open()

                                        Using reader As DbDataReader = cmd.ExecuteReader
                                            If reader.HasRows Then
                                                reader.Read()
                                                User.CardNumber = CStr(reader("Number"))
                                                If Not IsDBNull(reader("GivenName")) Then
                                                    FirstName = Trim(CStr(reader("GivenName")))
                                                End If
                                                If Not IsDBNull(reader("Surname")) Then
                                                    LastName = Trim(CStr(reader("Surname")))
                                                End If
                                                If Not IsDBNull(reader("Email")) Then
                                                    Email = Trim(CStr(reader("Email")))
                                                End If
                                                If Not IsDBNull(reader("ID")) Then
                                                    User_ID = CType(reader("ID"), Guid)
                                                End If
                                                If Not IsDBNull(reader("CustomID")) Then
                                                    CustomID = Trim(CStr(reader("CustomID")))
                                                End If
                                            Else
                                                Credential_ID = Guid.Empty
                                            End If
                                        End Using

                                        conn.Close()
                                    End Using
                                End Using
                            End If
                            ' Card-number lookup, run only for non-alarm records that have no
                            ' credential yet. Transaction type 7 matches Credential.PIN and every
                            ' other listed type matches Credential.HexNumber. Both restrict the
                            ' match to this site and to credentials not flagged deleted, and the
                            ' first row returned wins.
                            If Alarm = 0 AndAlso Credential_ID.Equals(Guid.Empty) Then
                                SqlString = String.Empty

                                Select Case User.TransactionType
                                    Case 7
                                        SqlString = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                            "FROM Credential WITH (NOLOCK) " &
                                            "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                            "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                            "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                            "WHERE Credential.PIN = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                    Case Else
                                        SqlString = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                            "FROM Credential WITH (NOLOCK) " &
                                            "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                            "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                            "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                            "WHERE Credential.HexNumber = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                End Select

                                Using conn As DbConnection = Common.GetNewConnection()
                                    Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                        ' A Nothing card number is sent as an empty string rather
                                        ' than NULL.
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, DOORALARM_STATUS, If(User.CardNumber, String.Empty)))
                                        conn.Open()

                                        Using reader As DbDataReader = cmd.ExecuteReader
                                            If reader.HasRows Then
                                                reader.Read()

                                                ' For transaction types 2 and 7, the matched
                                                ' credential's ID is passed to SetCardUploadStatus
                                                ' with "U" for this site and panel, before the
                                                ' person fields are read.
                                                If User.TransactionType = 2 OrElse User.TransactionType = 7 Then
                                                    SetCardUploadStatus("U", reader("ID").ToString, Site_ID, Panel.Id)
                                                End If

                                                If Not IsDBNull(reader("GivenName")) Then
                                                    FirstName = Trim(CStr(reader("GivenName")))
                                                End If
                                                If Not IsDBNull(reader("Surname")) Then
                                                    LastName = Trim(CStr(reader("Surname")))
                                                End If
                                                If Not IsDBNull(reader("Email")) Then
                                                    Email = Trim(CStr(reader("Email")))
                                                End If
                                                ' From here on, User.CardNumber holds the stored
                                                ' Credential.Number instead of the raw value from
                                                ' the record. That stored form is what the Alarm row
                                                ' and the output send carry.
                                                If Not IsDBNull(reader("Number")) Then
                                                    User.CardNumber = CStr(reader("Number"))
                                                End If
                                                If Not IsDBNull(reader("Person_ID")) Then
                                                    User_ID = CType(reader("Person_ID"), Guid)
                                                End If
                                                If Not IsDBNull(reader("ID")) Then
                                                    ' Setting Credential_ID here enables the later
                                                    ' credential-dependent steps: the Alarm row's
                                                    ' Credential_ID, last-seen, limited uses, expiry
                                                    ' deletion, intrusion arming and deactivation.
                                                    Credential_ID = CType(reader("ID"), Guid)
                                                End If
                                                If Not IsDBNull(reader("CustomID")) Then
                                                    CustomID = Trim(CStr(reader("CustomID")))
                                                End If

                                            End If
                                        End Using

                                        conn.Close()
                                    End Using
                                End Using
                            End If
                        Else

                            ' 17-byte mode. A record with a SettingSiteNumber above 0 is matched
                            ' on three things: the stored HexNumber left-padded with zeros to 34
                            ' characters, the site, and the credential's number at that site. For
                            ' example, a stored HexNumber of "1A2B" is compared as 30 zeros
                            ' followed by "1A2B", so the record's card number must arrive in that
                            ' padded 34-character form to match.
                            Credential_ID = Guid.Empty
                            If User.SettingSiteNumber > 0 Then
                                ' The person's ID comes back as ID and the credential's as CredID,
                                ' because both tables have an ID column.
                                SqlString = "SELECT Person.GivenName, Person.Surname, Person.ID, Person.Email, Person.CustomID, " &
                                "Credential.Number, Credential.ID AS CredID " &
                                "FROM PersonCredentials WITH (NOLOCK) " &
                                "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = PersonCredentials.Credential_ID " &
                                "INNER JOIN CredentialSettingsBySite CSBS WITH (NOLOCK) ON CSBS.Credential_ID = Credential.ID " &
                                "WHERE (REPLICATE('0',  34-LEN(Credential.HexNumber)) + Credential.HexNumber) = @CardHex AND CSBS.Site_ID = @Site_ID AND CSBS.CredentialNumber = @SettingsCredNum"

                                Using conn As DbConnection = Common.GetNewConnection()
                                    Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@CardHex", DbDataType.NVarChar, DOORALARM_STATUS, User.CardNumber))
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@SettingsCredNum", DbDataType.Int, 4, User.SettingSiteNumber))
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                        conn.Open()

                                        Using reader As DbDataReader = cmd.ExecuteReader
                                            If reader.HasRows Then
                                                reader.Read()
                                                User.CardNumber = CStr(reader("Number"))
                                                If Not IsDBNull(reader("CredID")) Then
                                                    Credential_ID = CType(reader("CredID"), Guid)
                                                End If
                                                If Not IsDBNull(reader("GivenName")) Then
                                                    FirstName = Trim(CStr(reader("GivenName")))
                                                End If
                                                If Not IsDBNull(reader("Surname")) Then
                                                    LastName = Trim(CStr(reader("Surname")))
                                                End If
                                                If Not IsDBNull(reader("Email")) Then
                                                    Email = Trim(CStr(reader("Email")))
                                                End If
                                                If Not IsDBNull(reader("ID")) Then
                                                    User_ID = CType(reader("ID"), Guid)
                                                End If
                                                If Not IsDBNull(reader("CustomID")) Then
                                                    CustomID = Trim(CStr(reader("CustomID")))
                                                End If
                                            Else
                                                Credential_ID = Guid.Empty
                                            End If
                                        End Using

                                        conn.Close()
                                    End Using
                                End Using
                            End If

                            ' Fallback for non-alarm records when the settings-number match found
                            ' nothing or was not attempted. Type 7 again matches by PIN.
                            If Alarm = 0 AndAlso Credential_ID.Equals(Guid.Empty) Then
                                SqlString = String.Empty

                                Select Case User.TransactionType
                                    Case 7
                                        SqlString = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                            "FROM Credential WITH (NOLOCK) " &
                                            "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                            "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                            "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                            "WHERE Credential.PIN = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                    Case Else
                                        ' BlankCredNumber pads the card number to at least 16
                                        ' characters, and the parameter later keeps only the last
                                        ' 16. Short numbers therefore gain leading zeros and long
                                        ' ones lose their leading part: "ABC" becomes
                                        ' "0000000000000ABC", and the 20-character
                                        ' "00001234567890ABCDEF" becomes "1234567890ABCDEF". The
                                        ' query accepts either that form or the raw number.
                                        BlankCredNumber = User.CardNumber.PadLeft(16, "0"c)
                                        SqlString = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                            "FROM Credential WITH (NOLOCK) " &
                                            "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                            "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                            "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                            "WHERE (Credential.HexNumber = @CardNumber OR Credential.HexNumber = @BlankCredNumber) AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "

                                End Select

                                Using conn As DbConnection = Common.GetNewConnection()
                                    Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, DOORALARM_STATUS, If(User.CardNumber, String.Empty)))
                                        ' @BlankCredNumber is added only when the HexNumber query
                                        ' was built. The PIN query for type 7 does not reference
                                        ' it, and BlankCredNumber is not assigned on that path.
                                        If User.TransactionType <> 7 Then
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@BlankCredNumber", DbDataType.NVarChar, DOORALARM_STATUS, BlankCredNumber.Substring(BlankCredNumber.Length - 16)))
                                        End If
                                        conn.Open()

                                        Using reader As DbDataReader = cmd.ExecuteReader
                                            If reader.HasRows Then
                                                reader.Read()

                                                If User.TransactionType = 2 OrElse User.TransactionType = 7 Then
                                                    SetCardUploadStatus("U", reader("ID").ToString, Site_ID, Panel.Id)
                                                End If

                                                If Not IsDBNull(reader("GivenName")) Then
                                                    FirstName = Trim(CStr(reader("GivenName")))
                                                End If
                                                If Not IsDBNull(reader("Surname")) Then
                                                    LastName = Trim(CStr(reader("Surname")))
                                                End If
                                                If Not IsDBNull(reader("Email")) Then
                                                    Email = Trim(CStr(reader("Email")))
                                                End If
                                                If Not IsDBNull(reader("Number")) Then
                                                    User.CardNumber = CStr(reader("Number"))
                                                End If
                                                If Not IsDBNull(reader("Person_ID")) Then
                                                    User_ID = CType(reader("Person_ID"), Guid)
                                                End If
                                                If Not IsDBNull(reader("ID")) Then
                                                    Credential_ID = CType(reader("ID"), Guid)
                                                End If
                                                If Not IsDBNull(reader("CustomID")) Then
                                                    CustomID = Trim(CStr(reader("CustomID")))
                                                End If

                                            End If
                                        End Using

                                        conn.Close()
                                    End Using
                                End Using
                            End If

                        End If
                    ' Transactions without a card are logged with no credential and no card
                    ' number.
                    Case Else
                        Credential_ID = Guid.Empty
                        User.CardNumber = String.Empty
                End Select
                ' DbLog stays True except for transaction types 98 and 99. Those skip the whole
                ' logging and follow-up section below, including the timestamp appended to the
                ' record and the DeviceStatus updates.
                Dim DbLog As Boolean = True
                ' Maps the panel transaction type to the TransCode that is logged, filtered by
                ' transaction settings and sent on; types not listed keep TransCode 0. Several
                ' cases also act here, before logging: type 8 drops the credential, 12 may delete
                ' an expired credential, 40 to 45 update time zone status, and 54 arms or disarms
                ' intrusion partitions and areas.
                Select Case User.TransactionType
                    Case 1, 84
                        ' When ELV_FLOOR_SECURE matches this case, the transaction type is
                        ' normalised to 1. The later steps that test transaction type 1, such as
                        ' limited uses and reader direction, then handle it too.
                        If User.TransactionType = ELV_FLOOR_SECURE Then
                            User.TransactionType = 1
                        End If
                        TransCode = 1
                    Case 2
                        TransCode = SETPANEL_READERINFO
                    Case 3
                        TransCode = SETPANEL_DAYLIGHT
                    Case 4
                        TransCode = SETPANEL_AUTODIALCOMMAND
                    Case 5
                        TransCode = SETPANEL_AUTOCOLLECTACTIVITIES
                    Case 6
                        TransCode = SETPANEL_FACILITYCODES
                    Case 7
                        TransCode = 37
                    Case 8
                        TransCode = 38
                        ' Type 8 is logged without a credential or card number, even if the lookup
                        ' above found one.
                        Credential_ID = Guid.Empty
                        User.CardNumber = String.Empty
                    Case 9
                        TransCode = SETPANEL_GROUPUPDATE
                    Case 10
                        TransCode = SETPANEL_TZ
                    Case 11
                        TransCode = SETPANEL_TZAI
                    Case 12
                        TransCode = SETPANEL_TZAO
                        ' When automatic deletion on expiry is enabled (AutoDeleteOnExpiryType
                        ' above 0), a type-12 record that resolved both a person and a credential
                        ' passes them to DeleteExpired for this site.
                        If AutoDeleteOnExpiryType > 0 Then
                            If Not User_ID.Equals(Guid.Empty) AndAlso Not Credential_ID.Equals(Guid.Empty) Then
                                DeleteExpired(User_ID, Credential_ID, Site_ID)
                            End If
                        End If
                    Case 13
                        TransCode = 5
                    Case 14
                        TransCode = 2
                    ' Type 21's code depends on the device type, and device types not listed leave
                    ' TransCode at 0. A device number of 0 is logged as 16. Type 22 below follows
                    ' the same pattern, giving code 3 for its listed device types.
                    Case 21
                        Select Case User.DeviceType
                            Case 2, 3, 4, 8, 11, 15
                                TransCode = 4
                            Case 9
                                TransCode = CYVORIA_CHECK_STATUS
                            Case 23
                                TransCode = 160
                        End Select
                        If User.DeviceNumber = 0 Then
                            User.DeviceNumber = 16
                        End If
                    Case 22
                        Select Case User.DeviceType
                            Case 2, 3, 4, 5, 8, 9, 11, 15, 23
                                TransCode = 3
                        End Select
                        If User.DeviceNumber = 0 Then
                            User.DeviceNumber = 16
                        End If
                    Case 23
                        TransCode = SETPANEL_SUPINPUTNAMES
                    Case 24
                        TransCode = SETPANEL_READERNAMES
                        If User.DeviceType = 5 Then
                            TransCode = SETPANEL_READERNAMES
                        End If
                    Case 25
                        TransCode = SETPANEL_ACUNAME
                    Case 26
                        TransCode = 9
                    Case 27
                        ' Types 27, 28, 34 and 35 each choose between two codes, depending on
                        ' whether the device type equals SETPANEL_SUPINPUTNAMES.
                        If User.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            TransCode = SETPANEL_ELVTZALL
                        Else
                            TransCode = DOOR_UNLOCK_ALL_PANELS
                        End If
                    Case 28
                        If User.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            TransCode = 56
                        Else
                            TransCode = 16
                        End If
                    Case 30
                        TransCode = SETPANEL_DOORTIMER1
                    Case 31
                        TransCode = SETPANEL_AUXOUTPUTNAMES
                    Case 32
                        TransCode = 6
                    Case 33
                        TransCode = 7
                    Case 34
                        If User.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            TransCode = SETPANEL_DOORTIMER4
                        Else
                            TransCode = SETPANEL_MASTERPIN
                        End If
                    Case 35
                        If User.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            TransCode = SETPANEL_DOORTIMER5
                        Else
                            TransCode = SETPANEL_DOORNAMES
                        End If
                    Case 36
                        TransCode = 22
                    Case 37
                        TransCode = SETPANEL_AUXOUTPUTAUXINPUT
                    Case 38, 39
                        TransCode = SETPANEL_ELVTZFLOORS
                    Case 40
                        TransCode = SETPANEL_AUXOUTPUTPOWERFAILURE
                        ' Types 40, 43 and 44 call UpdateTimeZoneStatus with 1, and types 41 and
                        ' 45 call it with 0, using Device_ID as found by the device lookup
                        ' (Guid.Empty if none). These calls run before the Stat check, so they
                        ' happen even when the Alarm insert is suppressed.
                        UpdateTimeZoneStatus(Device_ID, 1, Panel.Id)
                    Case 41
                        TransCode = SETPANEL_ASSIGNOUTPUTREADERKEYPAD
                        UpdateTimeZoneStatus(Device_ID, 0, Panel.Id)
                    Case 42
                        TransCode = SETPANEL_TZDOORS
                    Case 43
                        TransCode = SETPANEL_SETREADERACCESSMODES
                        UpdateTimeZoneStatus(Device_ID, 1, Panel.Id)
                    Case 44
                        TransCode = SETPANEL_UPLOADALLCARDS
                        UpdateTimeZoneStatus(Device_ID, 1, Panel.Id)
                    Case 45
                        TransCode = SETPANEL_UPLOADCHANGEDCARDS
                        UpdateTimeZoneStatus(Device_ID, 0, Panel.Id)
                    Case 46
                        TransCode = SUPERINPUT_STATUS
                    Case 47
                        TransCode = CLIENTTEST_PANELS
                    Case 48
                        TransCode = SETPANEL_TZSI
                    Case 49
                        TransCode = SETPANEL_TZREADERS
                    Case 50
                        TransCode = RESETAP_STATUS
                    Case 51
                        TransCode = CHECKCOMM_SERVERSTATUS
                    Case 52
                        TransCode = DOORALARM_STATUS
                    Case 53
                        TransCode = AUXINPUT_STATUS
                    Case 71
                        TransCode = SETPANEL_NEWPASSWORD
                    Case 72
                        TransCode = 35
                    Case 73, 74
                        TransCode = AI_STATUS
                    Case 60
                        TransCode = SETPANEL_ELVTZ
                    Case 112
                        TransCode = SetAntiPassBackResetTimer
                    Case 113
                        TransCode = TOGGLE_LDOFF
                    ' Type 54 with a resolved credential arms or disarms the intrusion partitions
                    ' and areas tied to the reader in Device_ID. For each linked partition or
                    ' area, the credential holder's intrusion PIN on that row's panel is looked
                    ' up. Status from the door step decides the direction: "ON" passes False,
                    ' "OFF" passes True, and any other Status leaves the row untouched.
                    Case 54
                        TransCode = SETPANEL_AUXOUTPUTDOORALARMS2
                        If Not Credential_ID.Equals(Guid.Empty) Then
                            ' Partitions and areas are combined with UNION ALL into one shape (ID,
                            ' number, intrusion panel, kind), with partitions tagged 11 and areas
                            ' tagged 16 in Device_Type. A reader linked to both therefore produces
                            ' rows of each kind.
                            command = Common.GetNewCommand("SELECT  PartArea_ID, Number, Panel_ID, Device_Type " &
                            "FROM ( " &
                            "SELECT Present3IntrusionPartitions.IntrusionPartition_ID AS PartArea_ID, " &
                            "IntrusionPartition.Number AS Number, Present3IntrusionPartitions.IntrusionPanel_ID AS Panel_ID, 11 AS Device_Type " &
                            "FROM Reader " &
                            "INNER JOIN Present3 On Present3.ID = Reader.Present3_ID " &
                            "INNER JOIN Present3IntrusionPartitions ON Present3IntrusionPartitions.Present3_ID = Present3.ID " &
                            "INNER JOIN IntrusionPartition ON IntrusionPartition.ID = Present3IntrusionPartitions.IntrusionPartition_ID " &
                            "WHERE Reader.ID = @Reader_ID " &
                            "UNION ALL " &
                            "SELECT Present3IntrusionAreas.IntrusionArea_ID AS PartArea_ID, " &
                            "IntrusionArea.Number AS Number, Present3IntrusionAreas.IntrusionPanel_ID AS Panel_ID, 16 AS Device_Type " &
                            "FROM Reader " &
                            "INNER JOIN Present3 On Present3.ID = Reader.Present3_ID " &
                            "INNER JOIN Present3IntrusionAreas ON Present3IntrusionAreas.Present3_ID = Present3.ID " &
                            "INNER JOIN IntrusionArea ON IntrusionArea.ID = Present3IntrusionAreas.IntrusionArea_ID " &
                            "WHERE Reader.ID = @Reader_ID " &
                            ") s ", Common.GetNewConnection)
                            ' command and adapter are not declared in this method, so this case
                            ' reassigns state held outside it before filling the table.
                            command.Parameters.Add(Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, Device_ID))

                            'getting the relevant PartArea_ID for this timezone
                            adapter.SelectCommand = command
                            Dim dt As New DataTable
                            adapter.Fill(dt)

                            ' One PIN search per partition or area row, each on its own
                            ' connection. A row whose panel has no matching intrusion user from
                            ' either source is passed over without a call.
                            For Each row As DataRow In dt.Rows
                                Dim IntrusionUserFound As Boolean
                                IntrusionUserFound = False

                                ' First source for the PIN: the person's own intrusion user number
                                ' at this site, matched to an intrusion user on the row's panel.
                                ' Only the first returned row is used.
                                Dim IntrusionSql As String = "SELECT IntrusionUser.PIN " &
                                "FROM IntrusionUser " &
                                "INNER JOIN PersonSettingsBySite ON PersonSettingsBySite.IntrusionUserNumber = IntrusionUser.Number " &
                                "INNER JOIN PersonCredentials ON PersonCredentials.Person_ID = PersonSettingsBySite.Person_ID " &
                                "WHERE PersonCredentials.Credential_ID = @Credential_ID AND PersonSettingsBySite.Site_ID = @Site_ID AND IntrusionUser.Panel_ID = @Panel_ID "

                                Using conn As DbConnection = Common.GetNewConnection()
                                    conn.Open()

                                    Using cmd As DbCommand = Common.GetNewCommand(IntrusionSql, conn)

                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                        ' Panel_ID here is the row's intrusion panel, not the
                                        ' access panel that sent the record.
                                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, row("Panel_ID")))

                                        Using reader As DbDataReader = cmd.ExecuteReader
                                            If reader.HasRows Then
                                                reader.Read()
                                                IntrusionUserFound = True
                                                If Status = "ON" Then
                                                    If row("Device_Type") = SETPANEL_MASTERPIN Then 'indicates this is an intrusion partition and not timezone event 
                                                        ArmDisarmPartition(False, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                    ElseIf row("Device_Type") = 16 Then
                                                        ArmDisarmArea(False, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                    End If
                                                ElseIf Status = "OFF" Then
                                                    If row("Device_Type") = SETPANEL_MASTERPIN Then 'indicates this is an intrusion partition and not timezone event 
                                                        ArmDisarmPartition(True, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                    ElseIf row("Device_Type") = 16 Then
                                                        ArmDisarmArea(True, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                    End If
                                                End If
                                            End If
                                        End Using

                                        ' Second source, used when the person has none: the
                                        ' intrusion user number of a group the credential belongs
                                        ' to at this site. Rows are ordered by group number, so
                                        ' the lowest-numbered group's PIN is used.
                                        If IntrusionUserFound = False Then
                                            IntrusionSql = "SELECT IntrusionUser.PIN " &
                                                    "FROM CredentialSiteGroups " &
                                                    "INNER JOIN Credential ON Credential.ID = CredentialSiteGroups.Credential_ID " &
                                                    "INNER JOIN [Group] ON [Group].ID = CredentialSiteGroups.Group_ID " &
                                                    "INNER JOIN IntrusionUser ON IntrusionUser.Number = [Group].IntrusionUserNumber " &
                                                    "WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID AND IntrusionUser.Panel_ID = @Panel_ID ORDER BY [Group].Number "
                                            ' The same command is reused with its three parameters
                                            ' still attached; only the text changes. The first
                                            ' reader has already been disposed, which lets the
                                            ' command execute again on the open connection.
                                            cmd.CommandText = IntrusionSql
                                            Using reader As DbDataReader = cmd.ExecuteReader
                                                If reader.HasRows Then
                                                    reader.Read()
                                                    If Status = "ON" Then
                                                        If row("Device_Type") = SETPANEL_MASTERPIN Then 'indicates this is an intrusion partition and not timezone event 
                                                            ArmDisarmPartition(False, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                        ElseIf row("Device_Type") = 16 Then
                                                            ArmDisarmArea(False, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                        End If
                                                    ElseIf Status = "OFF" Then
                                                        If row("Device_Type") = SETPANEL_MASTERPIN Then 'indicates this is an intrusion partition and not timezone event 
                                                            ArmDisarmPartition(True, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                        ElseIf row("Device_Type") = 16 Then
                                                            ArmDisarmArea(True, row("Number"), reader("PIN").ToString, Site_ID, row("Panel_ID"))
                                                        End If
                                                    End If
                                                End If
                                            End Using
                                        End If

                                    End Using
                                    conn.Close()
                                End Using
                            Next
                        End If

                    Case 55
                        TransCode = READERACCESS_STATUS

                    Case 75
                        TransCode = DMA_DATA_REQUEST

                    Case 76
                        TransCode = SDIM_STATUS

                    Case 77
                        TransCode = VIEWMEMORY
                    Case 78
                        TransCode = 73
                    Case 56
                        TransCode = VIEWMEMORYLOOPBACK
                    Case 79
                        TransCode = SETPANEL_TZALLDELETE
                    Case 80
                        TransCode = SETPANEL_ELVTZALLDELETE
                    Case 81
                        TransCode = DOORALARM_STATUSR11
                    Case 82
                        TransCode = SETPANEL_ELVTZFLOORSMANUAL
                    Case 83
                        TransCode = TOGGLE_TZON
                    Case 85
                        TransCode = ELV_FLOOR_UNSECURE

                    Case 98
                        DbLog = False

                    Case 99
                        DbLog = False
                    Case 86
                        TransCode = TOGGLE_TZOFF
                    Case 87
                        TransCode = 81
                    Case 88
                        TransCode = PULSE_BRKSDENIED
                    Case 89
                        TransCode = 80
                    Case 90
                        TransCode = PULSE_BRKS
                    Case 114
                        TransCode = TRANS_ACK
                    Case 115
                        TransCode = 150
                    Case 116
                        TransCode = 151
                    Case 117
                        TransCode = SYNC_CLOCK
                    Case 118
                        TransCode = 153
                    Case 119
                        TransCode = 154
                    Case 120
                        TransCode = TRIGGER_CARDCOUNT
                    Case 121
                        TransCode = TOGGLE_LD
                    Case 122
                        TransCode = CYVORIA_GO_ONLINE
                    Case 123
                        TransCode = 158
                    Case 124
                        TransCode = 124
                    Case 125
                        TransCode = 161
                    Case 126
                        TransCode = 162
                    Case 127
                        TransCode = 163
                    Case 128
                        TransCode = 164
                    Case 129
                        TransCode = 165
                    Case 130
                        TransCode = 166
                    Case 131
                        TransCode = 167
                    Case 132
                        TransCode = 386
                    Case 133
                        TransCode = 388
                    Case 134
                        TransCode = ELV_FLOOR_SECURE
                End Select

                If DbLog = True Then
                    ' Appends the parsed timestamp to the record as the date, a space and the time
                    ' of day, with the date formatted by the current culture. The record with this
                    ' suffix is what ends up in Panels and back in DataPkg.
                    thispass = thispass + CStr(User.TimeStamp.Date) + " " + User.TimeStamp.TimeOfDay.ToString
                    Dim Stat As String
                    ' Any nonzero Alarm counts as True here: alarm records start with status "N"
                    ' and others with "C".
                    If Alarm Then
                        Stat = "N"
                    Else
                        Stat = "C"
                    End If

                    ' Transaction settings are looked up by the device, or by the panel when no
                    ' device was found, together with TransCode. If a setting exists, its logging
                    ' filter decides Stat for this timestamp, and for non-alarm records a
                    ' resulting "N" is then replaced by the setting's response instructions.
                    ' Without a setting, Stat keeps its "N" or "C" default.
                    Dim TranSettingID As Guid = GetTransactionSettings(If(Not Device_ID.Equals(Guid.Empty), Device_ID, Panel.Id), TransCode)
                    If Not TranSettingID.Equals(Guid.Empty) Then
                        Stat = GetTransSettingsLoggingFileter(TranSettingID, User.TimeStamp, Site_ID, Panel.Id)
                        If Not Alarm Then
                            If Stat = "N" Then
                                Stat = GetTransSettingsResponseInstructions(TranSettingID)
                            End If
                        End If
                    End If

                    ' TransCode 124 and a Stat of "D" suppress the Alarm insert, the last-seen
                    ' update and the output send. The follow-up steps below (limited uses,
                    ' password uploads, status updates) still run.
                    If TransCode <> 124 Then
                        If Stat <> "D" Then

                            ' When the panel's regional time zone differs from the server's, the
                            ' record time is moved by the hours and minutes between it and the
                            ' server's current time; the days and seconds of that difference are
                            ' dropped. For example, a stamp of 09:00:10 with the server clock at
                            ' 14:07:30 gives a difference of 5:07:20 and a new stamp of 14:07:10.
                            If Panel.RegionalTimeZone <> TimeZoneInfo.Local.Id AndAlso TimeZoneInfo.FindSystemTimeZoneById(Panel.RegionalTimeZone) IsNot Nothing Then
                                Dim ts As New TimeSpan()
                                ts = Now().Subtract(User.TimeStamp)
                                User.TimeStamp = User.TimeStamp.AddHours(ts.Hours)
                                User.TimeStamp = User.TimeStamp.AddMinutes(ts.Minutes)

                            End If

                            Using conn As DbConnection = Common.GetNewConnection()
                                Using cmd As DbCommand = Common.GetNewCommand("INSERT INTO Alarm (ID, Credential_Number, GivenName, Surname, Type, [DateTime], Status, DateTimeDone, Site_ID, Panel_ID, TransType, AccessType_ID, Credential_ID, Person_ID, Direction, Location, DeviceType, Device_Number) VALUES (NewID(), @Credential_Number, @GivenName, @Surname, @Type, @DateTime, @Status, @DateTimeDone, @Site_ID, @Panel_ID, @TransType, @AccessType_ID, @Credential_ID, @Person_ID, @readerdirection, @Location, @DeviceType, @Device_Number)", conn)
                                    ' An empty or whitespace card number, first name or surname is
                                    ' stored as NULL rather than as an empty string.
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_Number", DbDataType.NVarChar, DOORALARM_STATUS, If(String.IsNullOrWhiteSpace(User.CardNumber), DBNull.Value, CObj(User.CardNumber))))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, DOORALARM_STATUS, If(Trim(FirstName) = "", DBNull.Value, CObj(FirstName))))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, DOORALARM_STATUS, If(Trim(LastName) = "", DBNull.Value, CObj(LastName))))
                                    ' Type 1 marks an alarm record and 2 a normal one. DateTime
                                    ' and DateTimeDone both get the record time converted to UTC,
                                    ' and ToUniversalTime treats a time of unspecified kind as
                                    ' local.
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, If(Alarm, 1, 2)))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, CObj(User.TimeStamp.ToUniversalTime())))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Status", DbDataType.NVarChar, 1, CObj(Stat)))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@DateTimeDone", DbDataType.DateTime, 8, CObj(User.TimeStamp.ToUniversalTime())))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, CObj(Site_ID)))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, CObj(Panel.Id)))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, CObj(TransCode)))
                                    ' AccessType_ID, Credential_ID and Person_ID are inserted as
                                    ' NULL when they are still Guid.Empty.
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@AccessType_ID", DbDataType.UniqueIdentifier, 16, If(Not Device_ID.Equals(Guid.Empty), CObj(Device_ID), DBNull.Value)))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, If(Not Credential_ID.Equals(Guid.Empty), CObj(Credential_ID), DBNull.Value)))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, If(Not User_ID.Equals(Guid.Empty), CObj(User_ID), DBNull.Value)))
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, CObj(User.DeviceNumber)))

                                    ' The INSERT text references @readerdirection unconditionally,
                                    ' so each branch adds it. It carries Direction only for device
                                    ' type 1 with the listed transaction types, and NULL
                                    ' otherwise.
                                    Select Case User.DeviceType
                                        Case 1
                                            Select Case (User.TransactionType)
                                                Case 1 To 10, 55, 86 To 90, 123
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@readerdirection", DbDataType.Int, 4, CObj(Direction)))
                                                Case Else
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@readerdirection", DbDataType.Int, 4, DBNull.Value))
                                            End Select
                                        Case Else
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@readerdirection", DbDataType.Int, 4, DBNull.Value))
                                    End Select

                                    ' In Visual Basic a Nothing string compares equal to "", so
                                    ' both an unnamed and an unresolved location are stored as
                                    ' NULL.
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Location", DbDataType.NVarChar, SETPANEL_AUXOUTPUTDOORALARMS2, If(DoorName = "", DBNull.Value, CObj(DoorName))))

                                    ' Device type 0 is stored as NULL and 5 is stored as 8. For
                                    ' example, a record parsed with device type 5 is logged as 8,
                                    ' while type 3 stays 3.
                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@DeviceType", DbDataType.Int, 4, If(User.DeviceType = 0, DBNull.Value, CObj(If(User.DeviceType = 5, 8, User.DeviceType)))))

                                    conn.Open()
                                    cmd.ExecuteNonQuery()
                                    conn.Close()
                                End Using
                            End Using

                            ' Last-seen tracking applies only to device type 1 records that
                            ' resolved both a credential and a person, and only for the listed
                            ' codes. Device_ID here is the reader found by the reader lookup, or
                            ' Guid.Empty.
                            If User.DeviceType = 1 Then
                                If Not Credential_ID.Equals(Guid.Empty) Then
                                    If Not User_ID.Equals(Guid.Empty) Then
                                        Select Case TransCode
                                            Case 1, 24, 25, 61, 79, 80
                                                UpdateLastSeen(User_ID, Credential_ID, Device_ID, User.TimeStamp.ToUniversalTime(), Site_ID)
                                        End Select
                                    End If
                                End If
                            End If

                            ' The event goes to the output modules with a UTC time and the
                            ' resolved names. The credential argument is the record's own
                            ' User.CredentialID, while CardNumber may already have been replaced
                            ' by the stored Credential.Number.
                            OutputModuleSettings.Send(TransCode, User.TimeStamp.ToUniversalTime(), User.DeviceNumber, DoorName, Device_ID, Panel.Id, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, User.CredentialID, User.CardNumber, User_ID, CustomID, FirstName, LastName, Email)
                        End If
                    End If


                    ' Limited-use countdown for transaction type 1 on device types 1,
                    ' SETPANEL_DOORNAMES and SETPANEL_AUXINPUTNAMES. Only temporary credentials at
                    ' this site with a non-NULL LimitedUses take part, and only when
                    ' CheckIfCardCountDownEnabled, given the panel's serial, type and the
                    ' PollPanelTypeStatus callback, reports countdown as enabled.
                    Select Case User.TransactionType
                        Case 1
                            If User.DeviceType = 1 Or User.DeviceType = SETPANEL_DOORNAMES Or User.DeviceType = SETPANEL_AUXINPUTNAMES Then
                                If Not Credential_ID.Equals(Guid.Empty) Then
                                    SqlString = "SELECT LimitedUses FROM CredentialSettingsBySite WITH (NOLOCK) WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID AND IsTemporary = 1 "

                                    Using connection As DbConnection = Common.GetNewConnection()
                                        Using command As DbCommand = Common.GetNewCommand(SqlString, connection)
                                            command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                            command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                            connection.Open()

                                            Using reader As DbDataReader = command.ExecuteReader
                                                If reader.HasRows Then

                                                    While reader.Read()

                                                        If Not IsDBNull(reader("LimitedUses")) Then
                                                            If CheckIfCardCountDownEnabled(Panel.Serial, Panel.ACUType, AddressOf PollPanelTypeStatus) Then
                                                                LimitedUses = CInt(reader("LimitedUses"))

                                                                ' A positive count is written back one lower, and
                                                                ' the person's LastUpdate is stamped with a fixed
                                                                ' principal ID. For example, 3 is stored as 2 with
                                                                ' no further action; 1 is stored as 0 and triggers
                                                                ' the package refresh below; 0 is left as it is but
                                                                ' still triggers the refresh.
                                                                If LimitedUses > 0 Then
                                                                    Using connection2 As DbConnection = Common.GetNewConnection()
                                                                        Using command2 As DbCommand = Common.GetNewCommand("UPDATE CredentialSettingsBySite SET LimitedUses = @LimitedUses WHERE CredentialSettingsBySite.Credential_ID = @Credential_ID AND CredentialSettingsBySite.Site_ID = @Site_ID; Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = (SELECT TOP 1 Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID ) ", connection2)
                                                                            command2.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                                                            command2.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                                                            ' The new value is computed from the count just read
                                                                            ' rather than decremented in SQL, so the stored
                                                                            ' count is LimitedUses - 1 as seen at read time.
                                                                            command2.Parameters.Add(Common.CreateParameterWithValue("@LimitedUses", DbDataType.Int, 4, LimitedUses - 1))
                                                                            command2.Parameters.Add(Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                                                                            connection2.Open()

                                                                            command2.ExecuteNonQuery()

                                                                            connection2.Close()
                                                                        End Using
                                                                    End Using
                                                                End If
                                                                ' When uses are exhausted, the credential's site
                                                                ' packages are rebuilt with update type 'U' and
                                                                ' sp_MarkLocksDirtyByCredential is run for the
                                                                ' credential. Both run in one batch on a fresh
                                                                ' connection.
                                                                If LimitedUses = 0 Or LimitedUses - 1 = 0 Then
                                                                    SqlString = "EXEC [sp_CredentialSitePackages] @CredentialID = @Credential_ID, @SiteID = @Site_ID, @UpdateType = 'U'; EXEC [sp_MarkLocksDirtyByCredential] @Credential_ID; "

                                                                    Using connection2 As DbConnection = Common.GetNewConnection()
                                                                        Using command2 As DbCommand = Common.GetNewCommand(SqlString, connection2)
                                                                            command2.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                                                            command2.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                                                            connection2.Open()

                                                                            command2.ExecuteNonQuery()
                                                                            connection2.Close()
                                                                        End Using
                                                                    End Using
                                                                End If
                                                            End If
                                                        End If
                                                    End While
                                                End If
                                            End Using

                                            connection.Close()
                                        End Using
                                    End Using
                                End If
                            End If
                    End Select

                    ' A new-password code triggers a re-upload to the panel in this order: device
                    ' statuses, clock sync, time zones and groups, readers, time zone assignments
                    ' and finally the password.
                    If TransCode = SETPANEL_NEWPASSWORD Then
                        GetAllDeviceStatus(Site_ID, Panel.Id, ACUType)
                        SetUploadACUTimeSync(Site_ID, Panel.Id)

                        SetUploadTZandGroups(Site_ID, Panel.Id, ACUType)
                        SetUploadReaders(Site_ID, Panel.Id, ACUType)
                        AssignTimeZones(Site_ID, Panel.Id, ACUType)
                        SetUploadACUPassword(Site_ID, Panel.Id, ACUType)

                    ElseIf TransCode = 35 Then
                        CreatePackage(SETPANEL_Version, 0, 0, 0, Nothing, Nothing, Panel.Id, Site_ID)
                        AllowDuplicatePINS(Panel.Id)
                        CheckIfExtendedMemory(Panel.Id)
                        SetCallbackTime(Panel.Id, Site_ID)
                    ElseIf TransCode = ELV_FLOOR_UNSECURE Then
                        If Not Credential_ID.Equals(Guid.Empty) Then
                            Using connection As DbConnection = Common.GetNewConnection()
                                Using command As DbCommand = Common.GetNewCommand("UPDATE Credential SET IsActive = 0, LastUpdate = GetUTCDate(), LastUpdateBy = @PrincipalID WHERE ID = @Credential_ID; Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = (SELECT TOP 1 Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID ) ", connection)
                                    command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                    command.Parameters.Add(Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                                    connection.Open()

                                    command.ExecuteNonQuery()
                                    connection.Close()
                                End Using
                            End Using

                            SqlString = "EXEC [sp_CredentialPackages] @CredentialID = @Credential_ID, @UpdateType = 'U';  EXEC [sp_MarkLocksDirtyByCredential] @Credential_ID; "

                            Using connection As DbConnection = Common.GetNewConnection()
                                Using command As DbCommand = Common.GetNewCommand(SqlString, connection)
                                    command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                                    connection.Open()

                                    command.ExecuteNonQuery()
                                    connection.Close()
                                End Using
                            End Using
                        End If


                    End If

                    ' The status updates below need a resolved device, so records whose Device_ID
                    ' is still Guid.Empty stop here.
                    If Not Device_ID.Equals(Guid.Empty) Then

                        ' Devices of type SETPANEL_READERNAMES use their own mapping. Codes 6 and
                        ' 19 set ArmedStatus 1, and 7 and 18 set 2. The reason written to
                        ' ArmedStatusReason is 2 for codes 6 and 7, 3 for the
                        ' SETPANEL_AUXOUTPUTNAMES pair, and 0 otherwise.
                        If User.DeviceType = SETPANEL_READERNAMES Then
                            Dim ArmedStatus As Integer = 0
                            Dim TroubleStatus As Integer = 0
                            Dim DevStatus As Integer
                            Select Case TransCode
                                Case 6, 7, 18, 19
                                    Select Case TransCode
                                        Case 6, 19
                                            ArmedStatus = 1
                                        Case 7, 18
                                            ArmedStatus = 2
                                    End Select
                                    Select Case TransCode
                                        Case 6, 7
                                            TroubleStatus = 2
                                        Case SETPANEL_AUXOUTPUTNAMES To SETPANEL_AUXOUTPUTNAMES + 1
                                            TroubleStatus = 3
                                    End Select

                                    ' Only the armed fields and their timestamp change for these
                                    ' codes; Status is left as it is.
                                    SqlString = "UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "

                                    Using conn As DbConnection = Common.GetNewConnection()
                                        Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, CObj(Device_ID)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatusReason", DbDataType.Int, 4, CObj(TroubleStatus)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatus", DbDataType.Int, 4, CObj(ArmedStatus)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, CObj(DateTime.UtcNow)))

                                            conn.Open()

                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                                ' Status updates for this device type start from DevStatus 4. In
                                ' the DOORALARM_STATUS pair, code 50 sets reason 2 with status 1,
                                ' and code 51 sets reason 3. In the CHECKCOMM_SERVERSTATUS pair,
                                ' 54 sets ArmedStatus 1 and 55 sets 2. The remaining codes map 3
                                ' and 9 to 4, 4 to 2, and 10, 14 and 15 to 3.
                                Case 3, 4, 9, 10, 14, 15, DOORALARM_STATUS To DOORALARM_STATUS + 1, CHECKCOMM_SERVERSTATUS To CHECKCOMM_SERVERSTATUS + 1
                                    DevStatus = 4
                                    Select Case TransCode
                                        Case DOORALARM_STATUS To DOORALARM_STATUS + 1
                                            Select Case TransCode
                                                Case 50
                                                    TroubleStatus = 2
                                                    DevStatus = 1
                                                Case 51
                                                    TroubleStatus = 3
                                            End Select
                                            SqlString = "UPDATE DeviceStatus SET Status = @Status, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case CHECKCOMM_SERVERSTATUS To CHECKCOMM_SERVERSTATUS + 1
                                            Select Case TransCode
                                                Case 54
                                                    ArmedStatus = 1
                                                Case 55
                                                    ArmedStatus = 2
                                            End Select
                                            SqlString = "UPDATE DeviceStatus SET Status = @Status, ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case Else
                                            Select Case TransCode
                                                Case 3, 9
                                                    DevStatus = 4
                                                Case 4
                                                    DevStatus = 2
                                                Case 10, 14, 15
                                                    DevStatus = 3
                                            End Select
                                            SqlString = "UPDATE DeviceStatus SET Status = @Status WHERE Device_ID = @Device_ID "
                                    End Select

                                    ' All three statements share one list of five parameters, so
                                    ' the command also carries values that the chosen statement
                                    ' does not reference.
                                    Using conn As DbConnection = Common.GetNewConnection()
                                        Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, CObj(Device_ID)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, CObj(DevStatus)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatusReason", DbDataType.Int, 4, CObj(TroubleStatus)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatus", DbDataType.Int, 4, CObj(ArmedStatus)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, CObj(DateTime.UtcNow)))

                                            conn.Open()

                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                            End Select
                        Else

                            Select Case TransCode
                                Case 1
                                    Using conn As DbConnection = Common.GetNewConnection()
                                        Using cmd As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET TroubleStatus = 3 WHERE Device_ID = @Device_ID ", conn)
                                            ' TransCode 1 sets TroubleStatus 3 on the door ID held
                                            ' in EntranceReader2, not on Device_ID. That ID is
                                            ' filled only by the reader lookup for device type 1.
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, CObj(EntranceReader2)))
                                            conn.Open()

                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using

                                ' The listed codes, including the range from 24 up to
                                ' SETPANEL_TZAO, set the device's Status to 4.
                                Case 2, 8, 24 To SETPANEL_TZAO, 46, 60, READERACCESS_STATUS, VIEWMEMORYLOOPBACK
                                    Using conn As DbConnection = Common.GetNewConnection()
                                        Using cmd As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET Status = 4 WHERE Device_ID = @Device_ID ", conn)
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, CObj(Device_ID)))
                                            conn.Open()

                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using

                                ' Armed-state codes. ArmedReason is chosen first (2, 3 or 4,
                                ' otherwise 0), then one UPDATE statement is picked that sets
                                ' ArmedStatus to 1, 2 or 0 and, for some codes, TroubleStatus. For
                                ' example, code 6 reaching this case on a device of type 3 gets
                                ' ArmedReason 2 and ArmedStatus 1.
                                Case 6, 7, SETPANEL_MASTERPIN, SETPANEL_DOORNAMES, 16, DOOR_UNLOCK_ALL_PANELS, SETPANEL_AUXOUTPUTNAMES, SETPANEL_DOORTIMER1, 22, SETPANEL_AUXOUTPUTAUXINPUT, SETPANEL_TZSI, SETPANEL_TZREADERS, DOORALARM_STATUS, AUXINPUT_STATUS, SUPERINPUT_STATUS, CLIENTTEST_PANELS, CHECKCOMM_SERVERSTATUS, RESETAP_STATUS, 56 To SETPANEL_DOORTIMER5
                                    Dim UpdateSql As String = ""
                                    Dim ArmedReason As Integer
                                    Select Case TransCode
                                        Case 6, 7, 11, 12, SETPANEL_TZSI To SETPANEL_TZSI + 1, 58, 59
                                            ArmedReason = 2
                                        Case 16, 17, 18, 19, 52, 53, 56, 57
                                            ArmedReason = 3
                                        Case 22
                                            ArmedReason = 4
                                        Case 23
                                            ArmedReason = 2
                                            ' Code 23 also queues a server package through the
                                            ' InsertServerPackage procedure, using a fresh ID.
                                            ' Device type 8 gets one set of RequestedAction,
                                            ' MemoryLocation and MemoryAmount values and every
                                            ' other device type gets the other set. The status
                                            ' update that follows clears TimedUnlock.
                                            Using conn As DbConnection = Common.GetNewConnection()
                                                Using cmd As DbCommand = Common.GetNewCommand("[InsertServerPackage]", conn)
                                                    cmd.CommandType = CommandType.StoredProcedure
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CObj(Guid.NewGuid())))
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, CObj(Panel.Id)))
                                                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, CObj(Site_ID)))
                                                    cmd.Parameters.Add(Common.CreateParameter("@RequestedAction", DbDataType.Int, 4))
                                                    cmd.Parameters.Add(Common.CreateParameter("@MemoryLocation", DbDataType.NVarChar, SETPANEL_TZ))
                                                    cmd.Parameters.Add(Common.CreateParameter("@MemoryAmount", DbDataType.Int, 4))
                                                    If User.DeviceType = 8 Then
                                                        cmd.Parameters("@RequestedAction").Value = 5
                                                        cmd.Parameters("@MemoryLocation").Value = 769
                                                        cmd.Parameters("@MemoryAmount").Value = 8
                                                    Else
                                                        cmd.Parameters("@RequestedAction").Value = 6
                                                        cmd.Parameters("@MemoryLocation").Value = 918
                                                        cmd.Parameters("@MemoryAmount").Value = 5
                                                    End If
                                                    conn.Open()

                                                    cmd.ExecuteNonQuery()
                                                    conn.Close()
                                                End Using
                                            End Using
                                        Case Else
                                            ArmedReason = 0
                                    End Select

                                    Select Case TransCode
                                        Case 16
                                            UpdateSql = "UPDATE DeviceStatus SET TroubleStatus = 0, ArmedStatus = 1, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case 17
                                            UpdateSql = "UPDATE DeviceStatus SET TroubleStatus = 3, ArmedStatus = 2, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case 6, 11, 19, 45, 53, 56, 58
                                            ' On device type 8 with code SETPANEL_MASTERPIN, the
                                            ' armed update also clears TroubleStatus. The matching
                                            ' SETPANEL_DOORNAMES case below sets TroubleStatus to
                                            ' 3.
                                            If User.DeviceType = 8 AndAlso TransCode = SETPANEL_MASTERPIN Then
                                                UpdateSql = "UPDATE DeviceStatus SET  TroubleStatus = 0, ArmedStatus = 1, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            Else
                                                UpdateSql = "UPDATE DeviceStatus SET ArmedStatus = 1, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            End If
                                        Case 7, 12, 18, 22, 44, 52, 57, 59
                                            If User.DeviceType = 8 AndAlso TransCode = SETPANEL_DOORNAMES Then
                                                UpdateSql = "UPDATE DeviceStatus SET TroubleStatus = 3, ArmedStatus = 2, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            Else
                                                UpdateSql = "UPDATE DeviceStatus SET ArmedStatus = 2, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            End If
                                        Case 23
                                            ' Code 23 leaves ArmedStatus unchanged and only
                                            ' refreshes the reason, the timestamp and TimedUnlock.
                                            UpdateSql = "UPDATE DeviceStatus SET ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn, TimedUnlock = NULL WHERE Device_ID = @Device_ID "
                                        Case Else
                                            UpdateSql = "UPDATE DeviceStatus SET ArmedStatus = 0, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                    End Select

                                    If Not String.IsNullOrWhiteSpace(UpdateSql) Then
                                        Using conn As DbConnection = Common.GetNewConnection()
                                            Using cmd As DbCommand = Common.GetNewCommand(UpdateSql, conn)
                                                cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, CObj(DateTime.UtcNow)))
                                                cmd.Parameters.Add(Common.CreateParameterWithValue("@ArmedStatusReason", DbDataType.Int, 4, CObj(ArmedReason)))
                                                cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, CObj(Device_ID)))

                                                conn.Open()

                                                cmd.ExecuteNonQuery()
                                                conn.Close()
                                            End Using
                                        End Using
                                    End If

                                ' Time zone codes update this panel's TimeZoneStatus row, with
                                ' Device_ID used as the time zone ID. Status is 1 for codes 31, 33
                                ' and SETPANEL_UPLOADALLCARDS, and 0 otherwise.
                                Case SETPANEL_AUXOUTPUTPOWERFAILURE, SETPANEL_ASSIGNOUTPUTREADERKEYPAD, SETPANEL_SETREADERACCESSMODES, SETPANEL_UPLOADALLCARDS, SETPANEL_UPLOADCHANGEDCARDS

                                    Select Case TransCode
                                        Case 31, 33, SETPANEL_UPLOADALLCARDS
                                            SqlString = "UPDATE TimeZoneStatus SET Status = 1 WHERE TimeZone_ID = @TimeZone_ID AND Panel_ID = @Panel_ID "
                                        Case Else
                                            SqlString = "UPDATE TimeZoneStatus SET Status = 0 WHERE TimeZone_ID = @TimeZone_ID AND Panel_ID = @Panel_ID "
                                    End Select

                                    Using conn As DbConnection = Common.GetNewConnection()
                                        Using cmd As DbCommand = Common.GetNewCommand(SqlString, conn)

                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, CObj(Device_ID)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, CObj(Panel.Id)))

                                            conn.Open()

                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                                ' Code 124 clears TroubleStatus. It reaches here even though its
                                ' Alarm insert was suppressed above.
                                Case 124
                                    Using conn As DbConnection = Common.GetNewConnection()
                                        Using cmd As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET TroubleStatus = 0 WHERE Device_ID = @Device_ID ", conn)
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, CObj(Device_ID)))
                                            conn.Open()

                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                                ' The remaining codes set Status from a small table: 4, 63, 64, 65
                                ' and 77 give 2; 10, 14, 15 and 66 give 3; 3 and 9 give 4;
                                ' anything else gives 0.
                                Case Else
                                    Dim Status2 As Integer
                                    Select Case TransCode
                                        Case 4, 63, 64, 65, 77
                                            Status2 = 2
                                        Case 10, 14, 15, 66
                                            Status2 = 3
                                        Case 3, 9
                                            Status2 = 4
                                        Case Else
                                            Status2 = 0
                                    End Select

                                    Using conn As DbConnection = Common.GetNewConnection()
                                        Using cmd As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET Status = @Status WHERE Device_ID = @Device_ID ", conn)
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, CObj(Device_ID)))
                                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, CObj(Status2)))
                                            conn.Open()

                                            cmd.ExecuteNonQuery()
                                            conn.Close()
                                        End Using
                                    End Using
                            End Select
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions raised while processing the record land here. The panel's name is
                ' read from the database, and a system log entry records the panel name, the error
                ' number and description, and the device type, device number and transaction type
                ' held in User.
                Using conn As DbConnection = Common.GetNewConnection()
                    Using command As DbCommand = Common.GetNewCommand("SELECT Name FROM Panel WITH (NOLOCK) WHERE ID = @Panel_ID ", conn)
                        command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                        conn.Open()

                        Using reader As DbDataReader = command.ExecuteReader()
                            If reader.HasRows Then
                                reader.Read()
                                Dim PanelName = CStr(reader("Name"))
                            End If
                        End Using

                        conn.Close()
                    End Using
                End Using

                WriteSystemLog(Site_ID, SystemTransactionType.Error, "Error Processing New Transactions: '" & Panel.Name & "' " & CStr(Err.Number) & " " & Err.Description & Environment.NewLine & "Device Type: " & CStr(User.DeviceType) & Environment.NewLine & "Device Number: " & CStr(User.DeviceNumber) & Environment.NewLine & "Transaction: " & CStr(User.TransactionType))
            End Try
            ' The record is appended even after a caught error, so the caller gets it back whether
            ' or not its logging completed.
            Panels += thispass
            ' Mid from TransactionLength + 1 drops exactly the characters that Left took. For
            ' example, with a record length of 20, a 45-character buffer yields records of 20, 20
            ' and 5 characters.
            DataPkg = Mid(DataPkg, Panel.TransactionLength + 1)
        End While
        ' The caller's DataPkg is replaced by the processed records, and Panels is cleared.
        DataPkg = Panels
        Panels = Nothing
    End Sub

End Class
