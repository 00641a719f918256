Imports System.Data.Common

Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

#Region "Constants"
    ''' <summary>
    ''' LoadGroup also uses this value as the last index when padding an elevator group array.
    ''' </summary>
    Public Const SETPANEL_GROUPUPDATE As Integer = 39
    Public Const SETPANEL_ELVTZALL As Integer = 57
    Public Const SYNC_CLOCK As Integer = 152
#End Region

#Region "Shared variables"

#End Region

    Public Function ToggleTZ(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByVal tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String, ByVal TimeZoneState As Boolean) As Integer
        tmpsvrpackage = gsAssembleDataPackageToggleTZ(151, tmpsvrpackageserial, tmpsvrpackagememamount, TimeZoneState)
        Dim trysend As Integer
        Dim sendlooper As Integer = 0
        ' The package is sent at most three times, stopping as soon as trysend is nonzero.
        Do While sendlooper < 3 And trysend = 0
            Senddata(tmpsvrpackage, trysend)
            sendlooper = sendlooper + 1
        Loop
        Dim timerstart As Single = Timer
        ' Timer counts seconds since midnight and drops back to 0 at midnight. The loop waits up
        ' to five seconds while commloc() returns 0.
        Do While Timer <= timerstart + 5 And commloc() = 0
            ' After the midnight wrap, timerstart is still near 86400, and resetting it leaves
            ' about two more seconds. For example, a start of 86399.0 with Timer at 0.5 becomes
            ' -2.5, giving a deadline of 2.5.
            If timerstart > Timer + 5 Then
                timerstart = Timer - 3
            End If
        Loop
        If trysend <> 0 Then
            ToggleTZ = CheckAck()
        Else
            ToggleTZ = 0
        End If
    End Function

    Private Function BulkLockUnlock(ByVal SerialNumber As String, ByVal Doors As Byte, ByVal State As Byte) As Integer
        Dim trysend As Integer
        Dim retryCount As Integer
        Dim Data As String = gsAssembleDataPackageDoorBulkLockUnlock(SerialNumber, Doors, State)
        retryCount = 0
        Do While retryCount < 3 And trysend = 0
            Senddata(Data, trysend)
            retryCount = retryCount + 1
        Loop

        ' Only a trysend of -1 counts as sent. Any other value returns 0 without reading an
        ' acknowledgement. Unlike ToggleTZ, there is no wait on commloc() before CheckAck.
        If trysend = -1 Then
            BulkLockUnlock = CheckAck()
        Else
            BulkLockUnlock = 0
        End If
    End Function

    Public Function ResetAnitPass(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByVal tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer
        tmpsvrpackage = GsAssembleDataPackage(SETPANEL_UPLOADALLCARDS, tmpsvrpackageserial, Nothing)
        Dim trysend As Integer
        Dim sendlooper As Integer = 0
        Do While sendlooper < 3 And trysend = 0
            Senddata(tmpsvrpackage, trysend)
            sendlooper = sendlooper + 1
        Loop
        Dim timerstart As Single = Timer
        Do While Timer <= timerstart + 5 And commloc() = 0
            If timerstart > Timer + 5 Then
                timerstart = Timer - 3
            End If
        Loop
        If sendlooper Then
            CheckAck()
        End If
        ' The caller gets the send status, not the CheckAck result.
        ResetAnitPass = trysend
    End Function


    Public Sub ArmDisarmPartition(ByVal ArmPartition As Boolean, ByVal PartitionNumber As Integer, ByVal DSCUserCode As Long, ByVal DSCSite_ID As Guid, ByVal DSCPanel_ID As Guid)

        ' Any error jumps to ErrorHandler at the end, so a failure ends the sub silently. An error
        ' in CreatePackage means no log line is written.
        On Error GoTo ErrorHandler
        '================================================================================================================================
        ' NAME:            ArmDisarmPartition
        ' INPUTS:          ArmPartition - toggle to tell us if we are arming or disarming the partition
        '                  PartitionNumber - the number of the partition that is to be (dis)armed.
        '                  DSCUserCode - the User that is doing the (dis)arming.
        '                  DSCSite_ID - the Site that contains the DSC that is to be (dis)armed.
        '                  DSCPanel_ID - the Panel that contains the DSC that is to be (dis)armed.
        ' OUTPUTS:         None
        ' RETURNS:         None
        ' DESCRIPTION:     Used to send a message to P3 to arm/disarm a partition
        '                  This function is NOT used to clear an event on the panel.
        '================================================================================================================================

        Dim PinCommand As Integer
        Dim CommandNumberStr As String
        Dim buffer As String
        Dim username As String
        Dim UserCode As Long

        UserCode = 1 ' Always use default User Code in order to prevent system crash.


        ' Only a DSCUserCode of -1 triggers the panel lookup. The sub exits when the panel's Type
        ' is not 9 and carries on when no panel row is found.
        If DSCUserCode = -1 Then
            ' Jump if the panel is not a DSC
            Using con As DbConnection = DAL.Common.GetNewConnection

                ' This Using variable hides the shared command field, so that field is left
                ' unchanged.
                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT Type FROM Panel WHERE ID = @Panel_ID ", con)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, DSCPanel_ID))
                    con.Open()

                    Using row As DbDataReader = command.ExecuteReader
                        If row.HasRows Then
                            row.Read()
                            If row("Type") <> 9 Then
                                'Not a DSC go to the next function.
                                Exit Sub
                            End If
                        End If
                    End Using
                    con.Close()
                End Using
            End Using
        End If
        buffer = ""
        username = ""

        If ArmPartition = True Then ' We are arming the partition
            PinCommand = 203
            CommandNumberStr = CStr(PartitionNumber)
            CreatePackage(PinCommand, CommandNumberStr, UserCode, DSCUserCode, username, buffer, DSCPanel_ID, DSCSite_ID)
            ' The logged number is read back from CommandNumberStr after CreatePackage rather than
            ' taken from the argument. A non-numeric value there raises and skips the log.
            PartitionNumber = CInt(CommandNumberStr)

            WriteSystemLog(DSCSite_ID.ToString, SystemTransactionType.Attempt, "Partition # " & PartitionNumber & " Attempted Armed via P3")
        Else
            PinCommand = 204
            CommandNumberStr = CStr(PartitionNumber)
            CreatePackage(PinCommand, CommandNumberStr, UserCode, DSCUserCode, username, buffer, DSCPanel_ID, DSCSite_ID)
            PartitionNumber = CInt(CommandNumberStr)

            WriteSystemLog(DSCSite_ID.ToString, SystemTransactionType.Attempt, "Partition # " & PartitionNumber & " Attempted Disarmed via P3")
        End If

ErrorHandler:
    End Sub


    Public Sub ArmDisarmArea(ByVal ArmArea As Boolean, ByVal AreaNumber As Integer, ByVal PIN As Long, ByVal Site_ID As Guid, ByVal Panel_ID As Guid)
        ' Errors end the sub silently through ErrorHandler. Unlike ArmDisarmPartition, no panel
        ' type is checked.
        On Error GoTo ErrorHandler
        '================================================================================================================================
        ' NAME:          ArmDisarmArea
        ' INPUTS:        ArmArea - toggle to tell us if we are arming or disarming the area
        '                AreaNumber - the number of the area that is to be (dis)armed.
        '                PIN - the PIN of the user that is doing the (dis)arming.
        '                Site_ID - the Site that contains the area that is to be (dis)armed.
        ' OUTPUTS:       None
        ' RETURNS:       None
        ' DESCRIPTION:   Used to send a message to P3 to arm/disarm an area
        '================================================================================================================================

        Dim CommandNumber As Integer
        Dim CommandNumberStr As String
        Dim username As String = ""
        Dim buffer As String = ""
        Dim UserCode As Long

        If ArmArea = True Then ' We are arming the partition
            CommandNumber = 401
            CommandNumberStr = CStr(AreaNumber)
            UserCode = 0
            ' PIN goes in the fourth argument, where ArmDisarmPartition passes DSCUserCode, and
            ' UserCode is 0 here rather than 1.
            CreatePackage(CommandNumber, CommandNumberStr, UserCode, PIN, username, buffer, Panel_ID, Site_ID)
            AreaNumber = CInt(CommandNumberStr)
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Area # " & AreaNumber & " Attempted Armed via P3")
        Else
            CommandNumber = 402
            CommandNumberStr = CStr(AreaNumber)
            UserCode = 0
            CreatePackage(CommandNumber, CommandNumberStr, UserCode, PIN, username, buffer, Panel_ID, Site_ID)
            AreaNumber = CInt(CommandNumberStr)
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Area # " & AreaNumber & " Attempted Disarmed via P3")
        End If

ErrorHandler:
    End Sub

    ''' <summary>
    ''' No return type is declared, so this returns Object. With no On Error here, database and poll
    ''' errors reach the caller.
    ''' </summary>
    Public Function GetReaderJumperSettings(ByVal unitID As Guid)
        '================================================================================================================================
        ' NAME:           GetReaderJumperSettings
        ' INPUTS:         Guid: unitID (Panel UID)
        ' OUTPUTS:        None
        ' RETURNS:        The reader extended jumper status (Returns Nothing if a error ocurrs)
        '
        ' DESCRIPTION:     This procedure attempts to read the extended jumper status from
        '                  All three RDR900 readers.
        '================================================================================================================================

        ' DB Querys
        Dim sqlQuery As String

        ' Reader Status
        Dim strReturnAnswerDescr As String

        ' Reader Extended jumper settings
        Dim returnData As String

        ' Ready reader extended jumper settings
        Dim returnValue As String

        ' Panel Serial Number
        Dim serialNumber As String

        Dim ftpConnection As Boolean
        Dim currentCommand As String

        Dim dt As DataTable

        Dim jumperStatus As Boolean

        sqlQuery = "SELECT SerialNumber, Type FROM Panel WHERE Panel.ID  = @Panel_ID "

        ' This replaces the thread's shared command. Fill opens the closed connection itself and
        ' closes it again after reading.
        command = DAL.Common.GetNewCommand(sqlQuery, DAL.Common.GetNewConnection())
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, unitID))
        adapter.SelectCommand = command


        dt = New DataTable
        adapter.Fill(dt)

        serialNumber = Nothing

        returnValue = Nothing

        If dt.Rows.Count > 0 Then

            Dim row As DataRow = dt.Rows(0)

            If row IsNot Nothing Then

                ' Assign panel serial number
                serialNumber = row("SerialNumber")

                If row("Type") = ACUType.EP4502 Or row("Type") = ACUType.AURORA Then
                    currentCommand = 1522
                Else
                    currentCommand = 962
                End If

                ' Ask Panel Type Jumper Status
                jumperStatus = PollPanelTypeStatus(serialNumber, strReturnAnswerDescr, currentCommand, 2, False, ftpConnection, returnData)

                If jumperStatus Then
                    ' Only the first byte of returnData is decoded. A result of six or fewer
                    ' digits is returned unchanged. returnValue stays Nothing when there is no
                    ' panel row or the poll fails.
                    returnValue = LongToBinary(AscB(Mid(returnData, 1, 1)), True)

                    If Len(returnValue) > 6 Then
                        If row("Type") = 3 Then
                            Dim strBinaryToReturn = ""
                            ' Worked example: for the eight digits "abcdefgh", the first reversal
                            ' and cut gives "hgfedc", and the second reversal gives "cdefgh".
                            returnValue = Right(returnValue, 8)
                            'we have to invert the order of the bits:
                            For counter As Integer = 8 To 1 Step -1
                                strBinaryToReturn = strBinaryToReturn & Mid(returnValue, counter, 1)
                            Next
                            returnValue = Mid(strBinaryToReturn, 1, 6)

                            Dim myNewString As String = New String(Convert.ToChar(0), 6)
                            Dim index As Integer = 1
                            For Each c As Char In returnValue
                                Mid(myNewString, index, 1) = Mid(returnValue, 7 - index, 1)
                                index += 1
                            Next
                            returnValue = myNewString
                        Else
                            returnValue = Right(returnValue, 6)
                        End If
                    End If

                End If
            End If
        End If

        Return returnValue

    End Function

    Public Function LoadGroup(ByVal Panel_ID As Guid, ByVal elevator As Boolean) As Boolean
        ' Any error jumps to ErrorHandler and the function returns its default, False. Only a run
        ' that reaches Return True reports success.
        On Error GoTo ErrorHandler
        '================================================================================================================================
        ' NAME:           LoadGroup
        ' INPUTS:         Panel_ID : Panel_ID of the panel whose access level data is used to populate the array
        ' OUTPUTS:        None
        ' RETURNS:        True/False corresponding to success/failure of loading data.
        '
        ' DESCRIPTION:    Populates the array UpldGroupArray based on the data from the access level table corresponding to the panel
        '                    indicated.
        '================================================================================================================================

        Dim i, y As Integer
        Dim sres As String
        Dim access_data As String = Nothing
        Dim DummyHexStr As String = Nothing
        Dim DummyHexStr1 As String = Nothing
        Dim UN_ID, biometric_ID As Guid
        UN_ID = New Guid("846e966e-2400-2400-2400-2400846e966e")
        biometric_ID = New Guid("846e966e-0000-0000-0000-0000846e966e")

        ' The array starts with one slot holding Nothing, so with no rows LoadGroup still leaves a
        ' length of 1, not 0.
        ReDim UpldGroupArray(0)

        For i = 1 To 255
            DummyHexStr = DummyHexStr & ChrW(CInt("255"))
            DummyHexStr1 = DummyHexStr1 & ChrW(CInt("000"))
        Next i


        '-------------------------------------------------------------------------------------------------------------------------------------------------
        ' Load groups and Reader Time Zones as before (access level table is loaded before this function is called).
        '-------------------------------------------------------------------------------------------------------------------------------------------------
        If elevator = True Then
            sres = "SELECT SiteTimeZones.TimeZoneNumber, [Group].Name AS GName, Bank.Name, Panel.Type, [Floor].Number, " &
                "[Group].Number AS GNum, ElevatorGroupAccessLevel.* " &
                "FROM ElevatorGroupAccessLevel WITH (NOLOCK) " &
                "INNER JOIN [Floor] ON [Floor].ID = ElevatorGroupAccessLevel.Floor_ID " &
                "INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = [Floor].ID " &
                "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = BankFloors.Bank_ID " &
                "INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = Bank.ID " &
                "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ECU.Panel_ID " &
                "INNER JOIN [Group] WITH (NOLOCK) ON [Group].ID = ElevatorGroupAccessLevel.Group_ID " &
                "LEFT JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = ElevatorGroupAccessLevel.TimeZone_ID " &
                "WHERE Panel.ID = @Panel_ID " &
                "ORDER BY [Floor].Number, [Group].Number "
        Else
            sres = "SELECT SiteTimeZones.TimeZoneNumber, Reader.Direction, Door.Name, Reader.Number, " &
                "[Group].Number AS GNum, " &
                "DoorGroupAccessLevel.* " &
                "FROM DoorGroupAccessLevel WITH (NOLOCK) " &
                "INNER JOIN Reader WITH (NOLOCK) ON Reader.ID = DoorGroupAccessLevel.Reader_ID " &
                " INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Reader_ID = Reader.ID " &
                "INNER JOIN Door WITH (NOLOCK) ON Door.ID = DoorReaders.Door_ID " &
                "INNER JOIN [Group] WITH (NOLOCK) ON [Group].ID = DoorGroupAccessLevel.Group_ID " &
                "LEFT JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = DoorGroupAccessLevel.TimeZone_ID " &
                "WHERE Door.Panel_ID = @Panel_ID " &
                "ORDER BY Reader.Number, [Group].Number"
        End If

        command = DAL.Common.GetNewCommand(sres, DAL.Common.GetNewConnection)
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command

        Dim dt As New DataTable

        adapter.Fill(dt)


        y = 0
        For Each row As DataRow In dt.Rows
            ' For RDR001:
            '
            ' Group No, Reader 1 TZ, Reader 2 TZ
            '
            ' For 3x:
            '
            ' Group No, Reader 1 TZ, Reader 2 TZ, Reader 3 TZ, Reader 4 TZ
            '
            ' For elevators:
            '
            ' Group No, Reader 1 TZ, Reader 2 TZ, Reader 3 TZ, Reader 4 TZ, Reader 5 TZ, Reader 6 TZ, Reader 7 TZ, Reader 8 TZ


            If row("GNum") = 1 Then
                ReDim Preserve UpldGroupArray(y)
                access_data = Nothing ' reset data to nothing.
            End If
            ' Rows for group 512 and above add nothing.
            If row("GNum") < 512 Then

                If elevator Then ' the reason we separate elevator is because it is a 5000 and it supports both 3k and Econet
                    If Object.Equals(row("TimeZone_ID"), UN_ID) Then
                        access_data = access_data & (ChrW(CInt("255")))
                    ElseIf Object.Equals(row("TimeZone_ID"), biometric_ID) Then
                        access_data = access_data & (ChrW(CInt("000")))
                    Else
                        ' A LEFT JOIN miss leaves TimeZoneNumber as DBNull, whose ToString is
                        ' empty, so PadLeft gives "000" and the slot becomes character 0, the same
                        ' as biometric_ID. A number such as 7 becomes "007", then character 7.
                        access_data = access_data & (ChrW(CInt((row("TimeZoneNumber").ToString.PadLeft(3, "0"c)))))
                    End If
                    ' An entry is stored only when a row with GNum 511 arrives. A reader without
                    ' one leaves no entry, and its characters are discarded at the next GNum 1.
                    ' Each row adds one character, so a missing group number shortens the string
                    ' rather than leaving a gap.
                    If row("GNum") = 511 Then
                        UpldGroupArray(y) = access_data
                        y = y + 1
                    End If
                Else
                    If Object.Equals(row("TimeZone_ID"), UN_ID) Then
                        access_data = access_data & (ChrW(CInt("255")))
                    ElseIf Object.Equals(row("TimeZone_ID"), biometric_ID) Then
                        access_data = access_data & (ChrW(CInt("000")))
                    Else
                        access_data = access_data & (ChrW(CInt((row("TimeZoneNumber").ToString.PadLeft(3, "0"c)))))
                    End If
                    If row("GNum") = 511 Then
                        UpldGroupArray(y) = access_data
                        y = y + 1
                    End If
                End If


            End If
        Next

        'If AV550 only then we upload empty groups.
        If elevator And UpldGroupArray.Length = 16 Then
            ' Indices 16 to SETPANEL_GROUPUPDATE (39) are added, so the array grows from 16 to 40
            ' entries. Changing that constant changes this size.
            For i = 16 To SETPANEL_GROUPUPDATE
                ReDim Preserve UpldGroupArray(i)
                ' Each filler entry is 255 + 255 + 1 = 511 zero characters, one per group from 1
                ' to 511. That is the length of an entry built above when every group has a row.
                access_data = DummyHexStr1 & DummyHexStr1 & (ChrW(CInt("000")))
                UpldGroupArray(i) = access_data
            Next i
        End If
        Return True

ErrorHandler:
    End Function

    Public Sub SetUploadACUTimeSync(ByVal Site_ID As Guid, ByVal Panel_ID As Guid)
        On Error GoTo ErrorHandler
        '================================================================================================================================
        ' NAME:           SetUploadACUTimeSync
        ' INPUTS:         Site_ID - UID of the site in which the panel and ACU are located
        '                 Panel_ID - UID of the panel connected to the ACU who needs to be synched with the time server
        ' OUTPUTS:        None
        ' RETURNS:        None
        '================================================================================================================================

        Dim EmptyStr As String = ""
        Dim blankbuffer As String = Nothing
        Dim CommandNumber As Integer = 9
        Dim PanelCommand As String = CStr(32865)
        Dim tmpvalue As Long = 0
        Dim tmpvalue2 As Long = 0


        ' Errors end the sub silently through ErrorHandler.
        CreatePackage(CommandNumber, PanelCommand, tmpvalue, tmpvalue2, EmptyStr, blankbuffer, Panel_ID, Site_ID)

ErrorHandler:
    End Sub

    Public Function CallNewSyncClock(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String) As Integer
        tmpsvrpackage = gsAssembleDataPackageSyncClock(SYNC_CLOCK, tmpsvrpackageserial, tmpsvrpackage)
        Dim trysend As Integer
        Dim sendlooper As Integer = 0
        Do While sendlooper < 3 And trysend = 0
            Senddata(tmpsvrpackage, trysend)
            sendlooper = sendlooper + 1
        Loop
        ' There is no commloc() wait here. The acknowledgement is checked straight after the send
        ' loop.
        If trysend <> 0 Then
            CallNewSyncClock = CheckAck()
        Else
            CallNewSyncClock = 0
        End If
    End Function

    Public Sub SetUploadTZandGroups(ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ByVal ACUType As Integer)
        '================================================================================================================================
        ' NAME:           SetUploadTZandGroups
        ' INPUTS:         Site_ID - UID of the site in which the panel and ACU are located
        '                 Panel_ID - UID of the panel connected to the ACU
        '                 ACUType - type of the ACU
        ' OUTPUTS:        None
        ' RETURNS:        None
        ' DESCRIPTION:    Upload Time zones and groups value to the ACU
        '================================================================================================================================
        On Error GoTo ErrorHandler
        Dim EmptyStr As String = ""
        Dim blankbuffer As String = Nothing


        ' The parameter ACUType hides the ACUType name used in GetReaderJumperSettings, so the
        ' cases use raw numbers. Any type not listed sends nothing and raises no error.
        Select Case ACUType
            Case 0, 1, 2, 3, 10
                CreatePackage(SETPANEL_TZALL, "0", 2, 0, EmptyStr, blankbuffer, Panel_ID, Site_ID)
                ' These are reset before the second call so the group upload starts from the same
                ' empty values as the first, whatever the first call left in them.
                EmptyStr = ""
                blankbuffer = Nothing
                CreatePackage(SETPANEL_GROUPUPDATE, "0", 3, 0, EmptyStr, blankbuffer, Panel_ID, Site_ID)
            Case 4, 5
                CreatePackage(SETPANEL_ELVTZALL, "0", 2, 0, EmptyStr, blankbuffer, Panel_ID, Site_ID)
                EmptyStr = ""
                blankbuffer = Nothing
                CreatePackage(SETPANEL_GROUPUPDATE, "0", 3, 0, EmptyStr, blankbuffer, Panel_ID, Site_ID)
        End Select

ErrorHandler:
    End Sub

End Class
