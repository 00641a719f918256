' Walks a buffer of fixed-length panel transaction records one record at a time and turns each
' record into a logged event. For each record it parses a TransactionData, looks up a device name
' and ID in the database, finds the credential and person either by credential ID or by card
' number, and maps the transaction type to a command id. That command id then drives the Alarm row
' insert, the hand-off to OutputModuleSettings.Send, follow-up credential, arm/disarm and package
' actions, and the DeviceStatus or TimeZoneStatus updates keyed by the resolved device ID. Each
' step opens its own connection, so writes already made for a record stay in place if a later step
' throws. On return DataPkg no longer holds the input; it holds the concatenated records, and each
' record that reached the logging stage has its date and time text appended.
Imports Comms.CommsGlobal
Imports System.Data.Common
Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' DataPkg is read as a run of records, each Panel.TransactionLength characters long, and is
    ''' replaced on exit; the other ByRef arguments are only read. Alarm chooses the Alarm row type
    ''' (1 or 2) and the default status ("N" or "C"), and it decides whether the card-number
    ''' fallback lookups run at all. Panel.TransactionLength must be above zero: with zero, Left
    ''' yields an empty record and Mid(DataPkg, 1) returns the whole string, so DataPkg would never
    ''' shrink.
    ''' </summary>
    Public Sub AssembleTransNew(ByRef DataPkg As String, ByRef Site_ID As Guid, ByRef Panel As ACUListType, ByRef Alarm As Boolean)

        ' Raw text of the current record. Once the record reaches the logging stage, its date and
        ' time text is appended, and the result is added to sAssembledData whether or not
        ' processing succeeded.
        Dim strTransactionPkg As String = String.Empty
        ' Parsed form of the current record. It is only replaced when the TransactionData
        ' constructor succeeds, so after a parse failure it still holds the previous record's
        ' values.
        Dim MyTransaction As New TransactionData
        ' Display name stored as Location and passed to the output module; Nothing and an empty
        ' string both end up as a database NULL.
        Dim DeviceName As String = Nothing
        ' Reused for every query of a record; the name lookup runs only when this is not Nothing,
        ' which is why it is cleared before the device-type switch.
        Dim sql As String

        ' ID of whichever row the name lookup matched: a door, input, time zone, auxiliary output,
        ' floor, reader or IOCB row. The reader lookup overwrites it with the reader's ID when it
        ' runs. Later steps use it as the transaction-settings key, as AccessType_ID, as
        ' DeviceStatus.Device_ID and as TimeZoneStatus.TimeZone_ID.
        Dim ReaderGuid As Guid
        ' Trimmed person fields; the names are written to the Alarm row, while email is only
        ' passed to the output module.
        Dim givenName As String
        Dim lastName As String
        Dim email As String

        ' Person resolved for the record; Guid.Empty means no match and is stored as NULL in the
        ' Alarm row.
        Dim Person_ID As Guid
        ' Holds the Door_ID returned with the reader lookup, not a credential ID; its only later
        ' use is the TroubleStatus update for command 1.
        Dim credID As Guid

        ' Person's CustomID, passed only to the output module and never written to the Alarm row.
        Dim CustomID As String

        ' Command id derived from the transaction type. It is logged as TransType and drives every
        ' step after the mapping. Transaction types with no mapping leave it at 0 from the
        ' per-record reset.
        Dim commandid As Integer
        ' Cleared only for transaction types 98 and 99, which then skip logging, output and all
        ' status updates.
        Dim SendToOutputModule As Boolean
        ' Set to "ON" or "OFF" by the door-device branch and read only by the intrusion arm/disarm
        ' step of transaction type 54. Any other value, including Nothing, means that step finds a
        ' PIN but makes no arm or disarm call.
        Dim Partition As String = Nothing
        ' Collects each processed record; it becomes the new DataPkg once the buffer is used up,
        ' or stays Nothing if DataPkg was empty on entry.
        Dim sAssembledData As String = Nothing

        'loop while there is still transaction data left in the string variable
        Do While Len(DataPkg) > 0

            ' One Try per record, so an exception only abandons the current record: the Catch logs
            ' it, and the loop still appends the record and moves past it. Example:
            ' TransactionLength 40 and an 85-character DataPkg give records of 40, 40 and a
            ' trailing 5 characters, and that short third record is still parsed.
            Try
                ' Per-record state is reset here so a name, person or command from the previous
                ' record cannot carry over. Assigning Nothing to a Guid gives Guid.Empty and to an
                ' Integer gives 0. readerDirection defaults to 1 when the reader row has no
                ' Direction.
                Dim readerDirection As Integer = 1
                ReaderGuid = Guid.Empty
                givenName = String.Empty
                lastName = String.Empty
                email = String.Empty
                CustomID = String.Empty
                DeviceName = Nothing
                Person_ID = Nothing
                credID = Nothing
                commandid = Nothing
                Partition = Nothing

                'break up the transaction and store it in object
                strTransactionPkg = Left(DataPkg, Panel.TransactionLength)
                ' Left returns the whole remainder when fewer than TransactionLength characters
                ' are left, so the last record handed to the constructor may be shorter than the
                ' others.
                MyTransaction = New TransactionData(strTransactionPkg)

                ' For these three device types the record's device number is raised by one before
                ' any lookup. The Number used in the queries, the Alarm row and the output module
                ' is therefore one higher than the raw value, and a raw 0 becomes 1, so such a
                ' record no longer hits the device-number-zero special cases below.
                If (MyTransaction.DeviceType = 4) Or (MyTransaction.DeviceType = 11) Or (MyTransaction.DeviceType = SETPANEL_READERNAMES) Then
                    MyTransaction.DeviceNumber = MyTransaction.DeviceNumber + 1
                End If

                'query both transaction and device type to get screen name
                sql = Nothing
                ' sql was cleared above, so device types that build no query here skip the name
                ' lookup entirely and keep DeviceName as Nothing and ReaderGuid as Guid.Empty.
                Select Case MyTransaction.DeviceType
                    Case 2, 5, 8, 21, 22
                        ' Two members of this group are folded into device type 1, with Partition
                        ' set to "ON" or "OFF". The Door query below is only built for types 2, 5
                        ' and 8, so a folded record gets no Door lookup here and relies on the
                        ' type-1 reader lookup further on.
                        If MyTransaction.DeviceType = SETPANEL_DOORTIMER3 Then
                            Partition = "ON"
                            MyTransaction.DeviceType = 1
                        ElseIf MyTransaction.DeviceType = 22 Then
                            Partition = "OFF"
                            MyTransaction.DeviceType = 1
                        Else
                            Partition = ""
                        End If

                        ' Door names are looked up by panel ID and device number; like every
                        ' lookup here, only the first matching row is read.
                        If MyTransaction.DeviceType = 2 Or MyTransaction.DeviceType = 8 Or MyTransaction.DeviceType = 5 Then
                            sql = "SELECT ID, Name FROM Door WITH (NOLOCK) " & _
                                  "WHERE Number = @Number AND Panel_ID = @Panel_ID "
                        End If
                    Case 3
                        sql = "SELECT ID, Name FROM Input WITH (NOLOCK) " & _
                              "WHERE Panel_ID = @Panel_ID AND Number = @Number "
                        ' Input transactions rewrite their transaction type before the command
                        ' mapping: ALARM_REQ becomes 112 and 119 becomes 113, which the mapping
                        ' turns into SetAntiPassBackResetTimer and TOGGLE_LDOFF. The
                        ' credential-type check further on also sees the rewritten value.
                        If MyTransaction.TransactionType = ALARM_REQ Then
                            MyTransaction.TransactionType = 112
                        End If
                        If MyTransaction.TransactionType = 119 Then
                            MyTransaction.TransactionType = 113
                        End If
                    Case 6, 7, 9, 23
                        ' Type 7 looks up the time zone through the panel's site and its
                        ' site-specific TimeZoneNumber, so ReaderGuid becomes a TimeZone ID, which
                        ' is the ID later matched against TimeZoneStatus. Types 6 and 9 run no
                        ' query but replace the device number with the panel's own number. Type 23
                        ' does neither.
                        If MyTransaction.DeviceType = 7 Then
                            sql = "SELECT DISTINCT [TimeZone].ID, [TimeZone].Name FROM [TimeZone] WITH (NOLOCK) " & _
                                  "INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
                                  "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID " & _
                                  "WHERE Panel.ID = @Panel_ID AND SiteTimeZones.TimeZoneNumber = @Number "
                        ElseIf MyTransaction.DeviceType = 6 OrElse MyTransaction.DeviceType = 9 Then
                            MyTransaction.DeviceNumber = Panel.Number
                        End If
                    Case 10, 32
                        ' Only this query returns an OffName column, which the name step reads for
                        ' two specific transaction types.
                        sql = "SELECT ID, Name, OffName FROM AuxiliaryOutput WITH (NOLOCK) " & _
                              "WHERE Panel_ID = @Panel_ID AND Number = @Number "
                    Case 12, 13, 14, 16, 17
                        ' A non-zero number is treated as a floor number reached through the
                        ' panel's ECU banks. A zero number selects reader 1 for type 12 or reader
                        ' 2 for type 13, and leaves types 14, 16 and 17 without a query. The two
                        ' reader queries return ID and Number but no Name column.
                        If MyTransaction.DeviceNumber <> 0 Then
                            sql = "SELECT Floor.ID, Floor.Number, Floor.Name FROM ECU WITH (NOLOCK) " & _
                            "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = ECU.Bank_ID " & _
                            "INNER JOIN BankFloors ON BankFloors.Bank_ID = Bank.ID " & _
                            "INNER JOIN Floor WITH (NOLOCK) ON Floor.ID = BankFloors.Floor_ID " & _
                            "WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Number "
                        Else
                            Select Case MyTransaction.DeviceType
                                Case 12
                                    sql = "SELECT ID, Number FROM Reader WITH (NOLOCK) " & _
                                    "WHERE Panel_ID = @Panel_ID AND Number = 1"
                                Case 13
                                    sql = "SELECT ID, Number FROM Reader WITH (NOLOCK) " & _
                                    "WHERE Panel_ID = @Panel_ID AND Number = 2"
                            End Select
                        End If

                    Case 15
                        Select Case MyTransaction.TransactionType
                            ' IOCB rows are split by their Type column. Transaction types in the
                            ' five-wide range starting at SETPANEL_DOORTIMER3 or the four-wide
                            ' range starting at DOORALARM_STATUS match Type 1; every other
                            ' transaction type matches Type 0.
                            Case SETPANEL_DOORTIMER3 To SETPANEL_DOORTIMER3 + 4, DOORALARM_STATUS To DOORALARM_STATUS + 3
                                sql = "SELECT ID, Name FROM IOCB WITH (NOLOCK) " & _
                                        "WHERE Panel_ID = @Panel_ID AND Number = @Number AND Type = 1 "
                            Case Else
                                sql = "SELECT ID, Name FROM IOCB WITH (NOLOCK) " & _
                                        "WHERE Panel_ID = @Panel_ID AND Number = @Number AND Type = 0 "
                        End Select
                End Select

                'get the screen name if it was found
                If sql IsNot Nothing Then
                    ' Each lookup opens a fresh connection from DAL.Common and disposes it through
                    ' Using, so no connection or reader is shared between steps. Both parameters
                    ' are bound for every query, although the reader queries for types 12 and 13
                    ' fix Number in their text.
                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                        Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, MyTransaction.DeviceNumber))

                            dbConn.Open()
                            Using dbReader As DbDataReader = cmd.ExecuteReader()
                                ' Only the first row is read; when nothing matches, DeviceName and
                                ' ReaderGuid keep their reset values.
                                If dbReader.HasRows Then
                                    dbReader.Read()

                                    ' The reader queries built for device number zero carry no
                                    ' Name column. For the two listed device types the jump skips
                                    ' the Name read, and the label comes from the fixed text for
                                    ' types 12 and 13 instead.
                                    If MyTransaction.DeviceNumber = 0 Then
                                        If MyTransaction.DeviceType = SETPANEL_DOORNAMES OrElse MyTransaction.DeviceType = SETPANEL_AUXINPUTNAMES Then
                                            Select Case MyTransaction.DeviceType
                                                Case 12
                                                    DeviceName = "A - Elevator Access"
                                                Case 13
                                                    DeviceName = "B - Elevator Access"
                                            End Select
                                            GoTo SkipHereForSystemEvents
                                        End If
                                    End If

                                    If IsDBNull(dbReader("Name")) = False Then
                                        DeviceName = dbReader("Name").ToString
                                    End If

