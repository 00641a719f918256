' Takes the next queued server package for one panel from the database, sends the matching command
' string to the panel through CommPrint, and writes the outcome back to the package row.
' ProcessPackageDSC reads the panel from ICUL(0) and uses the shared command and adapter fields,
' the Socket, and the DSCResponse field that GetDSCResponse fills after each send. Most actions
' follow the same order: send, sleep LongSleep, read the reply, and succeed only if the reply
' equals the prefix that was sent. Actions 225 to 227 instead enter a key sequence one keystroke
' at a time after a handshake. Every package ends with status 10 on success or 20 on failure, and
' a failure is also logged.
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports Chilkat
Imports System.ServiceProcess

Imports AuroraIntrusionComms.DAL

Partial Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

#Region " Fields "
#End Region

#Region "Process Package"

    ''' <summary>
    ''' Handles at most one package per call, because the query selects Top 1, so the loop below
    ''' runs zero or one time. The panel is the first entry of ICUL, and the choice of action comes
    ''' from the row's RequestedAction. Each send is followed by a fixed sleep before the reply is
    ''' read, so the whole call blocks the calling thread. With the per-key sleeps in actions 225 to
    ''' 227, this can last a long time.
    ''' </summary>
    Public Sub ProcessPackageDSC()
        '================================================================================
        '   Check the server package table for any jobs that needs to be done.
        '================================================================================

        Dim ID As Guid
        Dim RequestedAction As Long
        Dim Site_ID As Guid
        Dim Panel_ID As Guid
        Dim Package As String
        Dim Memory As String
        Dim MemoryLocation As Long
        Dim MemoryBank As Long
        ' State and Pin are fixed here and never change. They are appended to the DSCPoll058 and
        ' DSCPoll056 commands exactly as they stand.
        Dim State As String = "1"
        Dim blnVirtialKeypad As Boolean
        Dim Pin As String = "0"

        ' READPAST skips package rows locked by another reader instead of waiting on them. The
        ' joined tables are read with NOLOCK. A package qualifies only when its site's polling is
        ' not suspended, the device status is 0, and the package status is 1 or 30. Packages are
        ' taken by the lowest Priority value first, then the oldest DateCreated.
        command = DAL.Common.GetNewCommand("SELECT Top 1 ServerPackage.* FROM ServerPackage WITH (READPAST) INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Site.PollingSuspended = 0 AND (ServerPackage.Status = 1 OR ServerPackage.Status = 30) AND ServerPackage.Panel_ID = @Panel_ID AND DeviceStatus.Status = 0 ORDER BY ServerPackage.[Priority], ServerPackage.DateCreated ", DAL.Common.GetNewConnection)

        ' The panel id comes from ICUL(0), so the caller must have loaded that entry before
        ' calling this method.
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
        adapter.SelectCommand = command

        '====================================
        'Get ServerPackage Data Table
        '====================================
        Dim ServerPackageDT As New DataTable
        ' The adapter and command are shared fields that are reassigned here. Action 227 reassigns
        ' them again further down.
        adapter.Fill(ServerPackageDT)

        '====================================
        'Process each package in data table
        '====================================
        For Each rw As DataRow In ServerPackageDT.Rows

            ID = rw.Item("ID")
            RequestedAction = rw.Item("RequestedAction")
            Site_ID = rw.Item("Site_ID")
            ' Panel_ID falls back to Guid.Empty when the row has none. Any later lookup by panel
            ' id then finds no rows.
            Panel_ID = Guid.Empty
            If Not IsDBNull(rw.Item("Panel_ID")) Then
                Panel_ID = rw.Item("Panel_ID")
            End If
            Package = ""
            If Not IsDBNull(rw.Item("Package")) Then
                Package = rw.Item("Package")
            End If

            ' A null MemoryLocation becomes 0, because Nothing assigned to a Long is 0.
            MemoryLocation = If(IsDBNull(rw.Item("MemoryLocation")), Nothing, rw.Item("MemoryLocation"))
            MemoryBank = If(IsDBNull(rw.Item("MemoryBank")), 0, rw.Item("MemoryBank"))
            ' MemoryAmount is held as a string so that it can be left-padded by length below.
            Memory = If(IsDBNull(rw.Item("MemoryAmount")), 0, rw.Item("MemoryAmount"))

            ' Pads the amount to four characters. For example, "12" becomes "0012" and "123"
            ' becomes "0123". A four-character value is left unchanged, and longer values are not
            ' trimmed.
            Select Case Len(Memory)
                Case 1
                    Memory = DSCPoll000 & Memory
                Case 2
                    Memory = "00" & Memory
                Case 3
                    Memory = "0" & Memory
                Case 4

            End Select
            ' Two zeros are appended after padding, so "12" ends as "001200". Actions 225 to 227
            ' key in only the first four characters, so they never send these zeros. Action 224
            ' sends the whole string.
            Memory = Memory & "00"

            ' A panel of type 9 is treated as a virtual keypad. In that case Memory is cleared,
            ' and action 203 sends a different command.
            If ICUL(0).Type = 9 Then
                blnVirtialKeypad = True
                Memory = Nothing
            Else
                blnVirtialKeypad = False
            End If


            Dim success As Boolean = False
            ' The reply field is cleared before each package, so a reply left over from an earlier
            ' package cannot match the comparisons below.
            DSCResponse = ""
            Select Case RequestedAction
                ' These actions send nothing and leave success False, so they reach the failure
                ' branch and are set to status 20.
                Case 213, 214, 215, 216, 217, 218, 220, 221, 222, 223

                ' Actions 228 and 229 succeed as soon as the command is written. No reply is read
                ' for them. The location is formatted using DSCPoll000 as the format pattern.
                Case 228
                    CommPrint(DSCPoll100 & Format(MemoryLocation, DSCPoll000))
                    success = True

                Case 229
                    CommPrint(DSCPoll101 & Format(MemoryLocation, DSCPoll000))
                    success = True

                ' Actions 200 to 202 append the location as a plain number without padding, for
                ' example "7" rather than a padded form.
                Case 200
                    CommPrint(DSCPoll030 & MemoryLocation)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll030 Then
                        success = True
                    End If

                Case 201
                    CommPrint(DSCPoll031 & MemoryLocation)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll031 Then
                        success = True
                    End If

                Case 202
                    CommPrint(DSCPoll032 & MemoryLocation)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll032 Then
                        success = True
                    End If

                Case 203
                    ' On a virtual keypad, action 203 sends the same command as action 200, with
                    ' no memory amount. Otherwise it sends DSCPoll033 followed by the location and
                    ' the padded amount.
                    If blnVirtialKeypad Then
                        CommPrint(DSCPoll030 & MemoryLocation)
                        Thread.Sleep(LongSleep)
                        GetDSCResponse()
                        If DSCResponse = DSCPoll030 Then
                            success = True
                        End If
                    Else
                        CommPrint(DSCPoll033 & MemoryLocation & Memory)
                        Thread.Sleep(LongSleep)
                        GetDSCResponse()
                        If DSCResponse = DSCPoll033 Then
                            success = True
                        End If
                    End If

                Case 204
                    CommPrint(DSCPoll040 & MemoryLocation & Memory)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll040 Then
                        success = True
                    End If

                Case 205
                    CommPrint(DSCPoll001)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll001 Then
                        success = True
                    End If

                Case 206
                    ' Actions 206 and 219 send the same string. They are kept as separate cases
                    ' only because their action numbers differ.
                    CommPrint(DSCPoll058 & State)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll058 Then
                        success = True
                    End If

                Case 207
                    CommPrint(DSCPoll058 & Pin)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll058 Then
                        success = True
                    End If

                Case 208
                    CommPrint(DSCPoll002)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll002 Then
                        success = True
                    End If

                Case DSC_SETDATETIME
                    Dim zoneId As String
                    Using conn = DAL.Common.GetNewConnection
                        Using cmd = DAL.Common.GetNewCommand("SELECT RegionalTimeZone FROM Panel WHERE ID = @ID ", conn)
                            ' The time zone is looked up for the row's Panel_ID. If the panel has
                            ' no row, nothing is sent, but the reply is still read and compared
                            ' below.
                            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            conn.Open()
                            Using sdr = cmd.ExecuteReader()
                                If sdr.HasRows() Then
                                    sdr.Read()
                                    zoneId = sdr.Item("RegionalTimeZone")
                                    ' The name suggests UTC, but this value starts as this
                                    ' machine's local time.
                                    Dim utcRightNow As DateTime = DateAndTime.Now
                                    If zoneId <> TimeZoneInfo.Local.Id Then
                                        Dim systemzone As TimeZoneInfo = Nothing
                                        Try
                                            systemzone = TimeZoneInfo.FindSystemTimeZoneById(zoneId)
                                        Catch ex As TimeZoneNotFoundException
                                        Catch ex As InvalidTimeZoneException
                                        End Try
                                        If systemzone IsNot Nothing Then utcRightNow = TimeZoneInfo.ConvertTime(DateAndTime.Now, systemzone)
                                        ' The clock is sent as ten digits: hours, minutes, month,
                                        ' day and two-digit year. It starts as this machine's
                                        ' local time and is converted only when the panel's zone
                                        ' id differs. An id that is not installed leaves the
                                        ' local time unconverted.
                                        CommPrint(DSCPoll010 & Format(utcRightNow, "HHmmMMddyy"))
                                    Else
                                        CommPrint(DSCPoll010 & Format(utcRightNow, "HHmmMMddyy"))
                                    End If
                                End If
                            End Using
                            ' The connection is closed explicitly here, and it is also disposed by
                            ' the enclosing Using block.
                            conn.Close()
                        End Using
                    End Using
                    ' Success depends only on whether the reply equals DSCPoll010. It does not
                    ' depend on whether a clock string was actually sent.
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll010 Then
                        success = True
                    End If

                Case 210
                    CommPrint(DSCPoll056 & State)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll056 Then
                        success = True
                    End If

                Case 211
                    CommPrint(DSCPoll056 & Pin)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll056 Then
                        success = True
                    End If

                Case 212
                    CommPrint(DSCPoll000)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll000 Then
                        success = True
                    End If

                Case 219
                    CommPrint(DSCPoll058 & State)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll058 Then
                        success = True
                    End If

                Case 225
                    ' Send DSCPoll058 and wait for the panel response to make sure it is ready to process the package.
                    Thread.Sleep(1000)
                    ' The socket's received count is zeroed before the handshake, after a
                    ' one-second pause, so that the exchange starts from a known count.
                    Socket.ReceivedCount = 0
                    CommPrint(DSCPoll058 & State)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll058 Then
                        ' Each keystroke is sent as two strings, DSCPoll070 followed by the key
                        ' and then the literal "070^", with a LongSleep after each pair. The
                        ' sequence starts with "*" and "5", then the four characters of the padded
                        ' Memory.
                        CommPrint("070" & "*")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & "5")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)


                        ' Mid and Left take one character at a time. For "001200", the keys are
                        ' "0", "0", "1" and "2", and the trailing "00" is never keyed in.
                        CommPrint(DSCPoll070 & Left(Memory, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 2, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 3, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 4, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)

                        Using conn = DAL.Common.GetNewConnection

                            ' Only an active user with this number is read. If no row matches, the
                            ' user number and PIN are skipped, and the sequence still ends with
                            ' "#" below.
                            Using cmd = DAL.Common.GetNewCommand("SELECT PIN FROM IntrusionUser WITH (NOLOCK) WHERE Panel_ID = @ID AND Number = @Number AND IsActive = 1  ", conn)
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, MemoryLocation))
                                conn.Open()
                                Using sdr = cmd.ExecuteReader()
                                    If sdr.HasRows() Then
                                        sdr.Read()
                                        ' The user number is always keyed in as two digits.
                                        ' Location 7 sends "0" then "7", and location 23 sends "2"
                                        ' then "3". A location of 100 or more sends only its first
                                        ' two digits.
                                        If MemoryLocation < 10 Then
                                            CommPrint(DSCPoll070 & "0")
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)
                                            CommPrint(DSCPoll070 & Left(MemoryLocation, 1))
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)
                                        Else
                                            CommPrint(DSCPoll070 & Left(MemoryLocation, 1))
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)
                                            CommPrint(DSCPoll070 & Mid(MemoryLocation, 2, 1))
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)
                                        End If

                                        ' A stored PIN of "-1" sends no PIN digits. Any other PIN
                                        ' has its first four characters sent one at a time without
                                        ' padding, so a shorter PIN sends fewer keys.
                                        If sdr.Item("PIN") <> "-1" Then
                                            CommPrint(DSCPoll070 & Left(sdr.Item("PIN"), 1))
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)

                                            CommPrint(DSCPoll070 & Mid(sdr.Item("PIN"), 2, 1))
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)

                                            CommPrint(DSCPoll070 & Mid(sdr.Item("PIN"), 3, 1))
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)

                                            CommPrint(DSCPoll070 & Mid(sdr.Item("PIN"), 4, 1))
                                            CommPrint("070" & "^")
                                            Thread.Sleep(LongSleep)
                                        End If
                                    End If
                                End Using
                                conn.Close()
                            End Using
                        End Using

                        ' "#" closes the sequence. The reply is read but not compared, so action
                        ' 225 counts as a success whenever the handshake reply matched.
                        CommPrint("070" & "#")
                        CommPrint("070" & "^")

                        Thread.Sleep(LongSleep)
                        GetDSCResponse()

                        ' Success is only set inside this block. If the handshake reply does not
                        ' match, no keys are sent and the package is marked 20.
                        success = True
                    End If

                ' Action 226 keys in the same prefix and user number as action 225 but sends no
                ' database value. It ends with "*" then "#". As with 225, success depends only on
                ' the handshake reply.
                Case 226
                    Thread.Sleep(1000)
                    Socket.ReceivedCount = 0
                    CommPrint(DSCPoll058 & State)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll058 Then
                        CommPrint("070" & "*")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & "5")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)


                        CommPrint(DSCPoll070 & Left(Memory, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 2, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 3, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 4, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)

                        If MemoryLocation < 10 Then
                            CommPrint(DSCPoll070 & "0")
                            CommPrint("070" & "^")
                            Thread.Sleep(LongSleep)
                            CommPrint(DSCPoll070 & Left(MemoryLocation, 1))
                            CommPrint("070" & "^")
                            Thread.Sleep(LongSleep)
                        Else
                            CommPrint(DSCPoll070 & Left(MemoryLocation, 1))
                            CommPrint("070" & "^")
                            Thread.Sleep(LongSleep)
                            CommPrint(DSCPoll070 & Mid(MemoryLocation, 2, 1))
                            CommPrint("070" & "^")
                            Thread.Sleep(LongSleep)
                        End If

                        ' The "*" here is sent in place of PIN digits, in the same position where
                        ' action 227 sends "*" for a user without a usable PIN.
                        CommPrint("070" & "*")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint("070" & "#")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        GetDSCResponse()

                        success = True
                    End If

                Case 227
                    ' Send DSCPoll058 and wait for the panel response to make sure it is ready to process the package.
                    UpdateServerPackageStatus(ID, 30)
                    Thread.Sleep(1000)
                    Socket.ReceivedCount = 0
                    CommPrint(DSCPoll058 & State)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll058 Then
                        ' Success is set as soon as the handshake matches, before any user is
                        ' sent. No reply is checked after the upload.
                        success = True
                        Thread.Sleep(500)
                        CommPrint("070" & "*")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & "5")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)


                        CommPrint(DSCPoll070 & Left(Memory, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 2, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 3, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        CommPrint(DSCPoll070 & Mid(Memory, 4, 1))
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                        Thread.Sleep(500)

                        ' Every user of the panel is loaded, in Number order and including
                        ' inactive users. This replaces the shared command and adapter that were
                        ' set at the start of the method.
                        command = DAL.Common.GetNewCommand("SELECT PIN, Number, IsActive FROM IntrusionUser WITH (NOLOCK) WHERE Panel_ID =  @ID ORDER BY Number ", DAL.Common.GetNewConnection)
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        adapter.SelectCommand = command
                        Dim dtListToSet As New DataTable
                        adapter.Fill(dtListToSet)
                        Thread.Sleep(500)

                        For Each userRow As DataRow In dtListToSet.Rows
                            ' User numbers 35 to 40 are skipped entirely. No keys are sent for
                            ' them and there is no per-user pause.
                            If Not userRow.Item("Number") = 35 And Not userRow.Item("Number") = 36 And Not userRow.Item("Number") = 37 And _
                                         Not userRow.Item("Number") = 38 And Not userRow.Item("Number") = 39 And Not userRow.Item("Number") = 40 Then
                                ' The two-digit rule matches actions 225 and 226 for numbers 10
                                ' and above. For numbers below 10, the first string sent differs
                                ' from those cases.
                                If userRow.Item("Number") < 10 Then
                                    CommPrint("0" & "700")
                                    CommPrint("070" & "^")
                                    Thread.Sleep(LongSleep)
                                    CommPrint(DSCPoll070 & Left(userRow.Item("Number"), 1))
                                    CommPrint("070" & "^")
                                    Thread.Sleep(LongSleep)
                                Else
                                    CommPrint(DSCPoll070 & Left(userRow.Item("Number"), 1))
                                    CommPrint("070" & "^")
                                    Thread.Sleep(LongSleep)
                                    CommPrint(DSCPoll070 & Mid(userRow.Item("Number"), 2, 1))
                                    CommPrint("070" & "^")
                                    Thread.Sleep(LongSleep)
                                End If
                                Thread.Sleep(500)
                                ' A null PIN sends nothing for this user after the number. A "-1"
                                ' PIN or an inactive user sends "*" instead.
                                If Not IsDBNull(userRow.Item("PIN")) Then
                                    ' The PIN is formatted with the "0000" pattern before its four
                                    ' characters are taken one at a time.
                                    If userRow.Item("PIN") <> "-1" And userRow.Item("IsActive") = True Then
                                        CommPrint(DSCPoll070 & Left(Format(userRow.Item("PIN"), "0000"), 1))
                                        CommPrint("070" & "^")
                                        Thread.Sleep(LongSleep)
                                        CommPrint(DSCPoll070 & Mid(Format(userRow.Item("PIN"), "0000"), 2, 1))
                                        CommPrint("070" & "^")
                                        Thread.Sleep(LongSleep)
                                        CommPrint(DSCPoll070 & Mid(Format(userRow.Item("PIN"), "0000"), 3, 1))
                                        CommPrint("070" & "^")
                                        Thread.Sleep(LongSleep)
                                        CommPrint(DSCPoll070 & Mid(Format(userRow.Item("PIN"), "0000"), 4, 1))
                                        CommPrint("070" & "^")
                                        Thread.Sleep(LongSleep)
                                        Thread.Sleep(500)
                                    Else
                                        ' The literal strings here are the same as "070" & "*" and
                                        ' "070" & "^" used elsewhere.
                                        CommPrint("070*")
                                        CommPrint("070^")
                                        Thread.Sleep(LongSleep)
                                        Thread.Sleep(500)
                                    End If
                                End If
                                Thread.Sleep(1000)
                            End If
                            ' Heartbeat is refreshed for every row, including skipped numbers, so
                            ' a long upload keeps updating it.
                            Heartbeat = DateTime.UtcNow
                        Next
                        ' The upload ends with "#" after the last user, and no reply is read.
                        CommPrint("070" & "#")
                        CommPrint("070" & "^")
                        Thread.Sleep(LongSleep)
                    Else
                        ' A failed handshake only writes to the event log here. Because success
                        ' stays False, the package is then marked 20 and logged again below.
                        EventLog1.WriteEntry("Upload All Users: Failed to turn on Virtual Keypad", EventLogEntryType.Error)
                    End If

                Case 224
                    ' Action 224 sends the whole six-character Memory, including the two appended
                    ' zeros.
                    CommPrint(DSCPoll200 & Memory)
                    Thread.Sleep(LongSleep)
                    GetDSCResponse()
                    If DSCResponse = DSCPoll200 Then
                        success = True
                    End If

                ' Any action number not listed above sends nothing and fails.
                Case Else
                    success = False

            End Select

            '====================================
            ' Update Server Package Status
            '====================================
            If success Then
                ' Status 10 is written only when the case set success. The code does not check
                ' whether the panel actually applied the change.
                UpdateServerPackageStatus(ID, 10)
            Else
                ' Failure sets status 20 and writes a system log entry that includes the site, the
                ' panel name and the action number. No retry is made here, because status 20 is
                ' not selected by the query.
                UpdateServerPackageStatus(ID, 20)
                WriteSystemLog(Site_ID.ToString(), Valvivio.Enums.SystemTransactionType.Error, "Error Processing Package: " & Environment.NewLine & _
                                    "Panel Name: " & ICUL(0).Name & Environment.NewLine & _
                                    "Action: " & RequestedAction)
            End If
        Next
    End Sub
#End Region

End Class
