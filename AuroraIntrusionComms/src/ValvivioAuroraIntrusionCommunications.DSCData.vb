' Decodes checksummed text messages from an alarm panel and turns each one into database work for
' the panel held in ICUL(0). The caller passes ProcessDataDSC an array of received lines. Each
' line is split into fields and its checksum is recomputed, and only a line that matches refreshes
' the Heartbeat field and is dispatched on its three-character control ID. Depending on that ID,
' the code writes an alarm record through InsertAlarm, sets a stored status through UpdateStatus,
' renames a zone or partition, stores the firmware version, keeps a reply code in DSCResponse, or
' answers a code request by sending a reply through CommPrint. Heartbeat and DSCResponse are
' class-level fields, so they keep their values after the call returns.
Imports System.IO.Ports
Imports System.Data
Imports System.Data.Common
Imports AuroraIntrusionComms.DAL
Imports Chilkat
Imports System.Timers
Imports System.Net.Mail


Partial Friend Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Parses a batch of raw panel messages and acts on each one whose checksum matches. Each
    ''' element is read as a three-character control ID, then optional data, then two hex checksum
    ''' characters, ending in a carriage return. Every record written here is tied to ICUL(0), so
    ''' ICUL must hold at least one entry. Any exception, such as a non-numeric field reaching CInt,
    ''' ends only the current element: it is written to the service event log and the remaining
    ''' elements are still processed.
    ''' </summary>
    Public Sub ProcessDataDSC(ByVal tmpdataarray() As String)
        ' True only once the recomputed checksum of the current element equals the two characters
        ' it carried. It is reset for each element, so a failed element never inherits an earlier
        ' element's success.
        Dim ReturnStr As Boolean
        ' The outer handler catches only what escapes the per-element handler. That means a
        ' failure before the loop starts, such as reading ICUL(0), or a Nothing array reaching
        ' UBound. Either way, the call ends without processing any element and without writing a
        ' log entry.
        Try
            ' Index into the batch. For an empty array UBound returns -1, so the loop body never
            ' runs and nothing is updated, not even the heartbeat.
            Dim Pos_Data As Long = 0
            Dim tmpdata As String = String.Empty
            Dim DSCCCheck As String
            Dim DSCChecksum As String
            Dim DSCMsg As String
            Dim DSCControlID As String
            Dim tmpchecksum As Long
            Dim Pos As Integer
            Dim part As Integer
            Dim zone As Integer
            Dim tmpuserid As String = String.Empty
            ' ICUL(0) is read here, before the loop. If ICUL is empty, the exception lands in the
            ' outer handler and the whole batch is dropped.
            Dim Site_ID As String = ICUL(0).Site_ID.ToString

            ' Elements are handled strictly in array order. A status change followed by its
            ' restore in the same batch is therefore applied in that order.
            For Pos_Data = 0 To UBound(tmpdataarray)
                ' This per-element handler is why one malformed line costs only itself. CInt on a
                ' non-digit field, or a failing database call, is logged at the Catch below and
                ' the loop moves on to the next element.
                Try
                ' Elements that are empty or whitespace-only are skipped before any field is
                ' reset. They do not touch the heartbeat.
                If Not Trim(tmpdataarray(Pos_Data)) = "" Then
                    ' Every parsed field is cleared per element, so a field that is not reassigned
                    ' cannot carry text from the previous message.
                    DSCMsg = ""
                    DSCChecksum = ""
                    DSCControlID = ""
                    tmpdata = ""
                    ReturnStr = False
                    ' Only an element ending in a carriage return is parsed. Without one, tmpdata
                    ' stays empty, the length test below fails, and the element is dropped
                    ' silently with no log entry.
                    If Right$(tmpdataarray(Pos_Data), 1) = Chr(13) Then
                        tmpdata = Left$(tmpdataarray(Pos_Data), Len(tmpdataarray(Pos_Data)) - 1)
                    End If
                    ' Five characters is the smallest valid frame: a three-character control ID
                    ' plus a two-character checksum with no data. Anything shorter leaves
                    ' ReturnStr False and the element is ignored.
                    If Len(tmpdata) >= 5 Then
                        ReturnStr = False
                        ' The checksum is taken from the end and the ID from the start before
                        ' tmpdata is shortened. Both slices therefore see the full frame.
                        DSCChecksum = Right$(tmpdata, 2)
                        DSCControlID = Left$(tmpdata, 3)
                        ' After the three ID characters are removed, only the data and checksum
                        ' remain. For "12345FF" the ID is "123", tmpdata becomes "45FF", and the
                        ' next line leaves DSCMsg as "45".
                        tmpdata = Right$(tmpdata, Len(tmpdata) - 3)
                        ' For an exactly five-character frame, tmpdata is just the two checksum
                        ' characters here, so DSCMsg becomes the empty string and the else branch
                        ' below is used.
                        DSCMsg = Left$(tmpdata, Len(tmpdata) - 2)
                        ' A data field that is only spaces is treated like no data, so its
                        ' characters are left out of the sum in the else branch.
                        If Not Trim(DSCMsg) = "" Then
                            tmpchecksum = 0
                            ' The checksum is the plain sum of character codes over the ID and
                            ' every data character. The two checksum characters themselves are not
                            ' included.
                            tmpchecksum = tmpchecksum + Asc(Mid$(DSCControlID, 1, 1)) + Asc(Mid$(DSCControlID, 2, 1)) + Asc(Mid$(DSCControlID, 3, 1))
                            For Pos = 1 To Len(DSCMsg)
                                ' Worked example: ID "123" gives 49+50+51 = 150, and data "45"
                                ' adds 52+53 = 105. The total is 255, which reduces to 255 and
                                ' formats as "FF", matching the frame "12345FF".
                                tmpchecksum = tmpchecksum + Asc(Mid$(DSCMsg, Pos, 1))
                            Next
                            ' Only the low byte of the sum is compared. For example, a total of
                            ' 300 reduces to 44, which formats as "2C".
                            tmpchecksum = tmpchecksum Mod 256
                            ' Hex$ gives uppercase digits with no leading zero, so "00" is
                            ' prefixed and the last two characters kept. A remainder of 10 becomes
                            ' "0A", not "A".
                            DSCCCheck = Right$("00" & Hex$(tmpchecksum), 2)
                            ' This is an ordinary string comparison. A checksum sent in lowercase
                            ' hex, such as "2c", never matches "2C", and the element is discarded
                            ' without logging.
                            If DSCCCheck = DSCChecksum Then
                                ReturnStr = True
                            End If
                        Else
                            ' Same sum as above over the control ID alone, used when the frame has
                            ' no data characters.
                            tmpchecksum = 0
                            tmpchecksum = tmpchecksum + Asc(Mid$(DSCControlID, 1, 1)) + Asc(Mid$(DSCControlID, 2, 1)) + Asc(Mid$(DSCControlID, 3, 1))
                            tmpchecksum = tmpchecksum Mod 256
                            DSCCCheck = Right$("00" & Hex$(tmpchecksum), 2)
                            If DSCCCheck = DSCChecksum Then
                                ReturnStr = True
                            End If
                        End If
                    End If
                    ' Everything below runs only for a verified element. A checksum mismatch
                    ' produces no heartbeat, no database write and no event-log entry.
                    If ReturnStr = True Then
                        ' update heartbeat
                        Heartbeat = DateTime.UtcNow
                        ' zone and part are reset for every dispatched element. Each case that
                        ' uses them assigns them from its own data first.
                        zone = 0
                        part = 0
                        ' The ID is compared against the class constants case by case, and the
                        ' first match wins. An ID that matches no case does nothing beyond the
                        ' heartbeat update.
                        Select Case DSCControlID
                            Case DSCRespond500
                                ' DSCResponse is a class field, so it keeps the first three data
                                ' characters until the next message that sets it.
                                DSCResponse = ""
                                DSCResponse = Mid$(DSCMsg, 1, 3)
                                ' When the stored code equals DSCPoll070, the field is cleared
                                ' instead of holding that value.
                                If DSCResponse = DSCPoll070 Then
                                    DSCResponse = ""
                                End If
                            Case DSCRespond501
                                DSCResponse = ""
                                ' Unlike the case above, this stores the first three data
                                ' characters with no exception.
                                DSCResponse = Mid$(DSCMsg, 1, 3)
                            Case DSCRespond502
                                ' Every listed code has an empty body, so this message only
                                ' refreshes the heartbeat whatever code it carries.
                                Select Case Mid$(DSCMsg, 1, 3)
                                    Case "017"
                                    Case "021"
                                    Case "023"
                                    Case "024"
                                    Case "026"
                                    Case "028"
                                    Case "029"
                                    Case DSCPoll030
                                    Case DSCPoll031
                                    Case DSCPoll032
                                    Case DSCPoll033
                                End Select
                            ' These control IDs are matched but have no body. They only refresh
                            ' the heartbeat.
                            Case DSCRespond550
                            Case DSCRespond560
                            Case DSCRespond561
                            Case DSCRespond562
                            Case DSCRespond563
                            Case DSCRespond570
                                ' The first three data characters pick the target, and everything
                                ' from the fourth character on, trimmed, is the new name. Codes
                                ' 001 to 064 rename zones 1 to 64 and codes 101 to 108 rename
                                ' partitions 1 to 8. For example, "005Front Door  " calls
                                ' UpdateZoneName("Front Door", 5, ...).
                                Select Case Left$(DSCMsg, 3)
                                    Case DSCPoll001
                                        ' The number passed is written as a literal in each call.
                                        ' Where a case label is a DSCPoll constant, the number
                                        ' written still comes from the call, not from the
                                        ' constant's value.
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 1, ICUL(0).ID)
                                    Case DSCPoll002
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 2, ICUL(0).ID)
                                    Case "003"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 3, ICUL(0).ID)
                                    Case "004"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 4, ICUL(0).ID)
                                    Case "005"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 5, ICUL(0).ID)
                                    Case "006"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 6, ICUL(0).ID)
                                    Case "007"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 7, ICUL(0).ID)
                                    Case "008"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 8, ICUL(0).ID)
                                    Case "009"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 9, ICUL(0).ID)
                                    Case DSCPoll010
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 10, ICUL(0).ID)
                                    Case "011"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 11, ICUL(0).ID)
                                    Case "012"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 12, ICUL(0).ID)
                                    Case "013"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 13, ICUL(0).ID)
                                    Case "014"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 14, ICUL(0).ID)
                                    Case "015"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 15, ICUL(0).ID)
                                    Case "016"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 16, ICUL(0).ID)
                                    Case "017"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 17, ICUL(0).ID)
                                    Case "018"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 18, ICUL(0).ID)
                                    Case "019"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 19, ICUL(0).ID)
                                    Case DSCPoll020
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 20, ICUL(0).ID)
                                    Case "021"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 21, ICUL(0).ID)
                                    Case "022"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 22, ICUL(0).ID)
                                    Case "023"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 23, ICUL(0).ID)
                                    Case "024"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 24, ICUL(0).ID)
                                    Case "025"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 25, ICUL(0).ID)
                                    Case "026"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 26, ICUL(0).ID)
                                    Case "027"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 27, ICUL(0).ID)
                                    Case "028"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 28, ICUL(0).ID)
                                    Case "029"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 29, ICUL(0).ID)
                                    Case DSCPoll030
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 30, ICUL(0).ID)
                                    Case DSCPoll031
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 31, ICUL(0).ID)
                                    Case DSCPoll032
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 32, ICUL(0).ID)
                                    Case DSCPoll033
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 33, ICUL(0).ID)
                                    Case "034"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 34, ICUL(0).ID)
                                    Case "035"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 35, ICUL(0).ID)
                                    Case "036"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 36, ICUL(0).ID)
                                    Case "037"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 37, ICUL(0).ID)
                                    Case "038"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 38, ICUL(0).ID)
                                    Case "039"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 39, ICUL(0).ID)
                                    Case DSCPoll040
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 40, ICUL(0).ID)
                                    Case "041"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 41, ICUL(0).ID)
                                    Case "042"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 42, ICUL(0).ID)
                                    Case "043"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 43, ICUL(0).ID)
                                    Case "044"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 44, ICUL(0).ID)
                                    Case "045"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 45, ICUL(0).ID)
                                    Case "046"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 46, ICUL(0).ID)
                                    Case "047"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 47, ICUL(0).ID)
                                    Case "048"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 48, ICUL(0).ID)
                                    Case "049"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 49, ICUL(0).ID)
                                    Case "050"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 50, ICUL(0).ID)
                                    Case "051"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 51, ICUL(0).ID)
                                    Case "052"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 52, ICUL(0).ID)
                                    Case "053"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 53, ICUL(0).ID)
                                    Case "054"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 54, ICUL(0).ID)
                                    Case DSCPoll055
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 55, ICUL(0).ID)
                                    Case DSCPoll056
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 56, ICUL(0).ID)
                                    Case DSCPoll057
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 57, ICUL(0).ID)
                                    Case DSCPoll058
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 58, ICUL(0).ID)
                                    Case "059"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 59, ICUL(0).ID)
                                    Case DSCPoll060
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 60, ICUL(0).ID)
                                    Case "061"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 61, ICUL(0).ID)
                                    Case "062"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 62, ICUL(0).ID)
                                    Case "063"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 63, ICUL(0).ID)
                                    Case "064"
                                        UpdateZoneName(Trim(Mid$(DSCMsg, 4)), 64, ICUL(0).ID)
                                    ' Codes 065 to 067 are matched only so they do nothing. Any
                                    ' code outside the listed ranges also falls through untouched.
                                    Case "067"
                                        ' blank zone
                                    Case "066"
                                        ' blank zone
                                    Case "065"
                                        ' blank zone
                                    Case DSCPoll101
                                        ' Partition codes are offset by 100, so 101 names
                                        ' partition 1 and 108 names partition 8.
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 1, ICUL(0).ID)
                                    Case "102"
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 2, ICUL(0).ID)
                                    Case "103"
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 3, ICUL(0).ID)
                                    Case "104"
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 4, ICUL(0).ID)
                                    Case "105"
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 5, ICUL(0).ID)
                                    Case "106"
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 6, ICUL(0).ID)
                                    Case "107"
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 7, ICUL(0).ID)
                                    Case "108"
                                        UpdatePartitionName(Trim(Mid$(DSCMsg, 4)), 8, ICUL(0).ID)
                                End Select
                            ' Matched with no body, so only the heartbeat changes.
                            Case DSCRespond580
                            Case DSCRespond601
                                '"Zone Alarm"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                zone = CInt(Mid$(DSCMsg, 2, 3))
                                ' The zone-related calls pass 0 as the type argument, and the
                                ' partition and system calls further down pass 1. The alarm number
                                ' 100 and its text are fixed for this message.
                                InsertAlarm(100, "Zone Alarm # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, True, True, "")
                                ' The control ID itself is passed as the status code, so each
                                ' status row written here can be traced back to the message that
                                ' set it.
                                UpdateStatus(601, ICUL(0).ID, zone, 0)
                            Case DSCRespond602
                                '"Zone Alarm Restored"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                zone = CInt(Mid$(DSCMsg, 2, 3))
                                InsertAlarm(101, "Zone Alarm Restored # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(602, ICUL(0).ID, zone, 0)
                            Case DSCRespond603
                                '"Zone Tamper"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                zone = CInt(Mid$(DSCMsg, 2, 3))
                                InsertAlarm(102, "Zone Tamper # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, True, True, "")
                                UpdateStatus(603, ICUL(0).ID, zone, 0)
                            Case DSCRespond604
                                '"Zone Tamper Restored"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                zone = CInt(Mid$(DSCMsg, 2, 3))
                                InsertAlarm(103, "Zone Tamper Restored # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(604, ICUL(0).ID, zone, 0)
                            Case DSCRespond605
                                '"Zone Fault"
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                InsertAlarm(104, "Zone Fault # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(605, ICUL(0).ID, zone, 0)
                            Case DSCRespond606
                                '"Zone Fault Restored"
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                InsertAlarm(105, "Zone Fault Restored # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(606, ICUL(0).ID, zone, 0)
                            Case DSCRespond607
                                '"Zone Bypass"
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                ' Bypass and unbypass use alarm numbers 147 and 148 rather than
                                ' continuing the 100 to 107 run used by the other zone events.
                                InsertAlarm(147, "Zone Bypass # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(607, ICUL(0).ID, zone, 0)
                            Case DSCRespond608
                                '"Zone Unbypass"
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                InsertAlarm(148, "Zone Unbypass # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(608, ICUL(0).ID, zone, 0)
                            Case DSCRespond609
                                '"Zone Open"
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                InsertAlarm(106, "Zone Open # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(609, ICUL(0).ID, zone, 0)
                            Case DSCRespond610
                                '"Zone Open Restored"
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                InsertAlarm(107, "Zone Open Restored # " & zone, ICUL(0).Site_ID, ICUL(0).ID, zone, 0, False, True, "")
                                UpdateStatus(610, ICUL(0).ID, zone, 0)
                            Case DSCRespond620
                                '"Duress Alarm"
                                tmpuserid = Mid$(DSCMsg, 1, 4)
                                InsertAlarm(108, "Duress Alarm User: " & GetDSCUserDescription(tmpuserid, ICUL(0).ID), ICUL(0).Site_ID, ICUL(0).ID, 1, 3, True, False, tmpuserid)
                            Case DSCRespond621
                                '"Fire Alarm"
                                InsertAlarm(109, "Fire Key Alarm", ICUL(0).Site_ID, ICUL(0).ID, 1, 3, True, False, "")
                            Case DSCRespond622
                                '"Fire Restored"
                                InsertAlarm(110, "Fire Key Alarm Restored", ICUL(0).Site_ID, ICUL(0).ID, 1, 3, True, False, "")
                            Case DSCRespond623
                                '"Aux Alarm"
                                InsertAlarm(111, "Aux Key Alarm", ICUL(0).Site_ID, ICUL(0).ID, 1, 3, True, False, "")
                            Case DSCRespond624
                                '"Aux Restored"
                                InsertAlarm(112, "Aux Key Alarm Restored", ICUL(0).Site_ID, ICUL(0).ID, 1, 3, True, False, "")
                            Case DSCRespond625
                                ' Panic Alarm
                                InsertAlarm(113, "Panic Key Alarm", ICUL(0).Site_ID, ICUL(0).ID, 1, 3, True, False, "")
                            Case DSCRespond626
                                ' Panic Alarm Restored
                                InsertAlarm(114, "Panic Key Alarm Restored", ICUL(0).Site_ID, ICUL(0).ID, 1, 3, True, False, "")
                            ' Matched with no body, so only the heartbeat changes.
                            Case DSCRespond631
                            Case DSCRespond632
                            Case DSCRespond650
                                ' "Partition Ready"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                UpdateStatus(650, ICUL(0).ID, part, 1)
                                ' Ready also writes the disarmed status for the same partition.
                                ' The order is 650 then 655.
                                UpdateStatus(655, ICUL(0).ID, part, 1)
                            Case DSCRespond651
                                ' "Partition Not Ready"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Status only. Not-ready creates no alarm record.
                                UpdateStatus(651, ICUL(0).ID, part, 1)
                            Case DSCRespond652
                                ' "Partition Armed "
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Alarm number 117 is shared with the armed-by-user, special and
                                ' partial arm messages below. Only the text differs.
                                InsertAlarm(117, "Partition Armed # " & part, ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, True, "")
                                UpdateStatus(652, ICUL(0).ID, part, 1)
                            Case DSCRespond653
                                ' "Partition Force Arm"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Force arm updates the status only and creates no alarm record.
                                UpdateStatus(653, ICUL(0).ID, part, 1)
                            Case DSCRespond654
                                ' "Partition In alarm"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Partition alarm writes both an alarm record and status 654 for
                                ' the partition.
                                InsertAlarm(119, "Partition In Alarm # " & part, ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, True, "")
                                UpdateStatus(654, ICUL(0).ID, part, 1)
                            Case DSCRespond655
                                ' "Partition Disarmed"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Alarm number 120 is shared with the user and special disarm
                                ' messages below.
                                InsertAlarm(120, "Partition Disarmed # " & part, ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, True, "")
                                UpdateStatus(655, ICUL(0).ID, part, 1)
                            Case DSCRespond656
                                ' "Partition Busy"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Busy, user-on and entry delay update the status only.
                                UpdateStatus(656, ICUL(0).ID, part, 1)
                            Case DSCRespond657
                                ' "Partition User On"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                UpdateStatus(657, ICUL(0).ID, part, 1)
                            Case DSCRespond658
                                ' "Partition Entry Delay"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                UpdateStatus(658, ICUL(0).ID, part, 1)
                            Case DSCRespond659
                                ' "Partition Exit Delay"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                            Case DSCRespond660
                                ' "Partition Blank"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                            Case DSCRespond670
                                ' "Failed To Arm"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                UpdateStatus(670, ICUL(0).ID, part, 1)
                            Case DSCRespond671
                                ' "Partition Armed Special"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Special arm and special alarm write status only.
                                UpdateStatus(671, ICUL(0).ID, part, 1)
                            Case DSCRespond672
                                ' "Partition In alarm - Special"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                UpdateStatus(672, ICUL(0).ID, part, 1)
                            Case DSCRespond673
                                ' "Partition Disarmed - Special"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                            Case DSCRespond700
                                ' "User Opening Armed"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                tmpuserid = Mid$(DSCMsg, 2, 4)
                                ' The user description is looked up before the insert. A failure
                                ' in that lookup abandons the element before any record is
                                ' written.
                                InsertAlarm(117, "Partition Armed # " & part & " User: " & GetDSCUserDescription(tmpuserid, ICUL(0).ID), ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, False, tmpuserid)
                                UpdateStatus(700, ICUL(0).ID, part, 1)
                            Case DSCRespond701
                                ' "Special Opening Armed"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Same record as a plain partition arm, with no user attached,
                                ' followed by status 701.
                                InsertAlarm(117, "Partition Armed # " & part, ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, True, "")
                                UpdateStatus(701, ICUL(0).ID, part, 1)
                            Case DSCRespond702
                                ' "Partial Arm"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' Same alarm number 117, but with distinct text so partial arming
                                ' can be told apart in the record.
                                InsertAlarm(117, "Partial Partition Armed # " & part, ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, True, "")
                                UpdateStatus(702, ICUL(0).ID, part, 1)
                            Case DSCRespond750
                                ' "User Closing Disarmed" 
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                tmpuserid = Mid$(DSCMsg, 2, 4)
                                InsertAlarm(120, "Partition Disarmed # " & part & " User: " & GetDSCUserDescription(tmpuserid, ICUL(0).ID), ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, False, tmpuserid)
                                UpdateStatus(750, ICUL(0).ID, part, 1)
                            Case DSCRespond751
                                ' "Special Closing Disarmed"
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                ' tmpuserid is not read from this message, so it is left empty.
                                tmpuserid = String.Empty
                                ' The text ends with " User: " followed by an empty string.
                                InsertAlarm(120, "Partition Disarmed Special # " & part & " User: " & tmpuserid, ICUL(0).Site_ID, ICUL(0).ID, part, 1, True, False, tmpuserid)
                                UpdateStatus(751, ICUL(0).ID, part, 1)
                            Case DSCRespond800
                                ' Panel Low Battery
                                InsertAlarm(122, "Panel Battery Trouble", ICUL(0).Site_ID, ICUL(0).ID, 11, 1, True, False, "")
                                UpdateStatus(800, ICUL(0).ID, 11, 1)
                            Case DSCRespond801
                                ' Panel Low Battery restored
                                InsertAlarm(123, "Panel Battery Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 11, 1, True, False, "")
                                UpdateStatus(801, ICUL(0).ID, 11, 1)
                            Case DSCRespond802
                                ' Panel ac Loss
                                InsertAlarm(124, "Panel AC Trouble", ICUL(0).Site_ID, ICUL(0).ID, 10, 1, True, False, "")
                                UpdateStatus(802, ICUL(0).ID, 10, 1)
                            Case DSCRespond803
                                ' Panel ac Loss restored
                                InsertAlarm(125, "Panel AC Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 10, 1, True, False, "")
                                UpdateStatus(803, ICUL(0).ID, 10, 1)
                            Case DSCRespond806
                                ' Bell Failure
                                InsertAlarm(126, "System Bell Trouble", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(806, ICUL(0).ID, 9, 1)
                            Case DSCRespond807
                                ' Bell Failure Restored
                                InsertAlarm(127, "System Bell Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(807, ICUL(0).ID, 9, 1)
                            Case DSCRespond810
                                ' Tlm Line 1
                                InsertAlarm(128, "TLM Line 1 Trouble", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(810, ICUL(0).ID, 9, 1)
                            Case DSCRespond811
                                ' Tlm Line 1
                                InsertAlarm(129, "TLM Line 1 Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(811, ICUL(0).ID, 9, 1)
                            Case DSCRespond812
                                ' Tlm Line 2
                                InsertAlarm(130, "TLM Line 2 Trouble", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(812, ICUL(0).ID, 9, 1)
                            Case DSCRespond813
                                ' Tlm Line 2
                                InsertAlarm(131, "TLM Line 2 Trouble Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(813, ICUL(0).ID, 9, 1)
                            Case DSCRespond814
                                ' FTC Trouble
                                InsertAlarm(132, "FTC Trouble", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                            ' Matched with no body.
                            Case DSCRespond816
                            Case DSCRespond821
                                ' Device Low Battery
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                InsertAlarm(133, "General Device Low Battery", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(821, ICUL(0).ID, 9, 1)
                            Case DSCRespond822
                                ' Device Low Battery Restored
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                                InsertAlarm(134, "General Device Low Battery Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(822, ICUL(0).ID, 9, 1)
                            Case DSCRespond825
                                ' These four cases only parse the three-digit zone. Nothing is
                                ' recorded beyond the heartbeat.
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                            Case DSCRespond826
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                            Case DSCRespond827
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                            Case DSCRespond828
                                zone = CInt(Mid$(DSCMsg, 1, 3))
                            Case DSCRespond829
                                ' System_Tamper
                                InsertAlarm(139, "General System Tamper", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(829, ICUL(0).ID, 9, 1)
                            Case DSCRespond830
                                ' System_Tamper Restored
                                InsertAlarm(140, "General System Tamper Restored", ICUL(0).Site_ID, ICUL(0).ID, 9, 1, True, False, "")
                                UpdateStatus(830, ICUL(0).ID, 9, 1)
                            ' Matched with no body.
                            Case DSCRespond831
                            Case DSCRespond832
                            Case DSCRespond840
                                ' Trouble Status
                                part = CInt(Mid$(DSCMsg, 1, 1))
                            Case DSCRespond841
                                ' Trouble Status Restored
                                part = CInt(Mid$(DSCMsg, 1, 1))
                            Case DSCRespond842
                                ' Fire Trouble Alarm
                                InsertAlarm(145, "Fire Trouble Alarm", ICUL(0).Site_ID, ICUL(0).ID, 12, 1, True, False, "")
                                UpdateStatus(842, ICUL(0).ID, 12, 1)
                            Case DSCRespond843
                                ' Fire Trouble Alarm Restored
                                InsertAlarm(146, "Fire Trouble Alarm Restored", ICUL(0).Site_ID, ICUL(0).ID, 12, 1, True, False, "")
                                UpdateStatus(843, ICUL(0).ID, 12, 1)
                            ' For example, with partition digit 1 and no stored row, the sent text
                            ' is DSCPoll200 followed by "1", "1234" and "00". A stored PIN of "12"
                            ' is padded to "0012". A PIN longer than four characters is sent
                            ' unchanged, because PadLeft never shortens.
                            Case DSCRespond900
                                ' The reply is DSCPoll200, then the partition digit from this
                                ' message, then the panel's master code (user 40's PIN, which its
                                ' packages carry), padded to four digits and followed by "00" as
                                ' the packages send it, sent back through CommPrint. A panel with
                                ' no stored master PIN keeps the default 1234.
                                part = CInt(Mid$(DSCMsg, 1, 1))
                                Dim MasterPIN As String = "1234"
                                Using connection As DbConnection = DAL.Common.GetNewConnection()
                                    ' The panel ID is bound as a parameter, not concatenated into
                                    ' the SQL. Only rows not marked deleted are considered.
                                    Using command As DbCommand = DAL.Common.GetNewCommand("SELECT PIN FROM IntrusionUser WHERE Panel_ID = @Panel_ID AND Number = 40 AND Deleted = 0 ", connection)
                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
                                        connection.Open()
                                        ' ExecuteScalar returns the first column of the first row,
                                        ' or Nothing when no row matches. Both that and a database
                                        ' null leave the default PIN in place.
                                        Dim StoredPIN As Object = command.ExecuteScalar()
                                        If StoredPIN IsNot Nothing AndAlso Not IsDBNull(StoredPIN) AndAlso StoredPIN.ToString() <> "" Then MasterPIN = StoredPIN.ToString()
                                    End Using
                                End Using
                                ' A query failure throws before this line, so no reply is sent and
                                ' the error is logged by the per-element handler.
                                CommPrint(DSCPoll200 & part & MasterPIN.PadLeft(4, "0"c) & "00")
                            Case DSCRespond901
                                ' The heartbeat was already set before dispatch, so this only
                                ' refreshes it again.
                                Heartbeat = DateTime.UtcNow
                            ' Matched with no body.
                            Case DSCRespond902
                            Case DSCRespond903
                                ' Both nested selects have empty cases, so the first two data
                                ' characters are examined but nothing is done with them.
                                Select Case Mid$(DSCMsg, 1, 1)
                                    Case "1"
                                    Case "2"
                                    Case "3"
                                    Case "4"
                                    Case "5"
                                    Case "6"
                                    Case "7"
                                    Case "8"
                                    Case "9"
                                End Select
                                Select Case Mid$(DSCMsg, 2, 1)
                                    Case "0"
                                    Case "1"
                                    Case "2"
                                End Select
                            ' Matched with no body.
                            Case DSCRespond904
                            Case DSCRespond905
                            Case DSCRespond906
                            Case DSCRespond907
                            Case DSCRespond908
                                ' Panel Firmware version
                                Dim firmwareversion As String
                                ' The first four data characters become "major.minor". For
                                ' example, "0142" is stored as "01.42". A shorter field yields a
                                ' shorter string, because Mid$ does not throw past the end.
                                firmwareversion = Mid$(DSCMsg, 1, 2) & "." & Mid$(DSCMsg, 3, 2)
                                Dim tmpleng As Integer = 50
                                firmwareversion = CStr(Padblank(tmpleng, firmwareversion))
                                ' Each Using block disposes the command and connection even when
                                ' the update throws. The exception then reaches the per-element
                                ' handler.
                                Using connection As DbConnection = DAL.Common.GetNewConnection()
                                    Using command As DbCommand = DAL.Common.GetNewCommand("UPDATE Panel SET FirmwareVersion = @FirmwareVersion WHERE ID = @Panel_ID ", connection)
                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@FirmwareVersion", DbDataType.NVarChar, 10, firmwareversion))
                                        ' Only the panel row whose ID matches ICUL(0).ID is
                                        ' updated.
                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
                                        connection.Open()
                                        command.ExecuteNonQuery()
                                        connection.Close()
                                    End Using
                                End Using
                        End Select

                    End If
                End If
                Catch ex As Exception
                    ' Only the exception message is logged, not the offending element. After
                    ' logging, the loop continues with the next element.
                    EventLog1.WriteEntry("DSC message could not be processed: " & ex.Message, EventLogEntryType.Error)
                End Try
            Next Pos_Data
        Catch ex As Exception

        End Try

    End Sub

End Class