SkipHereForSystemEvents:
                                    ' OffName replaces the name only for the two listed
                                    ' transaction types, and only on rows that have that column,
                                    ' which only the AuxiliaryOutput query selects. Device type
                                    ' SETPANEL_READERNAMES is excluded from this override.
                                    If MyTransaction.DeviceType <> SETPANEL_READERNAMES Then
                                        Select Case MyTransaction.TransactionType
                                            Case SETPANEL_AUXOUTPUTPOWERFAILURE, SETPANEL_SETREADERACCESSMODES
                                                If IsDBNull(dbReader("OffName")) = False Then
                                                    DeviceName = dbReader("OffName").ToString
                                                End If
                                        End Select
                                    End If

                                    ' ID is read after both name steps, so the GoTo path still
                                    ' records the device ID.
                                    If IsDBNull(dbReader("ID")) = False Then
                                        ReaderGuid = dbReader("ID")
                                    End If

                                End If
                            End Using
                            dbConn.Close()
                        End Using
                    End Using
                End If

                ' Type-1 devices with a non-zero number get a second lookup through DoorReaders
                ' for the listed transaction types. It overrides ReaderGuid with the reader's ID
                ' and sets readerDirection, a door-based DeviceName and credID.
                If MyTransaction.DeviceType = 1 And MyTransaction.DeviceNumber <> 0 Then
                    'get reader direction
                    'get the information for the given reader
                    Select Case MyTransaction.TransactionType
                        Case 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 13, 54, 55, 81, 82, 83, 84, 85, 86, 87, 88, 89, 90, 123, 127, 130, 131, 134
                            sql = "SELECT Reader.ID, Reader.Direction, Door.Name, Door.ID AS Door_ID FROM Reader WITH (NOLOCK) " & _
                                  "INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Reader_ID = Reader.ID " & _
                                  "INNER JOIN Door WITH (NOLOCK) ON Door.ID = DoorReaders.Door_ID " & _
                                  "WHERE Reader.Number = @Number AND Reader.Panel_ID = @Panel_ID "
                            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, MyTransaction.DeviceNumber))

                                    dbConn.Open()
                                    Using dbReader As DbDataReader = cmd.ExecuteReader()
                                        If dbReader.HasRows Then
                                            dbReader.Read()

                                            ' Direction 0 is shown as "(In)" and any other value
                                            ' as "(Out)". For example, door "Lobby" with Direction
                                            ' 0 becomes "Lobby (In)". A NULL Name or Direction
                                            ' keeps the name from the first lookup.
                                            If IsDBNull(dbReader("Direction")) = False Then
                                                readerDirection = dbReader("Direction")
                                            End If

                                            If IsDBNull(dbReader("Name")) = False And IsDBNull(dbReader("Direction")) = False Then
                                                DeviceName = dbReader("Name") & If(dbReader("Direction") = 0, " (In)", " (Out)")
                                            End If

                                            ' When a reader belongs to several doors, the first
                                            ' DoorReaders row returned wins, and credID takes that
                                            ' door's ID.
                                            ReaderGuid = dbReader("ID")
                                            credID = dbReader("Door_ID")
                                        End If
                                    End Using
                                    dbConn.Close()
                                End Using
                            End Using
                    End Select
                End If

                ' Only these transaction types resolve a credential. All others have their
                ' credential and card number cleared, so nothing identifies a card in the Alarm
                ' row or the output.
                If (MyTransaction.TransactionType >= 1 AndAlso MyTransaction.TransactionType <= 8) OrElse
                   (MyTransaction.TransactionType >= 10 AndAlso MyTransaction.TransactionType <= 14) OrElse
                   (MyTransaction.TransactionType = CHECKCOMM_SERVERSTATUS OrElse MyTransaction.TransactionType = RESETAP_STATUS OrElse MyTransaction.TransactionType = 98 OrElse
                    (MyTransaction.TransactionType >= 84 AndAlso MyTransaction.TransactionType <= 90) OrElse
                    MyTransaction.TransactionType = 123 OrElse MyTransaction.TransactionType = 134) Then
                    ' In17ByteMode chooses how the credential is found. When it is False, the
                    ' CredentialID parsed from the record is used as the key first. When it is
                    ' True, that ID is discarded and the card number is matched as hex, first
                    ' together with the record's SettingSiteNumber.
                    If In17ByteMode = False Then

                        'read transaction, check if transaction has a cardnumber
                        If MyTransaction.CredentialID <> Guid.Empty Then
                            'get credential information
                            sql = "SELECT Person.GivenName, Person.Surname, Person.ID, Person.Email, Person.CustomID, Credential.Number  FROM PersonCredentials WITH (NOLOCK) " & _
                                  "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " & _
                                  "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = PersonCredentials.Credential_ID " & _
                                  "WHERE PersonCredentials.Credential_ID = @Credential_ID "
                            ' Looks up the person and card number for the parsed credential ID. If
                            ' no PersonCredentials row exists, the ID is cleared, which lets the
                            ' card-number fallback below run.
                            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, MyTransaction.CredentialID))

                                    dbConn.Open()
                                    Using dbReader As DbDataReader = cmd.ExecuteReader()
                                        If dbReader.HasRows Then
                                            dbReader.Read()
                                            MyTransaction.CardNumber = dbReader("Number")
                                            If IsDBNull(dbReader("GivenName")) = False Then
                                                givenName = Trim(dbReader("GivenName"))
                                            End If

                                            If IsDBNull(dbReader("Surname")) = False Then
                                                lastName = Trim(dbReader("Surname"))
                                            End If

                                            If IsDBNull(dbReader("Email")) = False Then
                                                email = Trim(dbReader("Email"))
                                            End If
                                            If IsDBNull(dbReader("ID")) = False Then
                                                Person_ID = dbReader("ID")
                                            End If

                                            If IsDBNull(dbReader("CustomID")) = False Then
                                                CustomID = Trim(dbReader("CustomID"))
                                            End If

                                        Else
                                            MyTransaction.CredentialID = Guid.Empty
                                        End If
                                    End Using
                                    dbConn.Close()
                                End Using
                            End Using
                        End If

                        ' Fallback for non-alarm records that still have no credential.
                        ' Transaction type 7 matches the card number against Credential.PIN, and
                        ' every other type matches it against Credential.HexNumber. The match is
                        ' limited to credentials set up for this site and not deleted.
                        If Alarm = False AndAlso MyTransaction.CredentialID = Guid.Empty Then
                            sql = String.Empty
                            Select Case MyTransaction.TransactionType
                                Case 7
                                    sql = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                             "FROM Credential WITH (NOLOCK) " &
                                             "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                             "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                             "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                             "WHERE Credential.PIN = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                Case Else
                                    sql = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                                        "FROM Credential WITH (NOLOCK) " &
                                                        "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                                        "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                                        "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                                        "WHERE Credential.HexNumber = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                            End Select

                            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                    ' A Nothing card number is sent as an empty string, so the
                                    ' parameter always carries a value.
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, DOORALARM_STATUS, If(MyTransaction.CardNumber, String.Empty)))

                                    dbConn.Open()
                                    Using dbReader As DbDataReader = cmd.ExecuteReader()
                                        If dbReader.HasRows Then
                                            dbReader.Read()
                                            ' For transaction types 2 and 7, SetCardUploadStatus
                                            ' sets the matched credential's upload status to "U"
                                            ' for this site and panel before the person details
                                            ' are copied.
                                            If MyTransaction.TransactionType = 2 OrElse MyTransaction.TransactionType = 7 Then
                                                Dim cardStatus As String = "U"
                                                Dim cardID As String = dbReader("ID").ToString
                                                SetCardUploadStatus(cardStatus, cardID, Site_ID, Panel.ID)
                                            End If
                                            If IsDBNull(dbReader("GivenName")) = False Then
                                                givenName = Trim(dbReader("GivenName"))
                                            End If

                                            If IsDBNull(dbReader("Surname")) = False Then
                                                lastName = Trim(dbReader("Surname"))
                                            End If

                                            If IsDBNull(dbReader("Email")) = False Then
                                                email = Trim(dbReader("Email"))
                                            End If

                                            If IsDBNull(dbReader("Number")) = False Then
                                                ' The stored Number replaces the PIN or hex value
                                                ' taken from the record, so the logged card number
                                                ' is the credential's own number.
                                                MyTransaction.CardNumber = CStr(dbReader("Number"))
                                            End If

                                            If IsDBNull(dbReader("Person_ID")) = False Then
                                                Person_ID = dbReader("Person_ID")
                                            End If

                                            If IsDBNull(dbReader("ID")) = False Then
                                                ' Adopting the matched ID makes the later steps
                                                ' (last-seen, limited uses, command 85) treat the
                                                ' record as having a credential.
                                                MyTransaction.CredentialID = dbReader("ID")
                                            End If

                                            If IsDBNull(dbReader("CustomID")) = False Then
                                                CustomID = Trim(dbReader("CustomID"))
                                            End If
                                        End If
                                    End Using
                                    dbConn.Close()
                                End Using
                            End Using
                        End If
                    Else
                        ' In this mode any parsed credential ID is dropped; the credential comes
                        ' only from the card number below.
                        MyTransaction.CredentialID = Guid.Empty

                        ' Site-specific match, tried only when SettingSiteNumber is positive. The
                        ' SQL left-pads HexNumber with zeros to 34 characters before comparing, so
                        ' "1A2B" is compared as 30 zeros followed by "1A2B". The record's card
                        ' number matches only when it has that same 34-character zero-padded form.
                        If MyTransaction.SettingSiteNumber > 0 Then
                            sql = "SELECT Person.GivenName, Person.Surname, Person.ID, Person.Email, Person.CustomID, Credential.Number, Credential.ID AS CredID " &
                                 "FROM PersonCredentials WITH (NOLOCK) " &
                                 "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                 "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = PersonCredentials.Credential_ID " &
                                "INNER JOIN CredentialSettingsBySite CSBS WITH (NOLOCK) ON CSBS.Credential_ID = Credential.ID " &
                                "WHERE (REPLICATE('0',  34-LEN(Credential.HexNumber)) + Credential.HexNumber) = @CardHex AND CSBS.Site_ID = @Site_ID AND CSBS.CredentialNumber = @SettingsCredNum"
                            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CardHex", DbDataType.NVarChar, DOORALARM_STATUS, MyTransaction.CardNumber))
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@SettingsCredNum", DbDataType.Int, 4, MyTransaction.SettingSiteNumber))
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))

                                    dbConn.Open()
                                    Using dbReader As DbDataReader = cmd.ExecuteReader()
                                        If dbReader.HasRows Then
                                            dbReader.Read()

                                            ' On a match the stored Number replaces the hex text
                                            ' read from the record, so later logging shows the
                                            ' credential's number.
                                            MyTransaction.CardNumber = CStr(dbReader("Number"))

                                            If IsDBNull(dbReader("CredID")) = False Then
                                                MyTransaction.CredentialID = dbReader("CredID")
                                            End If

                                            If IsDBNull(dbReader("GivenName")) = False Then
                                                givenName = Trim(dbReader("GivenName"))
                                            End If

                                            If IsDBNull(dbReader("Surname")) = False Then
                                                lastName = Trim(dbReader("Surname"))
                                            End If

                                            If IsDBNull(dbReader("Email")) = False Then
                                                email = Trim(dbReader("Email"))
                                            End If
                                            If IsDBNull(dbReader("ID")) = False Then
                                                Person_ID = dbReader("ID")
                                            End If

                                            If IsDBNull(dbReader("CustomID")) = False Then
                                                CustomID = Trim(dbReader("CustomID"))
                                            End If
                                        End If
                                    End Using
                                    dbConn.Close()
                                End Using
                            End Using
                        End If

                        ' If the site-number match found nothing, the same PIN or HexNumber
                        ' fallback as in the other mode runs, this time with an extra 16-character
                        ' form of the card number.
                        If Alarm = False AndAlso MyTransaction.CredentialID = Guid.Empty Then
                            sql = String.Empty
                            Dim paddedCardNumber As String = String.Empty
                            Select Case MyTransaction.TransactionType
                                Case 7
                                    sql = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                                         "FROM Credential WITH (NOLOCK) " &
                                                         "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                                         "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                                         "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                                         "WHERE Credential.PIN = @CardNumber AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                                Case Else
                                    ' Non-PIN types also try the card number left-padded to at
                                    ' least 16 characters and cut to its last 16. Example: "ABC"
                                    ' becomes "0000000000000ABC", and the 20-character
                                    ' "00001234567890ABCDEF" becomes "1234567890ABCDEF". HexNumber
                                    ' may equal either the raw or this padded form.
                                    paddedCardNumber = MyTransaction.CardNumber.PadLeft(16, "0"c)
                                    paddedCardNumber = paddedCardNumber.Substring(paddedCardNumber.Length - 16)
                                    sql = "SELECT Credential.ID, Person.ID AS Person_ID, Person.GivenName, Person.Surname, Person.Email, Person.CustomID, Credential.Number " &
                                                        "FROM Credential WITH (NOLOCK) " &
                                                        "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                                                        "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                                                        "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                                                        "WHERE (Credential.HexNumber = @CardNumber OR Credential.HexNumber = @PaddedCardNumber) AND CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 "
                            End Select

                            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, DOORALARM_STATUS, If(MyTransaction.CardNumber, String.Empty)))
                                    ' The padded parameter is added for the type-7 PIN query too,
                                    ' where it stays empty and the SQL does not reference it.
                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@PaddedCardNumber", DbDataType.NVarChar, DOORALARM_STATUS, paddedCardNumber))

                                    dbConn.Open()
                                    Using dbReader As DbDataReader = cmd.ExecuteReader()
                                        If dbReader.HasRows Then
                                            dbReader.Read()
                                            If MyTransaction.TransactionType = 2 OrElse MyTransaction.TransactionType = 7 Then
                                                Dim cardStatus As String = "U"
                                                Dim cardID As String = dbReader("ID").ToString
                                                SetCardUploadStatus(cardStatus, cardID, Site_ID, Panel.ID)
                                            End If
                                            If IsDBNull(dbReader("GivenName")) = False Then
                                                givenName = Trim(dbReader("GivenName"))
                                            End If

                                            If IsDBNull(dbReader("Surname")) = False Then
                                                lastName = Trim(dbReader("Surname"))
                                            End If

                                            If IsDBNull(dbReader("Email")) = False Then
                                                email = Trim(dbReader("Email"))
                                            End If

                                            If IsDBNull(dbReader("Number")) = False Then
                                                MyTransaction.CardNumber = CStr(dbReader("Number"))
                                            End If

                                            If IsDBNull(dbReader("Person_ID")) = False Then
                                                Person_ID = dbReader("Person_ID")
                                            End If

                                            If IsDBNull(dbReader("ID")) = False Then
                                                MyTransaction.CredentialID = dbReader("ID")
                                            End If

                                            If IsDBNull(dbReader("CustomID")) = False Then
                                                CustomID = Trim(dbReader("CustomID"))
                                            End If
                                        End If
                                    End Using
                                    dbConn.Close()
                                End Using
                            End Using
                        End If
                    End If
                Else
                    MyTransaction.CredentialID = Guid.Empty
                    MyTransaction.CardNumber = String.Empty
                End If

                ' Every record is logged and forwarded unless the mapping below clears this flag
                ' for types 98 or 99.
                SendToOutputModule = True

                ' Maps the transaction type, possibly rewritten above, to the command id used for
                ' logging, output and status updates. VB takes the first matching Case, and
                ' transaction types not listed leave commandid at 0.
                Select Case MyTransaction.TransactionType
                    Case 1, 84
                        ' Both 1 and 84 are logged as command 1. A record whose type equals
                        ' ELV_FLOOR_SECURE also has its TransactionType folded to 1, which lets
                        ' the limited-uses countdown, which checks only transaction type 1, run
                        ' for it.
                        If MyTransaction.TransactionType = ELV_FLOOR_SECURE Then
                            MyTransaction.TransactionType = 1
                        End If
                        commandid = 1
                    Case 2
                        commandid = SETPANEL_READERINFO
                        'Daylight Savings
                    Case 3
                        commandid = SETPANEL_DAYLIGHT
                        'Auto Dial
                    Case 4
                        commandid = SETPANEL_AUTODIALCOMMAND
                        'Auto Collect Activities
                    Case 5
                        commandid = SETPANEL_AUTOCOLLECTACTIVITIES
                        'FACILITY CODES
                    Case 6
                        commandid = SETPANEL_FACILITYCODES
                    Case 7
                        commandid = 37
                    Case 8
                        commandid = TZ_STATUS
                        ' Type 8 drops the card number and credential after the lookup, so the
                        ' Alarm row and output carry neither, even when one was found. Person_ID
                        ' and the names are kept.
                        MyTransaction.CredentialID = Guid.Empty
                        MyTransaction.CardNumber = String.Empty
                    Case 9
                        commandid = SETPANEL_GROUPUPDATE
                    Case 10
                        commandid = SETPANEL_TZ
                    Case 11
                        commandid = SETPANEL_TZAI
                    Case 12
                        commandid = SETPANEL_TZAO

                        ' With auto-delete enabled, a type-12 record for a known person and
                        ' credential is passed to DeleteExpired for this site.
                        If AutoDeleteOnExpiryType > 0 AndAlso Person_ID <> Guid.Empty AndAlso MyTransaction.CredentialID <> Guid.Empty Then
                            DeleteExpired(Person_ID, MyTransaction.CredentialID, Site_ID)
                        End If
                    Case 13
                        commandid = 5
                    Case 14
                        commandid = 2
                    Case 21
                        ' The command depends on the device type, and device types not listed
                        ' leave commandid at 0. A device number of 0 is stored and sent as 16,
                        ' both here and for type 22.
                        Select Case MyTransaction.DeviceType
                            Case 2, 3, 4, 8, 11, 15
                                commandid = 4
                            Case 9
                                commandid = CYVORIA_CHECK_STATUS
                            Case 23
                                commandid = 160
                        End Select

                        If MyTransaction.DeviceNumber = 0 Then MyTransaction.DeviceNumber = 16
                    Case 22
                        Select Case MyTransaction.DeviceType
                            Case 2, 3, 4, 5, 8, 9, 11, 15, 23
                                commandid = 3
                        End Select

                        If MyTransaction.DeviceNumber = 0 Then MyTransaction.DeviceNumber = 16

                    Case 23
                        commandid = SETPANEL_SUPINPUTNAMES
                    Case 24
                        commandid = SETPANEL_READERNAMES
                        If MyTransaction.DeviceType = 5 Then
                            commandid = SETPANEL_READERNAMES
                        End If
                        'PANEL NAME
                    Case 25
                        commandid = SETPANEL_ACUNAME
                    Case 26
                        commandid = 9
                    Case 27
                        ' Types 27, 28, 34 and 35 choose between two commands depending on whether
                        ' the device type equals SETPANEL_SUPINPUTNAMES.
                        If MyTransaction.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            commandid = SETPANEL_ELVTZALL
                        Else
                            commandid = DOOR_UNLOCK_ALL_PANELS
                        End If
                    Case 28
                        If MyTransaction.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            commandid = 56
                        Else
                            commandid = 16
                        End If
                    Case 30
                        commandid = SETPANEL_DOORTIMER1
                    Case 31
                        commandid = SETPANEL_AUXOUTPUTNAMES
                    Case 32
                        commandid = 6
                    Case 33
                        commandid = 7
                    Case 34
                        If MyTransaction.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            commandid = SETPANEL_DOORTIMER4
                        Else
                            commandid = SETPANEL_MASTERPIN
                        End If
                    Case 35
                        If MyTransaction.DeviceType = SETPANEL_SUPINPUTNAMES Then
                            commandid = SETPANEL_DOORTIMER5
                        Else
                            commandid = SETPANEL_DOORNAMES
                        End If
                    Case 36
                        commandid = 22
                    Case 37
                        commandid = SETPANEL_AUXOUTPUTAUXINPUT
                    Case 38, 39
                        commandid = SETPANEL_ELVTZFLOORS
                    Case 40
                        commandid = SETPANEL_AUXOUTPUTPOWERFAILURE
                        ' Types 40 to 45, except 42, also pass a time-zone state for ReaderGuid to
                        ' UpdateTimeZoneStatus: 1 for types 40, 43 and 44, and 0 for 41 and 45.
                        ' ReaderGuid is Guid.Empty when no device row matched.
                        UpdateTimeZoneStatus(ReaderGuid, 1, Panel.ID)
                    Case 41
                        commandid = SETPANEL_ASSIGNOUTPUTREADERKEYPAD
                        UpdateTimeZoneStatus(ReaderGuid, 0, Panel.ID)
                    Case 42
                        commandid = SETPANEL_TZDOORS
                    Case 43
                        commandid = SETPANEL_SETREADERACCESSMODES
                        UpdateTimeZoneStatus(ReaderGuid, 1, Panel.ID)
                    Case 44
                        commandid = SETPANEL_UPLOADALLCARDS
                        UpdateTimeZoneStatus(ReaderGuid, 1, Panel.ID)
                    Case 45
                        commandid = SETPANEL_UPLOADCHANGEDCARDS
                        UpdateTimeZoneStatus(ReaderGuid, 0, Panel.ID)
                    Case 46
                        commandid = SUPERINPUT_STATUS
                    Case 47
                        commandid = CLIENTTEST_PANELS
                    Case 48
                        commandid = SETPANEL_TZSI
                    Case 49
                        commandid = SETPANEL_TZREADERS
                    Case 50
                        commandid = RESETAP_STATUS
                    Case 51
                        commandid = CHECKCOMM_SERVERSTATUS
                    Case 52
                        commandid = DOORALARM_STATUS
                    Case 53
                        commandid = AUXINPUT_STATUS
                    Case 71
                        commandid = SETPANEL_NEWPASSWORD
                    Case 72
                        commandid = CARD_INOUTSTATUS
                    Case 73, 74
                        commandid = AI_STATUS
                    Case 60
                        commandid = SETPANEL_ELVTZ
                    Case 112
                        commandid = SetAntiPassBackResetTimer
                    Case 113
                        commandid = TOGGLE_LDOFF
                    Case 54
                        commandid = SETPANEL_AUXOUTPUTDOORALARMS2
                        ' For type 54 with a known credential, every intrusion partition and area
                        ' linked to the reader's Present3 is armed or disarmed with that person's
                        ' intrusion PIN, according to Partition.
                        If MyTransaction.CredentialID <> Guid.Empty Then

                            ' The query unions partitions, tagged with Device_Type 11, and areas,
                            ' tagged with 16, that are linked through the reader's Present3, each
                            ' with the ID of its intrusion panel.
                            command = DAL.Common.GetNewCommand("SELECT  PartArea_ID, Number, Panel_ID, Device_Type FROM ( " & _
                            "SELECT Present3IntrusionPartitions.IntrusionPartition_ID AS PartArea_ID, IntrusionPartition.Number AS Number, Present3IntrusionPartitions.IntrusionPanel_ID AS Panel_ID, 11 AS Device_Type FROM Reader " & _
                            "INNER JOIN Present3 On Present3.ID = Reader.Present3_ID " & _
                            "INNER JOIN Present3IntrusionPartitions ON Present3IntrusionPartitions.Present3_ID = Present3.ID " & _
                            "INNER JOIN IntrusionPartition ON IntrusionPartition.ID = Present3IntrusionPartitions.IntrusionPartition_ID " & _
                            "WHERE Reader.ID = @Reader_ID " & _
                            "UNION ALL " & _
                            "SELECT Present3IntrusionAreas.IntrusionArea_ID AS PartArea_ID, IntrusionArea.Number AS Number, Present3IntrusionAreas.IntrusionPanel_ID AS Panel_ID, 16 AS Device_Type FROM Reader " & _
                            "INNER JOIN Present3 On Present3.ID = Reader.Present3_ID " & _
                            "INNER JOIN Present3IntrusionAreas ON Present3IntrusionAreas.Present3_ID = Present3.ID " & _
                            "INNER JOIN IntrusionArea ON IntrusionArea.ID = Present3IntrusionAreas.IntrusionArea_ID " & _
                            "WHERE Reader.ID = @Reader_ID ) s ", DAL.Common.GetNewConnection())

                            ' Rows only come back when ReaderGuid holds a Reader ID, which is the
                            ' case when the type-1 reader lookup found a row.
                            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                            adapter.SelectCommand = command


                            Dim dt As New DataTable
                            ' Fill opens the command's closed connection itself and closes it
                            ' again when done.
                            adapter.Fill(dt)

                            ' Each partition or area row is handled on its own, and the intrusion
                            ' panel from that row scopes the PIN lookup.
                            For Each r As DataRow In dt.Rows
                                Dim armDisarmFound As Boolean = False
                                'Arm Disarm by pin code
                                sql = "SELECT IntrusionUser.PIN FROM IntrusionUser INNER JOIN PersonSettingsBySite ON PersonSettingsBySite.IntrusionUserNumber = IntrusionUser.Number INNER JOIN PersonCredentials ON PersonCredentials.Person_ID = PersonSettingsBySite.Person_ID WHERE PersonCredentials.Credential_ID = @Credential_ID AND PersonSettingsBySite.Site_ID = @Site_ID AND IntrusionUser.Panel_ID = @Panel_ID "
                                ' The person-level PIN is tried first: the intrusion user number
                                ' set for the person at this site, on the row's intrusion panel.
                                Using dbConn2 As DbConnection = DAL.Common.GetNewConnection()
                                    dbConn2.Open()

                                    Using dbCmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn2)
                                        dbCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, MyTransaction.CredentialID))
                                        dbCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                        dbCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, r("Panel_ID")))
                                        Using dbReader As DbDataReader = dbCmd.ExecuteReader
                                            If dbReader.HasRows = True Then
                                                dbReader.Read()
                                                armDisarmFound = True
                                                ' "ON" passes False and "OFF" passes True as the
                                                ' first argument. The first branch handles rows
                                                ' whose Device_Type equals SETPANEL_MASTERPIN, and
                                                ' the second handles the area rows tagged 16. The
                                                ' PIN text must convert with CLng; if it does not,
                                                ' the exception ends the record in the outer Catch
                                                ' before the Alarm row is written.
                                                If Partition = "ON" Then
                                                    If r("Device_Type") = SETPANEL_MASTERPIN Then
                                                        ArmDisarmPartition(False, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'ON

                                                    ElseIf r("Device_Type") = 16 Then
                                                        ArmDisarmArea(False, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'ON

                                                    End If
                                                ElseIf Partition = "OFF" Then
                                                    If r("Device_Type") = SETPANEL_MASTERPIN Then
                                                        ArmDisarmPartition(True, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'OFF

                                                    ElseIf r("Device_Type") = 16 Then
                                                        ArmDisarmArea(True, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'OFF

                                                    End If
                                                End If
                                            End If
                                        End Using

                                        ' Group-level fallback: when the person has no intrusion
                                        ' user on this panel, the PIN of the user tied to one of
                                        ' the credential's site groups is used, taking the lowest
                                        ' group Number first.
                                        If armDisarmFound = False Then
                                            sql = "SELECT IntrusionUser.PIN FROM CredentialSiteGroups INNER JOIN Credential ON Credential.ID = CredentialSiteGroups.Credential_ID INNER JOIN [Group] ON [Group].ID = CredentialSiteGroups.Group_ID INNER JOIN IntrusionUser ON IntrusionUser.Number = [Group].IntrusionUserNumber WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID AND IntrusionUser.Panel_ID = @Panel_ID ORDER BY [Group].Number "
                                            ' The same command is reused with new text; its three
                                            ' parameters carry over and match the names this query
                                            ' uses. The previous reader has already been closed by
                                            ' its Using block before the second ExecuteReader.
                                            dbCmd.CommandText = sql
                                            Using dbReader As DbDataReader = dbCmd.ExecuteReader
                                                If dbReader.HasRows = True Then
                                                    dbReader.Read()
                                                    If Partition = "ON" Then
                                                        If r("Device_Type") = SETPANEL_MASTERPIN Then
                                                            ArmDisarmPartition(False, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'ON

                                                        ElseIf r("Device_Type") = 16 Then
                                                            ArmDisarmArea(False, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'ON

                                                        End If
                                                    ElseIf Partition = "OFF" Then
                                                        If r("Device_Type") = SETPANEL_MASTERPIN Then
                                                            ArmDisarmPartition(True, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'OFF

                                                        ElseIf r("Device_Type") = 16 Then
                                                            ArmDisarmArea(True, r("Number"), CLng(dbReader("PIN").ToString), Site_ID, r("Panel_ID")) 'OFF

                                                        End If
                                                    End If
                                                End If
                                            End Using
                                        End If
                                    End Using
                                    dbConn2.Close()
                                End Using
                            Next


                        End If
                    Case 55
                        commandid = READERACCESS_STATUS
                    Case 75
                        commandid = DMA_DATA_REQUEST
                    Case 76
                        commandid = SDIM_STATUS
                    Case 77
                        commandid = VIEWMEMORY
                    Case 78
                        commandid = 73
                    Case 56
                        commandid = VIEWMEMORYLOOPBACK
                    Case 79
                        commandid = SETPANEL_TZALLDELETE
                    Case 80
                        commandid = SETPANEL_ELVTZALLDELETE
                    Case 81
                        commandid = DOORALARM_STATUSR11
                    Case 82
                        commandid = SETPANEL_ELVTZFLOORSMANUAL
                    Case 83
                        commandid = TOGGLE_TZON
                    Case 85
                        commandid = 85
                    Case 98
                        SendToOutputModule = False
                    Case 99
                        SendToOutputModule = False
                    Case 86
                        commandid = TOGGLE_TZOFF
                    Case 87
                        commandid = 81
                    Case 88
                        commandid = PULSE_BRKSDENIED
                    Case 89
                        commandid = 80
                    Case 90
                        commandid = PULSE_BRKS
                    Case 114
                        commandid = TRANS_ACK
                    Case 115
                        commandid = 150
                    Case 116
                        commandid = 151
                    Case 117
                        commandid = SYNC_CLOCK
                    Case 118
                        commandid = 153
                    Case 119
                        commandid = 154
                    Case 120
                        commandid = TRIGGER_CARDCOUNT
                    Case 121
                        commandid = TOGGLE_LD
                    Case 122
                        commandid = CYVORIA_GO_ONLINE
                    Case 123
                        commandid = 158
                    Case 124
                        commandid = 124
                    Case 125
                        commandid = 161
                    Case 126
                        commandid = 162
                    Case 127
                        commandid = 163
                    Case 128
                        commandid = 164
                    Case 129
                        commandid = 165
                    Case 130
                        commandid = 166
                    Case 131
                        commandid = 167
                    Case 132
                        commandid = 386
                    Case 133
                        commandid = 388
                    Case 134
                        commandid = ELV_FLOOR_SECURE

                End Select
                If SendToOutputModule Then
                    ' The panel's date and time are appended to the record text before the
                    ' time-zone adjustment below, so the returned string keeps the original
                    ' timestamp. CStr on a Date uses the current culture's date format.
                    strTransactionPkg &= CStr(MyTransaction.TimeStamp.Date) & " " & MyTransaction.TimeStamp.TimeOfDay.ToString

                    ' Status written to the Alarm row; by default "N" for alarm records and "C"
                    ' for the rest.
                    Dim InOrOut As String

                    If Alarm Then
                        InOrOut = "N"
                    Else
                        InOrOut = "C"
                    End If

                    ' Transaction settings are keyed by the resolved device, or by the panel when
                    ' there is none, plus the command id. When settings exist, the logging filter
                    ' for this time and site decides the status. A non-alarm record filtered to
                    ' "N" then takes its status from the response instructions instead.
                    Dim transSettingID = GetTransactionSettings(If(ReaderGuid <> Guid.Empty, ReaderGuid, Panel.ID), commandid)
                    If Not transSettingID = Guid.Empty Then
                        InOrOut = GetTransSettingsLoggingFileter(transSettingID, MyTransaction.TimeStamp, Site_ID, Panel.ID)
                        If Alarm = False AndAlso InOrOut = "N" Then
                            InOrOut = GetTransSettingsResponseInstructions(transSettingID)
                        End If

                    End If

                    ' Command 124 and records whose status came out as "D" are neither inserted
                    ' into Alarm nor sent to the output module. The credential, follow-up and
                    ' device-status steps below still run for them.
                    If (commandid <> 124 AndAlso InOrOut <> "D") Then

                        ' When the panel's regional time zone differs from the server's, the
                        ' timestamp is moved forward by the hours and minutes parts of its gap to
                        ' the current local time. Example: a timestamp of 10:00 with Now at 13:20
                        ' gives a gap of 3:20, so the timestamp becomes 13:20. A gap of 1 day 2
                        ' hours adds only 2 hours, because TimeSpan.Hours excludes days.
                        If Panel.RegionalTimeZone <> TimeZoneInfo.Local.Id Then
                            If TimeZoneInfo.FindSystemTimeZoneById(Panel.RegionalTimeZone) IsNot Nothing Then
                                Dim ts As New TimeSpan()
                                ts = Now.Subtract(MyTransaction.TimeStamp)
                                MyTransaction.TimeStamp = MyTransaction.TimeStamp.AddHours(ts.Hours)
                                MyTransaction.TimeStamp = MyTransaction.TimeStamp.AddMinutes(ts.Minutes)
                            End If
                        End If

                        Using dbConn As DbConnection = DAL.Common.GetNewConnection
                            ' DateTime and DateTimeDone both get the same UTC conversion of the
                            ' adjusted timestamp, and the new row's ID comes from NewID() in SQL.
                            Using cmd As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Alarm (ID, Credential_Number, GivenName, Surname, Type, [DateTime], Status, DateTimeDone, Site_ID, Panel_ID, TransType, AccessType_ID, Credential_ID, Person_ID, Direction, Location, DeviceType, Device_Number) VALUES (NewID(), @Credential_Number, @GivenName, @Surname, @Type, @DateTime, @Status, @DateTimeDone, @Site_ID, @Panel_ID, @TransType, @AccessType_ID, @Credential_ID, @Person_ID, @readerdirection, @Location, @DeviceType, @Device_Number)", dbConn)
                                ' A blank card number, given name or surname is stored as NULL
                                ' rather than as empty text.
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_Number", DbDataType.NVarChar, DOORALARM_STATUS, If(String.IsNullOrWhiteSpace(MyTransaction.CardNumber), DBNull.Value, MyTransaction.CardNumber)))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, DOORALARM_STATUS, If(Trim(givenName) = "", DBNull.Value, givenName)))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, DOORALARM_STATUS, If(Trim(lastName) = "", DBNull.Value, lastName)))
                                ' Type is 1 for alarm records and 2 for all others.
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, If(Alarm, 1, 2)))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, MyTransaction.TimeStamp.ToUniversalTime))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.NVarChar, 1, InOrOut))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTimeDone", DbDataType.DateTime, 8, MyTransaction.TimeStamp.ToUniversalTime))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, commandid))
                                ' AccessType_ID stores the resolved device ID, or NULL when no
                                ' lookup matched; Credential_ID and Person_ID likewise store NULL
                                ' for Guid.Empty.
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@AccessType_ID", DbDataType.UniqueIdentifier, 16, If(ReaderGuid <> Guid.Empty, ReaderGuid, DBNull.Value)))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, If(MyTransaction.CredentialID <> Guid.Empty, MyTransaction.CredentialID, DBNull.Value)))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, If(Person_ID <> Guid.Empty, Person_ID, DBNull.Value)))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, MyTransaction.DeviceNumber))

                                ' Reader direction is only recorded for type-1 devices and the
                                ' listed transaction types; everything else stores NULL. This list
                                ' differs from the one that starts the reader lookup, so a type-13
                                ' record looks up a direction but stores NULL.
                                Select Case MyTransaction.DeviceType
                                    Case 1
                                        Select Case MyTransaction.TransactionType
                                            Case 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 55, 86, 87, 88, 89, 90, 123
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@readerdirection", DbDataType.Int, 4, readerDirection))
                                            Case Else
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@readerdirection", DbDataType.Int, 4, DBNull.Value))
                                        End Select
                                    Case Else
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@readerdirection", DbDataType.Int, 4, DBNull.Value))
                                End Select

                                ' In VB a Nothing string compares equal to "", so an unresolved
                                ' name is stored as NULL.
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DbDataType.NVarChar, SETPANEL_AUXOUTPUTDOORALARMS2, If(DeviceName = "", DBNull.Value, DeviceName)))
                                ' Device type 0 is stored as NULL and type 5 as 8. For records
                                ' folded to type 1 earlier, 1 is what gets stored.
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DeviceType", DbDataType.Int, 4, If(MyTransaction.DeviceType = 0, DBNull.Value, If(MyTransaction.DeviceType = 5, 8, CInt(MyTransaction.DeviceType)))))

                                dbConn.Open()
                                cmd.ExecuteNonQuery()
                                dbConn.Close()

                            End Using
                        End Using
                        ' Last-seen is updated only for type-1 devices with both credential and
                        ' person known, and only for these command ids. It uses the adjusted UTC
                        ' timestamp and the reader ID.
                        If MyTransaction.DeviceType = 1 AndAlso Not MyTransaction.CredentialID = Guid.Empty AndAlso Not Person_ID = Guid.Empty Then
                            Select Case commandid
                                Case 1, 24, 25, 61, 79, 80
                                    UpdateLastSeen(Person_ID, MyTransaction.CredentialID, ReaderGuid, MyTransaction.TimeStamp.ToUniversalTime, Site_ID)
                            End Select
                        End If

                        ' Runs only after the Alarm insert has succeeded; an exception from the
                        ' insert skips the output module for this record.
                        OutputModuleSettings.Send(commandid, MyTransaction.TimeStamp.ToUniversalTime, MyTransaction.DeviceNumber, DeviceName, ReaderGuid, Panel.ID, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, MyTransaction.CredentialID, MyTransaction.CardNumber, Person_ID, CustomID, givenName, lastName, email)
                    End If

                    ' Limited-uses countdown for transaction type 1, including records folded from
                    ' ELV_FLOOR_SECURE, on the listed device types with a known credential. Only
                    ' temporary credential settings for this site are read.
                    Select Case MyTransaction.TransactionType

                        Case 1
                            If MyTransaction.DeviceType = 1 Or MyTransaction.DeviceType = SETPANEL_DOORNAMES Or MyTransaction.DeviceType = SETPANEL_AUXINPUTNAMES Then
                                If MyTransaction.CredentialID <> Guid.Empty Then
                                    sql = "SELECT LimitedUses FROM CredentialSettingsBySite WITH (NOLOCK) " & _
                                          "WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID AND IsTemporary = 1 "
                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, MyTransaction.CredentialID))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))

                                            dbConn.Open()
                                            Using dbReader As DbDataReader = cmd.ExecuteReader
                                                If dbReader.HasRows Then
                                                    While dbReader.Read
                                                        If IsDBNull(dbReader("LimitedUses")) = False Then
                                                            ' The count only changes when card countdown is
                                                            ' enabled for the panel, as identified by its serial
                                                            ' and ACU type.
                                                            If CheckIfCardCountDownEnabled(Panel.Serial, Panel.ACUType) Then
                                                                Dim nLimitedUses = CInt(dbReader("LimitedUses"))

                                                                ' A positive count is lowered by one and written
                                                                ' back. Example: 3 becomes 2 with no further action,
                                                                ' and 1 becomes 0 and triggers the package refresh
                                                                ' below. A count of 0 is not written but still
                                                                ' triggers the refresh on every use.
                                                                If nLimitedUses > 0 Then
                                                                    Using dbConn2 As DbConnection = DAL.Common.GetNewConnection
                                                                        ' The UPDATE filters on Credential_ID and Site_ID, so
                                                                        ' only this site's row receives the new count.
                                                                        ' LastUpdateBy is the same fixed principal id used
                                                                        ' by the command 85 update.
                                                                        Using cmd2 As DbCommand = DAL.Common.GetNewCommand("UPDATE CredentialSettingsBySite SET LimitedUses = @LimitedUses WHERE CredentialSettingsBySite.Credential_ID = @Credential_ID AND CredentialSettingsBySite.Site_ID = @Site_ID; Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = (SELECT TOP 1 Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID ) ", dbConn2)
                                                                            cmd2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, MyTransaction.CredentialID))
                                                                            cmd2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                                                            cmd2.Parameters.Add(DAL.Common.CreateParameterWithValue("@LimitedUses", DbDataType.Int, 4, nLimitedUses - 1))
                                                                            cmd2.Parameters.Add(DAL.Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                                                                            dbConn2.Open()
                                                                            cmd2.ExecuteNonQuery()
                                                                            dbConn2.Close()

                                                                        End Using
                                                                    End Using
                                                                End If

                                                                ' When the count was already 0 or has just reached
                                                                ' 0, sp_CredentialSitePackages regenerates the
                                                                ' credential's packages for this site, and
                                                                ' sp_MarkLocksDirtyByCredential is run for the
                                                                ' credential.
                                                                If nLimitedUses = 0 Or nLimitedUses - 1 = 0 Then
                                                                    sql = "EXEC [sp_CredentialSitePackages] @CredentialID = @Credential_ID, @SiteID = @Site_ID, @UpdateType = 'U'; EXEC [sp_MarkLocksDirtyByCredential] @Credential_ID; "
                                                                    Using dbConn2 As DbConnection = DAL.Common.GetNewConnection
                                                                        Using cmd2 As DbCommand = DAL.Common.GetNewCommand(sql, dbConn2)
                                                                            cmd2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, MyTransaction.CredentialID))
                                                                            cmd2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                                                            dbConn2.Open()
                                                                            cmd2.ExecuteNonQuery()
                                                                            dbConn2.Close()
                                                                        End Using
                                                                    End Using
                                                                End If
                                                            End If
                                                        End If
                                                    End While
                                                End If
                                            End Using
                                            dbConn.Close()
                                        End Using
                                    End Using

                                End If
                            End If

                    End Select

                    ' Follow-up actions for three command ids, run whether or not the Alarm row
                    ' was written.
                    Select Case commandid
                        ' After SETPANEL_NEWPASSWORD, these helpers are called in this fixed order
                        ' for the panel's device status, clock sync, time zones and groups,
                        ' readers, time-zone assignments and password.
                        Case SETPANEL_NEWPASSWORD
                            GetAllDeviceStatus(Site_ID, Panel.ID, Panel.ACUType)
                            SetUploadACUTimeSync(Site_ID, Panel.ID)
                            SetUploadTZandGroups(Site_ID, Panel.ID, Panel.ACUType)
                            SetUploadReaders(Site_ID, Panel.ID, Panel.ACUType)
                            AssignTimeZones(Site_ID, Panel.ID, Panel.ACUType)
                            SetUploadACUPassword(Site_ID, Panel.ID, Panel.ACUType)

                        ' After CARD_INOUTSTATUS, a version package is created, and then the
                        ' panel's duplicate-PIN, extended-memory and callback-time settings are
                        ' handled.
                        Case CARD_INOUTSTATUS
                            CreatePackage(SETPANEL_Version, 0, 0, 0, Nothing, Nothing, Panel.ID, Site_ID)
                            AllowDuplicatePINS(Panel.ID)
                            CheckIfExtendedMemory(Panel.ID)
                            SetCallbackTime(Panel.ID, Site_ID)

                        ' Command 85 needs a resolved credential. It deactivates the credential
                        ' and stamps the person with the same fixed principal as the countdown
                        ' update. It then regenerates the credential's packages through
                        ' sp_CredentialPackages, with no site argument, unlike the countdown path,
                        ' and marks its locks dirty.
                        Case 85
                            If Not MyTransaction.CredentialID = Guid.Empty Then
                                Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE Credential SET IsActive = 0, LastUpdate = GetUTCDate(), LastUpdateBy = @PrincipalID WHERE ID = @Credential_ID; Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = (SELECT TOP 1 Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID ) ", dbConn)
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, MyTransaction.CredentialID))
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                                        dbConn.Open()
                                        cmd.ExecuteNonQuery()
                                        dbConn.Close()
                                    End Using
                                End Using

                                sql = "EXEC [sp_CredentialPackages] @CredentialID = @Credential_ID, @UpdateType = 'U'; EXEC [sp_MarkLocksDirtyByCredential] @Credential_ID; "
                                Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                    Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, MyTransaction.CredentialID))
                                        dbConn.Open()
                                        cmd.ExecuteNonQuery()
                                        dbConn.Close()
                                    End Using
                                End Using

                            End If
                    End Select

                    'update armed status for reader
                    If ReaderGuid <> Guid.Empty Then
                        ' Device status is only touched when a device row was resolved. Device
                        ' type SETPANEL_READERNAMES uses its own small mapping here; all other
                        ' device types use the larger one below.
                        If MyTransaction.DeviceType = SETPANEL_READERNAMES Then
                            Dim nArmedStatus As Integer = 0
                            Dim nArmedReason As Integer = 0
                            Dim nDeviceStatus As Integer

                            ' Commands 6 and 19 set ArmedStatus 1, and 7 and 18 set ArmedStatus 2.
                            ' Commands 6 and 7 record reason 2, and 18 and 19 reason 3. Example:
                            ' command 18 writes ArmedStatus 2 with reason 3.
                            Select Case commandid
                                Case 6, 7, 18, 19
                                    Select Case commandid
                                        Case 6, 19
                                            nArmedStatus = 1
                                        Case 7, 18
                                            nArmedStatus = 2
                                    End Select

                                    Select Case commandid
                                        Case 6, 7
                                            nArmedReason = 2
                                        Case 18, 19
                                            nArmedReason = 3
                                    End Select

                                    sql = "UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatus", DbDataType.Int, 4, nArmedStatus))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusReason", DbDataType.Int, 4, nArmedReason))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, DateTime.UtcNow))
                                            dbConn.Open()
                                            cmd.ExecuteNonQuery()
                                            dbConn.Close()
                                        End Using
                                    End Using

                                ' These commands start from status 4. Command 50 writes status 1
                                ' with reason 2, and 51 keeps status 4 with reason 3. Commands 54
                                ' and 55 set ArmedStatus 1 or 2. The rest write status 2 for
                                ' command 4, 3 for commands 10, 14 and 15, and 4 for 3 and 9.
                                Case 3, 4, 9, 10, 14, 15, 50, 51, 54, 55
                                    nDeviceStatus = 4
                                    Select Case commandid
                                        Case 50, 51
                                            If commandid = 50 Then
                                                nArmedReason = 2
                                                nDeviceStatus = 1
                                            Else
                                                nArmedReason = 3
                                            End If
                                            sql = "UPDATE DeviceStatus SET Status = @Status, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case 54, 55
                                            If commandid = 54 Then
                                                nArmedStatus = 1
                                            Else
                                                nArmedStatus = 2
                                            End If
                                            sql = "UPDATE DeviceStatus SET Status = @Status, ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case Else
                                            Select Case commandid
                                                Case 3, 9
                                                    nDeviceStatus = 4
                                                Case 4
                                                    nDeviceStatus = 2
                                                Case 10, 14, 15
                                                    nDeviceStatus = 3
                                            End Select
                                            sql = "UPDATE DeviceStatus SET Status = @Status WHERE Device_ID = @Device_ID "
                                    End Select

                                    ' All five parameters are bound whichever statement was
                                    ' chosen; each statement references only some of them.
                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, nDeviceStatus))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatus", DbDataType.Int, 4, nArmedStatus))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusReason", DbDataType.Int, 4, nArmedReason))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, DateTime.UtcNow))
                                            dbConn.Open()
                                            cmd.ExecuteNonQuery()
                                            dbConn.Close()
                                        End Using
                                    End Using
                            End Select

                        Else
                            Select Case commandid
                                ' Command 1 sets TroubleStatus 3 on credID, which is the door
                                ' found with the reader, not the reader row itself. When the
                                ' reader lookup found nothing, credID is Guid.Empty.
                                Case 1
                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET TroubleStatus = 3 WHERE Device_ID = @Device_ID ", dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, credID))
                                            dbConn.Open()
                                            cmd.ExecuteNonQuery()
                                            dbConn.Close()
                                        End Using
                                    End Using

                                ' VB uses the first Case that matches, so a command id covered
                                ' both by the range here and by a later Case is handled here and
                                ' only gets status 4.
                                Case 2, 8, 24 To SETPANEL_TZAO, 46, 60, READERACCESS_STATUS, VIEWMEMORYLOOPBACK
                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET Status = 4 WHERE Device_ID = @Device_ID ", dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                                            dbConn.Open()
                                            cmd.ExecuteNonQuery()
                                            dbConn.Close()
                                        End Using
                                    End Using

                                ' Arm-type commands: a reason is picked first, then an UPDATE that
                                ' sets or clears ArmedStatus and, for some commands,
                                ' TroubleStatus.
                                Case 6, 7, SETPANEL_MASTERPIN, SETPANEL_DOORNAMES, 16, DOOR_UNLOCK_ALL_PANELS, SETPANEL_AUXOUTPUTNAMES, SETPANEL_DOORTIMER1, 22, SETPANEL_AUXOUTPUTAUXINPUT, SETPANEL_TZSI, SETPANEL_TZREADERS, DOORALARM_STATUS, AUXINPUT_STATUS, SUPERINPUT_STATUS, CLIENTTEST_PANELS, CHECKCOMM_SERVERSTATUS, RESETAP_STATUS, 56 To SETPANEL_DOORTIMER5
                                    Dim strSQL As String = ""
                                    Dim nArmedReason As Integer

                                    Select Case commandid
                                        Case 6, 7, 11, 12
                                            nArmedReason = 2
                                        Case 16, 17, 18, 19
                                            nArmedReason = 3
                                        Case 22
                                            nArmedReason = 4
                                        Case 23
                                            nArmedReason = 2
                                            ' Command 23 also queues a server package through the
                                            ' InsertServerPackage procedure for this panel and
                                            ' site. The requested action and memory values differ
                                            ' for device type 8.
                                            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                                Using cmd As DbCommand = DAL.Common.GetNewCommand("[InsertServerPackage]", dbConn)
                                                    cmd.CommandType = CommandType.StoredProcedure
                                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Guid.NewGuid()))
                                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                                                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                                                    cmd.Parameters.Add(DAL.Common.CreateParameter("@RequestedAction", DbDataType.Int, 4))
                                                    cmd.Parameters.Add(DAL.Common.CreateParameter("@MemoryLocation", DbDataType.NVarChar, SETPANEL_TZ))
                                                    cmd.Parameters.Add(DAL.Common.CreateParameter("@MemoryAmount", DbDataType.Int, 4))
                                                    If MyTransaction.DeviceType = 8 Then
                                                        cmd.Parameters("@RequestedAction").Value = 5
                                                        cmd.Parameters("@MemoryLocation").Value = 769
                                                        cmd.Parameters("@MemoryAmount").Value = 8
                                                    Else
                                                        cmd.Parameters("@RequestedAction").Value = 6
                                                        cmd.Parameters("@MemoryLocation").Value = 918
                                                        cmd.Parameters("@MemoryAmount").Value = 5
                                                    End If
                                                    dbConn.Open()
                                                    cmd.ExecuteNonQuery()
                                                    dbConn.Close()
                                                End Using
                                            End Using
                                        Case 8, 9, 10, 13, 14, 15, 20, 21
                                            nArmedReason = 0
                                        Case SETPANEL_TZSI To SETPANEL_TZSI + 1, 58, 59
                                            nArmedReason = 2
                                        Case 52, 53, 56, 57
                                            nArmedReason = 3
                                        Case Else
                                            nArmedReason = 0
                                    End Select

                                    ' Command 16 clears trouble and sets ArmedStatus 1, while 17
                                    ' sets TroubleStatus 3 and ArmedStatus 2. The two grouped
                                    ' cases set ArmedStatus 1 or 2, and also adjust TroubleStatus
                                    ' for device type 8 when the command is SETPANEL_MASTERPIN or
                                    ' SETPANEL_DOORNAMES. Command 23 keeps ArmedStatus and clears
                                    ' TimedUnlock; any other command resets ArmedStatus to 0.
                                    Select Case commandid
                                        Case 16
                                            strSQL = "UPDATE DeviceStatus SET TroubleStatus = 0, ArmedStatus = 1, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case 17
                                            strSQL = "UPDATE DeviceStatus SET TroubleStatus = 3, ArmedStatus = 2, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                        Case 6, 11, 19, 45, 53, 56, 58
                                            If MyTransaction.DeviceType = 8 AndAlso commandid = SETPANEL_MASTERPIN Then
                                                strSQL = "UPDATE DeviceStatus SET  TroubleStatus = 0, ArmedStatus = 1, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            Else
                                                strSQL = "UPDATE DeviceStatus SET ArmedStatus = 1, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            End If
                                        Case 7, 12, 18, 22, 44, 52, 57, 59
                                            If MyTransaction.DeviceType = 8 AndAlso commandid = SETPANEL_DOORNAMES Then
                                                strSQL = "UPDATE DeviceStatus SET TroubleStatus = 3, ArmedStatus = 2, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            Else
                                                strSQL = "UPDATE DeviceStatus SET ArmedStatus = 2, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                            End If
                                        Case 23
                                            strSQL = "UPDATE DeviceStatus SET ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn, TimedUnlock = NULL WHERE Device_ID = @Device_ID "
                                        Case Else
                                            strSQL = "UPDATE DeviceStatus SET ArmedStatus = 0, ArmedStatusReason = @ArmedStatusReason, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID "
                                    End Select

                                    If Not String.IsNullOrWhiteSpace(strSQL) Then
                                        Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                            Using cmd As DbCommand = DAL.Common.GetNewCommand(strSQL, dbConn)
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, DateTime.UtcNow))
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusReason", DbDataType.Int, 4, nArmedReason))
                                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                                                dbConn.Open()
                                                cmd.ExecuteNonQuery()
                                                dbConn.Close()
                                            End Using
                                        End Using
                                    End If

                                ' Time-zone commands write TimeZoneStatus rather than
                                ' DeviceStatus, using ReaderGuid as the TimeZone_ID, so a row only
                                ' matches when ReaderGuid came from the time-zone lookup for
                                ' device type 7. Commands 31, 33 and SETPANEL_UPLOADALLCARDS set
                                ' status 1, and the others set 0.
                                Case SETPANEL_AUXOUTPUTPOWERFAILURE, SETPANEL_ASSIGNOUTPUTREADERKEYPAD, SETPANEL_SETREADERACCESSMODES, SETPANEL_UPLOADALLCARDS, SETPANEL_UPLOADCHANGEDCARDS
                                    If commandid = 31 Or commandid = 33 Or commandid = SETPANEL_UPLOADALLCARDS Then
                                        sql = "UPDATE TimeZoneStatus SET Status = 1 WHERE TimeZone_ID = @TimeZone_ID AND Panel_ID = @Panel_ID "
                                    Else
                                        sql = "UPDATE TimeZoneStatus SET Status = 0 WHERE TimeZone_ID = @TimeZone_ID AND Panel_ID = @Panel_ID "
                                    End If

                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand(sql, dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                                            dbConn.Open()
                                            cmd.ExecuteNonQuery()
                                            dbConn.Close()
                                        End Using
                                    End Using

                                ' Command 124 clears TroubleStatus; it reaches this step even
                                ' though it is never inserted into Alarm.
                                Case 124
                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET TroubleStatus = 0 WHERE Device_ID = @Device_ID ", dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                                            dbConn.Open()
                                            cmd.ExecuteNonQuery()
                                            dbConn.Close()
                                        End Using
                                    End Using

                                ' Any command not matched above writes a plain Status: 2, 3 or 4
                                ' for the listed ids and 0 for everything else, replacing whatever
                                ' status the device had.
                                Case Else
                                    Dim nDeviceStatus As Integer
                                    Select Case commandid
                                        Case 4, 63, 64, 65, 77
                                            nDeviceStatus = 2
                                        Case 10, 14, 15, 66
                                            nDeviceStatus = 3
                                        Case 3, 9
                                            nDeviceStatus = 4
                                        Case Else
                                            nDeviceStatus = 0
                                    End Select

                                    Using dbConn As DbConnection = DAL.Common.GetNewConnection
                                        Using cmd As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET Status = @Status WHERE Device_ID = @Device_ID ", dbConn)
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, ReaderGuid))
                                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, nDeviceStatus))
                                            dbConn.Open()
                                            cmd.ExecuteNonQuery()
                                            dbConn.Close()
                                        End Using
                                    End Using
                            End Select

                        End If
                    End If
                End If


            Catch ex As Exception
                ' Logs the panel name, the error, and the record's device type, device number and
                ' transaction type for this site. If the TransactionData constructor itself threw,
                ' these fields still hold the previous record's values, or those of the empty
                ' object created before the loop.
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Error, "Error Processing New Transactions: '" & Panel.Name & "' " & Err.Number & " " & Err.Description & Environment.NewLine &
                               "Device Type: " & MyTransaction.DeviceType & Environment.NewLine &
                               "Device Number: " & MyTransaction.DeviceNumber & Environment.NewLine &
                               "Transaction: " & MyTransaction.TransactionType)
            End Try

            ' Every record, processed or failed, is appended here. Records of types 98 and 99, and
            ' records that failed before the logging stage, are appended without the timestamp
            ' text.
            sAssembledData += strTransactionPkg
            ' Mid with a start past the end returns an empty string, which ends the loop after the
            ' last record, even a short one.
            DataPkg = Mid(DataPkg, Panel.TransactionLength + 1)

        Loop
        ' The caller's DataPkg is replaced with the assembled records; an empty input comes back
        ' as Nothing.
        DataPkg = sAssembledData

        sAssembledData = Nothing
    End Sub


End Class
