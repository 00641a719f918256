' Builds command packages for access control panels and delivers them in one of two ways. Card
' status, password, option flags, anti-passback timer and comms settings are queued through
' CreatePackage against a panel and site. Card count, lock, unlock, elevator floor and LD toggle
' commands are sent directly with Senddata, with up to three tries, and then read back through
' CheckAck or ReceiveDataPkg and VerifyData. SetUploadACUPassword reads the Panel and Site tables
' and queues its packages in a fixed order; an early exit or an error stops the later ones.
' IsAmazon is the only shared state, and it selects how the comms addresses are encoded.
Imports System.Data.Common
Imports GalriVex.DAL
Imports System.Net

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' When True, and either comms address does not parse as an IP address, SetUploadACUPassword
    ''' sends the 200-character address form instead of the 32-character one.
    ''' </summary>
    Public IsAmazon As Boolean


    Public Const SETPANEL_Version As Integer = 100



    ''' <summary>
    ''' Queues one changed-card record, the card id plus its status text, for the given panel and
    ''' site.
    ''' </summary>
    Public Sub SetCardUploadStatus(ByRef thisstatus As String, _
                                    ByRef thiscardid As String, _
                                    ByRef Site_ID As Guid, _
                                    ByRef Panel_ID As Guid)

        Dim ignore As String = Nothing

        ' Any error from CreatePackage is swallowed, and the caller is not told.
        On Error GoTo jmpout

        CreatePackage(SETPANEL_UPLOADCHANGEDCARDS, thiscardid, 0, 0, ignore, thisstatus, Panel_ID, Site_ID)

jmpout:

    End Sub



    ''' <summary>
    ''' Sends the card count trigger, then receives and verifies the reply; on return succup holds
    ''' the send result.
    ''' </summary>
    Public Sub TriggerCardCount(ByRef tmpserialnumber As String, _
                            ByRef tmpacupass As String, _
                            ByRef succup As Integer)

        CancelPackage()
        Dim tmpsvrpackage As String = GsAssembleDataPackage(TRIGGER_CARDCOUNT, tmpserialnumber, tmpacupass)
        Dim tmpsentack As Integer, y As Integer, tmpsvrpackagerecv As Long

        succup = 0
        ' The three passes only call Senddata again while succup is still 0, so the first nonzero
        ' result ends the retries.
        For y = 0 To 2
            If succup = 0 Then
                Senddata(tmpsvrpackage, succup)
            End If
        Next
        tmpsvrpackage = ""
        ' A send result of -3 skips the receive and verify steps.
        If succup = -3 Then GoTo jmpoutquit
        ' The ack variable starts at 0 here, so its value comes only from ReceiveDataPkg.
        ReceiveDataPkg(tmpserialnumber, tmpsvrpackagerecv, tmpsentack, False)
        If tmpsentack = -3 Then
            tmpsvrpackage = ""
            GoTo jmpoutquit
        End If
        tmpsentack = 0
        VerifyData(tmpserialnumber, tmpsvrpackagerecv, 0, tmpsentack)

