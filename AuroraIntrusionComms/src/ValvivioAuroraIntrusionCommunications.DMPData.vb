' Parses text entries received from a DMP panel and turns the events in them into alarm records,
' device status updates and system log entries for the first panel in ICUL. ProcessDataDMP walks
' each entry, refreshes the shared Heartbeat time for any entry with "+" at position 9, and
' chooses what to do by the two-letter code after it: EI entries carry a batch of events, and EM
' entries only move DMPNextTransNumber. An EI entry is cut into one piece per event by splitting
' on the panel's account number. Each piece is read by fixed character positions and by
' backslash-tagged user, zone and area numbers. Every piece goes through two independent Select
' blocks, one keyed on its two-letter message code and one on the three characters at position 15,
' so a single piece can produce records in both. InsertAlarm, UpdateStatus and WriteSystemLog do
' the storing; the only SQL run directly here resets zone statuses when an area opens.
Imports System.ServiceProcess
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Math
Imports System.Data.SqlClient
Imports Chilkat

Partial Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Each element of tmpdataarray is one entry as received, and nothing is returned. The results
    ''' are side effects: the Heartbeat and DMPNextTransNumber fields, InsertAlarm and UpdateStatus
    ''' calls, WriteSystemLog calls and one direct UPDATE. An empty array gives UBound -1, so the
    ''' loop body never runs.
    ''' </summary>
    Public Sub ProcessDataDMP(ByVal tmpdataarray() As String)
        ' An exception in one event piece is logged and only that piece is skipped. Any other
        ' exception in an entry is logged and only that entry is skipped.
        Try
            Dim i As Long
            Dim strIntCode As String
            Dim tmpdatastring As String
            ' Every alarm, status and log entry written below is tied to ICUL(0), and no other
            ' element of ICUL is read here. If ICUL has no element, the exception is raised
            ' outside the per-entry Try, and the outer Catch ends the method without logging
            ' anything.
            Dim tmpSiteID As String = ICUL(0).Site_ID.ToString
            For i = 0 To UBound(tmpdataarray)
                Try

                ' Entries that are empty or contain only spaces are ignored without touching
                ' Heartbeat.
                If Trim(tmpdataarray(i)) <> "" Then
                    strIntCode = ""
                    tmpdatastring = tmpdataarray(i)
                    ' Mid is 1-based, so this tests the ninth character. Only entries with "+"
                    ' there are handled; anything else is dropped without a log entry. Example: in
                    ' "12345678+EI00042...", character 9 is "+", characters 10–11 are "EI" and
                    ' characters 12–16 are "00042".
                    If Mid(tmpdatastring, 9, 1) = "+" Then
                        ' Heartbeat holds the UTC time of the last entry with "+" at position 9,
                        ' whatever its code, including codes that end up doing nothing.
                        Heartbeat = DateTime.UtcNow
                        ' The two characters right after the "+" choose the branch: EI, EM, or
                        ' anything else.
                        strIntCode = Mid(tmpdatastring, 10, 2)
                        Select Case strIntCode
                            Case "EI"
                                ' Five dashes in characters 12–16 mean the entry carries no
                                ' transaction number. Such an EI entry is skipped whole, events
                                ' included, and DMPNextTransNumber keeps its old value. With the
                                ' example above, "00042" gives DMPNextTransNumber = 42.
                                If Mid(tmpdatastring, 12, 5) <> "-----" Then
                                    ' A non-numeric value here is logged and skips this entry. The
                                    ' EM branch instead guards the same parse with its own Try.
                                    DMPNextTransNumber = CInt(Mid(tmpdatastring, 12, 5))
                                    ' Drops the first 23 characters so that the split below starts
                                    ' at the first event. A string shorter than 23 characters
                                    ' throws here, and only this entry is skipped.
                                    tmpdatastring = tmpdatastring.Remove(0, 23)
                                    ' Each event starts after "<AccountNumber> /", so piece 0 is
                                    ' whatever came before the first separator. A piece whose
                                    ' first 5 characters are not numeric, including an empty
                                    ' trailing piece, is skipped.
                                    Dim strArray() As String = tmpdatastring.Split(New String() {String.Format("{0} /", ICUL(0).AccountNumber)}, StringSplitOptions.None)
                                    ' Pieces are handled in the order they appear in the entry, so
                                    ' alarms and statuses are applied in that order. A later piece
                                    ' can overwrite the status an earlier piece set for the same
                                    ' point.
                                    For n As Integer = 0 To UBound(strArray)
                                        Try
                                        Dim strLine As String = strArray(n)
                                        If Not IsNumeric(Mid(strLine, 1, 5)) Then Continue For
                                        ' The event number is the first five characters of the
                                        ' piece, and the two-character message code follows in
                                        ' characters 6–7. For example, "00317Za..." gives 317 and
                                        ' "Za".
                                        Dim tmpMessageNumber As Integer = CInt(Mid(strLine, 1, 5))
                                        Dim tmpRecDateTime As DateTime = DateTime.UtcNow
                                        tmpRecDateTime.AddMinutes(-tmpMessageNumber)
                                        Dim UserID As Integer = 0
                                        If strLine.IndexOf("\u ") <> -1 Then
                                            UserID = CInt(Mid(strLine, strLine.IndexOf("\u ") + 4, 5))
                                            ' These four numbers are mapped to 0, the same value
                                            ' as having no user tag. Such events are therefore
                                            ' stored without a user, as the Zx, Zy, OP and CL
                                            ' cases below show.
                                            If UserID = 32764 Or UserID = 32765 Or UserID = 32766 Or UserID = 32767 Then
                                                UserID = 0 ' Global user ids for alarms
                                            End If
                                        End If
                                        Dim ZoneNum As Integer = 0
                                        If strLine.IndexOf("\z ") <> -1 Then
                                            ' The zone number is the three characters after "\z ",
                                            ' so "\z 007" gives 7. When the tag is absent ZoneNum
                                            ' stays 0, and zone events are then written for zone
                                            ' 0.
                                            ZoneNum = CInt(Mid(strLine, strLine.IndexOf("\z ") + 4, 3))
                                        End If
                                        Dim AreaNum As Integer = 0
                                        If strLine.IndexOf("\a ") <> -1 Then
                                            ' The area number is read the same way as the zone:
                                            ' three characters after "\a ". It is used only by the
                                            ' OP and CL cases.
                                            AreaNum = CInt(Mid(strLine, strLine.IndexOf("\a ") + 4, 3))
                                        End If

                                        ' A "Z" followed by a letter selects a zone event in the
                                        ' first Select. Unlisted codes and listed codes with an
                                        ' empty body both pass through with no effect.
                                        Dim MsgCode As String = Mid(strLine, 6, 2)

                                        ' In each zone case that writes a record, InsertAlarm is
                                        ' paired with an UpdateStatus for the same zone number and
                                        ' a last argument of 0. Here 0 is used for zones, 2 for
                                        ' areas and 1 for the fixed panel points 9 to 12.
                                        Select Case MsgCode
                                            Case "Za"
                                                InsertAlarm(100, "Zone Alarm # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, True, True, "")
                                                UpdateStatus(601, ICUL(0).ID, ZoneNum, 0)
                                                ' For a zone alarm, characters 15–17 being a double
                                                ' quote followed by FI also record a fire trouble on
                                                ' panel point 12 of type 1. Mid returns a shorter
                                                ' string rather than throwing when the piece is
                                                ' short, so a short piece simply does not match.
                                                Select Case Mid(strLine, 15, 3)
                                                    Case """FI"

                                                        InsertAlarm(145, "Fire Trouble Alarm", ICUL(0).Site_ID, ICUL(0).ID, 12, 1, True, False, "")
                                                        UpdateStatus(842, ICUL(0).ID, 12, 1)
                                                End Select
                                            ' Force, low battery, fail, missing, trouble and fault
                                            ' each write their own alarm code and set their own
                                            ' status for the zone. Low battery and missing use
                                            ' statuses 2 and 3 rather than the 6xx values.
                                            Case "Zb"
                                                InsertAlarm(174, "Zone Force # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, True, True, "")
                                                UpdateStatus(611, ICUL(0).ID, ZoneNum, 0)
                                            Case "Zd"
                                                InsertAlarm(170, "Zone Low Battery  # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, True, True, "")
                                                UpdateStatus(2, ICUL(0).ID, ZoneNum, 0)
                                            Case "Zf"
                                                InsertAlarm(171, "Zone Fail  # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, True, True, "")
                                                UpdateStatus(613, ICUL(0).ID, ZoneNum, 0)
                                            Case "Zh"
                                                InsertAlarm(172, "Zone Missing  # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, True, True, "")
                                                UpdateStatus(3, ICUL(0).ID, ZoneNum, 0)
                                            ' Zk is recognised but ignored, which gives the same
                                            ' result as an unlisted code.
                                            Case "Zk"
                                            Case "Zr"
                                                ' The restore is written with the first flag False
                                                ' where Za uses True, and it sets status 602 against
                                                ' Za's 601.
                                                InsertAlarm(101, "Zone Alarm Restored # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, False, True, "")
                                                UpdateStatus(602, ICUL(0).ID, ZoneNum, 0)
                                                ' Restoring a zone alarm tagged FI sets fire point
                                                ' 12 back to status 4 but writes no alarm record,
                                                ' while the Za branch writes both.
                                                Select Case Mid(strLine, 15, 3) ' Clear FI
                                                    Case """FI"

                                                        UpdateStatus(4, ICUL(0).ID, 12, 1)
                                                End Select
                                            Case "Zt"
                                                InsertAlarm(173, "Zone Trouble # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, True, True, "")
                                                UpdateStatus(612, ICUL(0).ID, ZoneNum, 0)
                                            Case "Zw"
                                                InsertAlarm(104, "Zone Fault # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, True, True, "")
                                                UpdateStatus(605, ICUL(0).ID, ZoneNum, 0)
                                            Case "Zx"
                                                ' UserID is passed only when a user tag was found
                                                ' and not mapped to 0. Otherwise an empty string
                                                ' goes in the same argument, and the record has no
                                                ' user.
                                                If UserID <> 0 Then
                                                    InsertAlarm(147, "Zone Bypass # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, False, True, UserID)
                                                Else
                                                    InsertAlarm(147, "Zone Bypass # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, False, True, "")
                                                End If
                                                ' Bypass sets the zone to 607 whoever did it.
                                                ' Unbypass below sets it to 4, the status the
                                                ' area-open reset also uses.
                                                UpdateStatus(607, ICUL(0).ID, ZoneNum, 0)
                                            Case "Zy" ' UnBypass
                                                If UserID <> 0 Then
                                                    InsertAlarm(148, "Zone Unbypass # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, False, True, UserID)
                                                Else
                                                    InsertAlarm(148, "Zone Unbypass # " & ZoneNum, ICUL(0).Site_ID, ICUL(0).ID, ZoneNum, 0, False, True, "")
                                                End If
                                                UpdateStatus(4, ICUL(0).ID, ZoneNum, 0)
                                            ' The codes from here to the end of this Select are
                                            ' matched and ignored.
                                            Case "ZI"  ' Programming Change Zone
                                            Case "Zq"  'Event Log 75% Full
                                            Case "Zu" 'Event Log Full
                                            Case "Zg" ' Zone Soak
                                            Case "Ze" 'Zone Military Auto Stay
                                            Case "Zm" 'Zone Military Auto Exit
                                            Case "Zs" 'Zone Extended Alarm
                                            Case "Zc" 'Zone Rapid Zone Closed
                                            Case "Zz" 'Zone Debug Message
                                        End Select

                                        ' This second Select runs for every piece, whatever the
                                        ' first one matched. It is keyed on characters 15–17:
                                        ' either a double quote and two letters, or three
                                        ' characters compared with the numeric codes and DSCPoll
                                        ' constants below. VB takes only the first matching case,
                                        ' so if a DSCPoll value equals a later literal, the
                                        ' earlier case wins.
                                        Select Case Mid(strLine, 15, 3)
                                            Case """BL"
                                            ' The first Select has already written the fire
                                            ' trouble for a Za piece tagged FI. Because this case
                                            ' is empty, that trouble is written only once.
                                            Case """FI" ' First Alarm
                                            Case """BU"
                                            Case """SV"
                                            Case """PN"
                                            Case """EM"
                                            Case """A1"
                                            Case """A2"
                                            Case """OP"
                                                ' Area opening records code 169 for the area
                                                ' numbered by the "\a " tag, with type 2, and then
                                                ' sets that area to status 2. CL below is the
                                                ' matching close, with code 168 and status 1.
                                                If UserID <> 0 Then
                                                    InsertAlarm(169, "", ICUL(0).Site_ID, ICUL(0).ID, AreaNum, 2, False, True, UserID)
                                                Else
                                                    InsertAlarm(169, "", ICUL(0).Site_ID, ICUL(0).ID, AreaNum, 2, False, True, "")
                                                End If
                                                UpdateStatus(2, ICUL(0).ID, AreaNum, 2)
                                                ' Opening an area resets every zone of this panel to
                                                ' status 4, the same status an unbypass sets. This
                                                ' happens after the area itself is set to status 2.
                                                ' If the command throws, only this piece is
                                                ' skipped.
                                                command = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET DeviceStatus.Status = 4 FROM DeviceStatus INNER JOIN IntrusionZone ON IntrusionZone.ID = DeviceStatus.Device_ID WHERE IntrusionZone.Panel_ID = @PanelID  ", DAL.Common.GetNewConnection())
                                                ' ICUL(0).ID is bound as a 16-byte uniqueidentifier.
                                                ' It is the same panel value passed to every
                                                ' UpdateStatus call here.
                                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@PanelID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
                                                ' The connection is opened before the Try, so if
                                                ' Open throws there is nothing to close, and the
                                                ' piece-level Catch logs the error. Once the
                                                ' connection is open, the Finally closes it even
                                                ' when the update fails.
                                                command.Connection.Open()
                                                Try
                                                    command.ExecuteNonQuery()
                                                Finally
                                                    command.Connection.Close()
                                                End Try

                                            ' Closing an area only sets that area to status 1;
                                            ' zone statuses are left as they are.
                                            Case """CL"
                                                If UserID <> 0 Then
                                                    InsertAlarm(168, "", ICUL(0).Site_ID, ICUL(0).ID, AreaNum, 2, False, True, UserID)
                                                Else
                                                    InsertAlarm(168, "", ICUL(0).Site_ID, ICUL(0).ID, AreaNum, 2, False, True, "")
                                                End If
                                                UpdateStatus(1, ICUL(0).ID, AreaNum, 2)

                                            Case """LA"
                                            Case """AD"
                                                ' These are fixed-width fields. Characters 21–25 and
                                                ' 27–42 give the two parts of the affected user, and
                                                ' 46–50 and 52–67 give those of the acting user.
                                                ' They are copied into the message as read, padding
                                                ' included, and a short piece gives empty fields
                                                ' rather than an error.
                                                WriteSystemLog(tmpSiteID, Valvivio.Enums.SystemTransactionType.Created, String.Format("User: {0}-{1} Added by user: {2}-{3}", Mid(strLine, 21, 5), Mid(strLine, 27, 16), Mid(strLine, 46, 5), Mid(strLine, 52, 16)))
                                            Case """CH"
                                                WriteSystemLog(tmpSiteID, Valvivio.Enums.SystemTransactionType.Updated, String.Format("User: {0}-{1} Changed by user: {2}-{3}", Mid(strLine, 21, 5), Mid(strLine, 27, 16), Mid(strLine, 46, 5), Mid(strLine, 52, 16)))
                                            Case """DE"
                                                WriteSystemLog(tmpSiteID, Valvivio.Enums.SystemTransactionType.Deleted, String.Format("User: {0}-{1} Deleted by user: {2}-{3}", Mid(strLine, 21, 5), Mid(strLine, 27, 16), Mid(strLine, 46, 5), Mid(strLine, 52, 16)))
                                            Case """IN"
                                                ' Inactive events are logged as Updated, the same
                                                ' type as CH, but only the affected user's two
                                                ' fields are written.
                                                WriteSystemLog(tmpSiteID, Valvivio.Enums.SystemTransactionType.Updated, String.Format("User: {0}-{1} Inactive", Mid(strLine, 21, 5), Mid(strLine, 27, 16)))
                                            Case """DA"
                                            Case """AA"
                                            Case """IA"
                                            Case """IT"
                                            Case """AP"
                                            Case """IC"
                                            Case """IL"
                                            Case """PE"
                                            Case """TE"
                                            Case """PR"
                                            Case """SE"
                                            Case """S1"
                                            Case """S2"
                                            Case """S3"
                                            Case """S4"
                                            Case """ST"
                                            Case """SP"
                                            Case """DO"
                                            Case """DC"
                                            Case """HO"
                                            Case """FO"
                                            Case """ON"
                                            Case """OF"
                                            Case """PL"
                                            Case """TP"
                                            Case """MO"

                                            Case """RP"

                                            Case """RL"

                                            Case """RM"

                                            Case """AJ"

                                            Case """TS"

                                            Case """SO"

                                            Case """LC"

                                            Case """H1"

                                            Case """H2"

                                            Case """LG"

                                            Case """EE"

                                            Case """DT"

                                            Case """AC"

                                            Case """HA"

                                            Case """HB"

                                            Case """HC"

                                            ' The trouble and restore cases below use matching
                                            ' point numbers with type 1: 10 for AC (802 trouble,
                                            ' 803 restored), 11 for battery (800 and 801), and 9
                                            ' for tamper (829 and 830), TLM and bell.
                                            Case DSCPoll000
                                                InsertAlarm(125, "Panel AC Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 10, 1, False, False, "")
                                                UpdateStatus(803, ICUL(0).ID, 10, 1)
                                            Case DSCPoll001
                                                InsertAlarm(123, "Panel Battery Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 11, 1, False, False, "")
                                                UpdateStatus(801, ICUL(0).ID, 11, 1)
                                            Case DSCPoll002
                                            Case "003"
                                                InsertAlarm(140, "General System Tamper Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, False, False, "")
                                                UpdateStatus(830, ICUL(0).ID, 9, 1)
                                            Case "004"
                                            Case "005"
                                            Case "006"
                                            Case "007"
                                            Case "008"
                                                InsertAlarm(124, "Panel AC Trouble", ICUL(0).Site_ID, ICUL(0).ID, 10, 1, True, False, "")
                                                UpdateStatus(802, ICUL(0).ID, 10, 1)
                                            Case "009"
                                                InsertAlarm(122, "Panel Battery Trouble", ICUL(0).Site_ID, ICUL(0).ID, 11, 1, True, False, "")
                                                UpdateStatus(800, ICUL(0).ID, 11, 1)
                                            Case DSCPoll010
                                            Case "011"
                                                InsertAlarm(139, "General System Tamper", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                                UpdateStatus(829, ICUL(0).ID, 9, 1)
                                            Case "012"
                                            Case "013"
                                            Case "014"
                                            Case "015"
                                            Case "016"
                                            Case "017"
                                            Case "018"
                                            Case "019"
                                            Case "021"
                                            Case "022"
                                            Case "023"
                                            Case "026"
                                            Case "027"
                                                InsertAlarm(128, "TLM Line 1 Trouble", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                                UpdateStatus(810, ICUL(0).ID, 9, 1)
                                            Case "029"
                                                InsertAlarm(129, "TLM Line 1 Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, False, False, "")
                                                UpdateStatus(811, ICUL(0).ID, 9, 1)
                                            ' DSCPoll030 writes the same tamper alarm and status
                                            ' 829 as "011".
                                            Case DSCPoll030
                                                InsertAlarm(139, "General System Tamper", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                                UpdateStatus(829, ICUL(0).ID, 9, 1)
                                            Case DSCPoll031
                                                InsertAlarm(131, "TLM Line 2 Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, False, False, "")
                                                UpdateStatus(813, ICUL(0).ID, 9, 1)
                                            Case DSCPoll032
                                            Case DSCPoll033
                                            Case "034"
                                            Case "035"
                                                ' "035" and "039" both write the same bell-restored
                                                ' record and status 807. "038" writes the bell
                                                ' trouble with status 806.
                                                InsertAlarm(127, "System Bell Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, False, False, "")
                                                UpdateStatus(807, ICUL(0).ID, 9, 1)
                                            Case "038"
                                                InsertAlarm(126, "System Bell Trouble", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                                UpdateStatus(806, ICUL(0).ID, 9, 1)
                                            Case "039"
                                                InsertAlarm(127, "System Bell Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, False, False, "")
                                                UpdateStatus(807, ICUL(0).ID, 9, 1)
                                            Case DSCPoll040
                                            Case "041"
                                            Case "042"
                                            Case "043"
                                            Case "044"
                                            Case "045"
                                            Case "046"
                                            Case "047"
                                            Case "048"
                                            Case "049"
                                            Case "050"
                                            Case "051"
                                            Case "053"
                                            Case "054"
                                            Case DSCPoll055
                                            Case DSCPoll058
                                            Case "059"
                                            Case DSCPoll060
                                            Case "061"
                                            Case "062"
                                            Case "063"
                                            Case "064"
                                            Case "065"
                                            Case "066"
                                            Case "067"
                                            Case "068"
                                            Case "069"
                                            Case DSCPoll070
                                            Case "071"
                                            Case "072"
                                            Case "073"
                                            Case "074"
                                            Case "075"
                                            Case "076"
                                            Case "077"
                                            Case "078"
                                            Case "079"
                                            Case DSCPoll080
                                            Case "081"
                                            Case "082"
                                            Case "083"
                                            Case "084"
                                            Case "086"
                                            Case "087"
                                            Case "088"
                                            Case "089"
                                            Case "090"
                                            Case "091"
                                            Case "092"
                                            Case "093"
                                            Case "094"
                                            Case DSCPoll095
                                            Case DSCPoll096
                                            Case DSCPoll097
                                            Case "098"
                                            Case "099"
                                            Case DSCPoll101
                                            Case "102"
                                            Case "121"
                                            Case "122"
                                            Case "123"
                                            Case "124"
                                            Case "125"
                                            Case "126"
                                            Case "130"
                                            Case "131"
                                            Case "132"
                                            Case "133"
                                            Case "134"
                                            Case "135"
                                            Case "136"
                                            Case "137"
                                            Case "138"
                                            Case "139"
                                            Case "151"
                                            Case "153"
                                            Case "154"
                                            Case "155"
                                        End Select
                                        Catch ex As Exception
                                            ' The log entry carries only the exception message,
                                            ' not the piece itself. Processing then continues with
                                            ' the next piece of the same entry.
                                            EventLog1.WriteEntry("DMP message could not be processed: " & ex.Message, EventLogEntryType.Error)
                                        End Try
                                    Next
                                End If
                            ' EM only updates the expected transaction number, and Heartbeat has
                            ' already been refreshed. Unlike EI there is no dash check: a value
                            ' CInt cannot read, dashes included, is caught without logging, and
                            ' DMPNextTransNumber keeps its previous value.
                            Case "EM"
                                Try
                                    DMPNextTransNumber = CInt(Mid(tmpdatastring, 12, 5))
                                Catch ex As Exception
                                End Try
                            ' Any other code after "+" has already refreshed Heartbeat. The nested
                            ' Select looks only at character 10, and a "V" there is matched but
                            ' does nothing.
                            Case Else
                                Select Case Mid(tmpdatastring, 10, 1)
                                    Case "V"
                                End Select
                        End Select
                    End If
                End If
                Catch ex As Exception
                    ' Only the message text is logged, and the loop then continues with the next
                    ' entry.
                    EventLog1.WriteEntry("DMP message could not be processed: " & ex.Message, EventLogEntryType.Error)
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub


End Class