jmpoutquit:
        ' The integer ack counts as True when nonzero, so the pending package is cancelled when
        ' the serial is empty or when verification leaves any nonzero ack.
        If Len(tmpserialnumber) = 0 Or tmpsentack Then
            CancelPackage()
        End If
    End Sub
    ''' <summary>
    ''' Sends floor command 154 and returns CheckAck's result; the tmpsvrpackage argument is
    ''' overwritten, so the caller's value is not used.
    ''' </summary>
    Public Function ElevatorFloorControl(tmpsvrpackageserial As String, tmpsvrpackage As String, _
                                         tmpsvrpackagememamount As Long, _
                                        tmpSecureFloor As Boolean) As Integer
        tmpsvrpackage = gsAssembleDataPackageElvFloorControl(154, tmpsvrpackageserial, tmpsvrpackagememamount, tmpSecureFloor)
        Dim tmpsentack As Integer, ctr As Integer, timeout As Single
        ctr = 0
        ' The loop runs at least once and stops after three sends or at the first nonzero send
        ' result.
        While ctr < 3 And tmpsentack = 0
            Senddata(tmpsvrpackage, tmpsentack)
            ctr = ctr + 1
        End While
        ' Busy-waits up to about five seconds for commloc() to become nonzero. Timer counts
        ' seconds since midnight, so the inner check catches the count wrapping: if the start time
        ' is more than five seconds ahead of the current time, it is moved to three seconds before
        ' now, which leaves about two more seconds of waiting.
        timeout = CSng(Timer)
        While ((Timer <= timeout + 5) And (commloc() = 0))
            If (timeout > (Timer + 5)) Then timeout = CSng(Timer - 3)
        End While

        ' After the send loop ctr is between 1 and 3, so CheckAck is read even when every send
        ' returned 0.
        Select Case ctr
            Case 0
                ElevatorFloorControl = 0
                Exit Function
            Case Else
                ElevatorFloorControl = CheckAck()
                Exit Function
        End Select

    End Function
    ''' <summary>
    ''' Puts the unit online. Succ ends as TOGGLE_TZON, -1 when the ack equals MemoryViewer, or 0 on
    ''' failure.
    ''' </summary>
    Public Sub UnlockUnit(ByRef SNum As String, ByRef Password As String, ByRef Succ As Integer)

        ' IsCYVORIA selects which go-online command code is used; the password is sent with it.
        Dim DataPkg As String = GsAssembleDataPackage(If(IsCYVORIA = True, CYVORIA_GO_ONLINE, GO_ONLINE), SNum, Password)

        Succ = 0

        For i As Integer = 0 To 2
            If Succ = 0 Then
                CancelPackage()
                Senddata(DataPkg, Succ)
                If Succ Then
                    Succ = CheckAck()
                    ' An ack of -3 aborts every remaining try and reports 0.
                    If Succ = -3 Then
                        Succ = 0
                        Exit Sub
                    End If

                    If Succ = TOGGLE_TZON Then
                        Succ = TOGGLE_TZON
                    Else
                        ' The Boolean comparison stores -1 on a match and 0 otherwise, so a
                        ' mismatched ack leads to another try.
                        Succ = (Succ = MemoryViewer)
                    End If

                Else
                    Succ = 0
                    Exit Sub
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Puts the unit offline with an empty password, using the same three-try pattern as
    ''' UnlockUnit. Unlike UnlockUnit, an ack of -3 stops the loop and is left in Succ.
    ''' </summary>
    Public Sub LockUnit(ByRef SNum As String, ByRef Succ As Integer)

        Dim DataPkg As String = GsAssembleDataPackage(GO_OFFLINE, SNum, "")
        Dim counter As Integer
        Succ = 0

        For counter = 0 To 2
            If Succ = 0 Then
                CancelPackage()
                Senddata(DataPkg, Succ)
                If Succ Then
                    Succ = CheckAck()
                    ' The raw -3 is returned to the caller rather than being turned into 0.
                    If Succ = -3 Then Exit For
                    Succ = (Succ = MemoryViewer)
                Else
                    Exit For
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Reads the panel's settings and queues, in order, the new password, the option flag and
    ''' bypass bytes, the anti-passback reset timer, the comms port, and the primary and backup
    ''' addresses.
    ''' </summary>
    Public Sub SetUploadACUPassword(ByRef Site_ID As Guid, ByRef Panel_ID As Guid, ACUType As Integer)
        Dim tmpByte As Byte = 0
        Dim DataB As String = Nothing
        Dim ignore As String = Nothing
        Dim MinBypassMode As String = "00111111"
        Dim ACUPassword As String = ""
        Dim byteIOCB As Byte = &B10000000
        Dim byteLD As Byte = &B1000000
        Dim byteRL As Byte = &B100000
        Dim byteEX As Byte = &B10000
        Dim byteCL As Byte = &B1000

        ' An error at any step skips every later package, while the packages already created stay
        ' queued.
        On Error GoTo jmpout

        'Update the panel with the password stored in the DB
        Using dbPanelCon As DbConnection = Common.GetNewConnection
        Using dbCon1 As DbCommand = Common.GetNewCommand("SELECT * FROM Panel WITH (NOLOCK) WHERE ID = @Panel_ID ", _
                                dbPanelCon)

            dbCon1.Parameters.Add(Common.CreateParameterWithValue( _
                                        "@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

            dbCon1.Connection.Open()

            Using dbReader As DbDataReader = dbCon1.ExecuteReader()

                If dbReader.HasRows Then
                    While dbReader.Read()
                        If Not IsDBNull(dbReader.Item("Password")) Then ACUPassword = dbReader.Item("Password")
                        ' An empty or blank password ends the method before any package is built.
                        If Trim(ACUPassword) = "" Then Exit Sub


                        ignore = ""
                        DataB = Nothing
                        ' The password is CR-terminated and padded to 7 characters, and the
                        ' trailing Chr(3) makes the 8 characters declared in the call.
                        DataB = PadN(RTrim(ACUPassword) & Chr(13), 7) & Chr(3)
                        CreatePackage(SETPANEL_NEWPASSWORD, 1288, 0, 8, ignore, DataB, Panel_ID, Site_ID)

                        'ok! here we go baby! WE HAVE ACCESS CONTROL UNIT TYPE UPDATE PACKAGE CALL!!
                        Select Case ACUType
                            ' For types 3, 10 and 12 only the password package is sent; the flag,
                            ' timer and comms packages are all skipped.
                            Case 3, 10, 12
                                'AA panels don't support RTE flags so leave as is for them
                                'AM panels don't support AUTO dial backup so leave as is
                                Exit Sub
                            Case Else

                                MinBypassMode = "00111111"

                                ' tmpByte starts at 0, so on the first row each Xor sets its bit.
                                ' IOCBComms sets bit 7, CardCountdown bit 6, LockdownLED bit 5,
                                ' ReaderLED bit 4, ExtendedEntryRelay bit 3 and CardLockoutSkip
                                ' bit 2.
                                If dbReader.Item("IOCBComms") = True Then tmpByte = tmpByte Xor byteIOCB
                                If dbReader.Item("CardCountdown") = True Then tmpByte = tmpByte Xor byteLD
                                If dbReader.Item("LockdownLED") = True Then tmpByte = tmpByte Xor byteRL
                                If dbReader.Item("ReaderLED") = True Then tmpByte = tmpByte Xor byteEX
                                If dbReader.Item("ExtendedEntryRelay") = True Then tmpByte = tmpByte Xor byteCL
                                If dbReader.Item("CardLockoutSkip") = True Then tmpByte = tmpByte Xor &H4
                                ' SupervisionMode 0 sets bits 0 and 1 (value 3), mode 1 sets only
                                ' bit 1 (value 2), and any other value leaves both bits clear.
                                Select Case dbReader.Item("SupervisionMode")
                                    Case 0
                                        tmpByte = tmpByte Xor &H1
                                        tmpByte = tmpByte Xor &H2
                                    Case 1
                                        tmpByte = tmpByte Xor &H2
                                End Select

                                ' ReaderJumpers is zero-padded to six digits, every 0 and 1 is
                                ' inverted, and "01" is put in front. For example, "101100"
                                ' becomes "010011" and then "01010011".
                                If Not dbReader.Item("ReaderJumpers") Is DBNull.Value Then
                                    MinBypassMode = ZPad(dbReader.Item("ReaderJumpers").ToString(), 6)
                                    Dim x As Integer
                                    For x = 1 To 6
                                        If Mid(MinBypassMode, x, 1) = "0" Then
                                            'changing by bits % value in bits position
                                            Mid(MinBypassMode, x, 1) = "1"
                                        ElseIf Mid(MinBypassMode, x, 1) = "1" Then
                                            'changing by bits % value in bits position
                                            Mid(MinBypassMode, x, 1) = "0"
                                        End If
                                    Next x
                                    MinBypassMode = "01" & MinBypassMode
                                End If

                        End Select
                    End While
                Else
                    ' With no panel row, the flag byte is 3 and MinBypassMode keeps its default of
                    ' "00111111".
                    tmpByte = tmpByte Xor &H1
                    tmpByte = tmpByte Xor &H2
                End If
            End Using
            dbCon1.Connection.Close()
        End Using
        End Using


        ' The flag byte and the bypass bit string converted by calcbin2den make the 2 characters
        ' declared in the call.
        DataB = ChrW(tmpByte) & ChrW(calcbin2den(MinBypassMode))
        CreatePackage(SETPANEL_NEWPASSWORD, 246, 0, 2, ignore, DataB, Panel_ID, Site_ID)

        'set antipassback reset timer to be same as it is in the DB

        DataB = Nothing
        ignore = Nothing
        Using dbCon As DbConnection = Common.GetNewConnection
            Using dbCmd As DbCommand = Common.GetNewCommand("SELECT ResetAntiPassbackTime FROM Site WHERE ID = @Site_ID", dbCon)
                dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                dbCon.Open()
                Using dbR As DbDataReader = dbCmd.ExecuteReader
                    If dbR.HasRows Then
                        dbR.Read()
                        ' A stored value of -1 is sent as 0xFF, and any other value is sent as a
                        ' single character code. If the site has no row, DataB stays Nothing.
                        If dbR.Item("ResetAntiPassbackTime") = -1 Then
                            DataB = ChrW(&HFF)
                        Else
                            DataB = ChrW(CInt(dbR("ResetAntiPassbackTime")))
                        End If
                    End If
                End Using
                dbCon.Close()
            End Using
        End Using
        CreatePackage(SetAntiPassBackResetTimer, 151, 0, 1, ignore, DataB, Panel_ID, Site_ID)

        'update primary and backup com devices
        DataB = Nothing
        Dim tmpPort As String = Nothing
        ignore = Nothing
        Dim tmpMain As String = String.Empty
        Dim tmpBackup As String = String.Empty

        Using dbCon As DbConnection = Common.GetNewConnection
            Using dbCmd As DbCommand = Common.GetNewCommand("SELECT CommsFailoverIPAddress, CommsReceiverIPAddress, CommsPort FROM Panel WHERE ID = @Panel_ID", dbCon)
                dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                dbCon.Open()
                Using dbR As DbDataReader = dbCmd.ExecuteReader
                    If dbR.HasRows Then
                        dbR.Read()
                        ' The port text is left-padded to width 4, matching the 4 characters
                        ' declared for the package.
                        tmpPort = dbR.Item("CommsPort").ToString.PadLeft(4)
                        tmpMain = dbR.Item("CommsReceiverIPAddress")
                        tmpBackup = dbR.Item("CommsFailoverIPAddress")
                    End If
                End Using
                dbCon.Close()
            End Using
        End Using
        CreatePackage(SETPANEL_AUTODIALCOMMAND, 240, 0, 4, ignore, tmpPort, Panel_ID, Site_ID)

        Dim address As IPAddress = Nothing

        ' If either address fails to parse, for example a host name, both are sent as
        ' CR-terminated fields padded to 100 characters each (200 in all). A value of 100 or more
        ' characters gets no CR.
        If IsAmazon = True AndAlso ((IPAddress.TryParse(tmpMain, address) = False) OrElse (IPAddress.TryParse(tmpBackup, address) = False)) Then
            DataB = (If(tmpMain.Length < 100, tmpMain & Chr(13), tmpMain)).PadRight(100, " "c)
            DataB &= (If(tmpBackup.Length < 100, tmpBackup & Chr(13), tmpBackup)).PadRight(100, " "c)
            CreatePackage(SETPANEL_AUTODIALCOMMAND, 11520, 0, 200, ignore, DataB, Panel_ID, Site_ID)
        Else
            DataB = Pad(tmpMain & Chr(13), 16) & Pad(tmpBackup & Chr(13), 16)
            CreatePackage(SETPANEL_AUTODIALCOMMAND, 208, 0, 32, ignore, DataB, Panel_ID, Site_ID)
        End If

jmpout:

    End Sub

    ''' <summary>
    ''' Sends the TOGGLE_LD command with the requested state, tries up to three times, and returns
    ''' CheckAck's result without waiting on commloc. The tmpsvrpackage argument is overwritten.
    ''' </summary>
    Public Function ToggleLD(tmpsvrpackageserial As String, tmpsvrpackage As String, _
                             ByRef LDState As Boolean) As Integer
        tmpsvrpackage = gsAssembleDataPackageToggleLD(TOGGLE_LD, tmpsvrpackageserial, LDState)
        Dim tmpsentack As Integer, ctr As Integer
        ctr = 0
        While ctr < 3 And tmpsentack = 0
            Senddata(tmpsvrpackage, tmpsentack)
            ctr = ctr + 1
        End While
        Select Case ctr
            Case 0
                ToggleLD = 0
                Exit Function
            Case Else
                ToggleLD = CheckAck()
                Exit Function
        End Select
    End Function
End Class
