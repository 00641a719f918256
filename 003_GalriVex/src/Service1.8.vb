Imports System.Threading
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Net.Mail


Partial Class Service1
    Inherits System.ServiceProcess.ServiceBase


    Public Const SYNC_CLOCK As Integer = 152
    Public Const SETPANEL_GROUPUPDATE As Integer = 39
    Public Const SETPANEL_ELVTZALL As Integer = 57

    ''' <summary>
    ''' Filled by LoadGroup and visible only to the thread that called it.
    ''' </summary>
    <ThreadStatic> Private Shared UpldGroupArray() As String

    Function ToggleTZ(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByVal tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String, ByVal TimeZoneState As Boolean) As Integer

        Dim i As Integer
        Dim s As Integer
        Dim timer1 As Single

        ' Toggle Time Zone 1 of All Readers ON or OFF Registers
        tmpsvrpackage = gsAssembleDataPackageToggleTZ(151, tmpsvrpackageserial, tmpsvrpackagememamount, TimeZoneState)

        i = 0
        s = 0
        ' Retries up to 3 times and stops at the first send that sets s to a non-zero value.
        While i < 3 And s = 0
            Senddata(tmpsvrpackage, s)    'send the command
            i = i + 1
        End While

        timer1 = DateAndTime.Timer  'timer1 is now set to a time.  comparing it to Timer, if it goes GREATER than this reset it to this - 3 seconds
        ' Waits up to 5 seconds for commloc() to turn non-zero before the acknowledgement is
        ' read.
        While DateAndTime.Timer <= timer1 + 5 And commloc() = 0
            'this loop will check the value of Datcomplete every loop until it gets a value or it times out
            If timer1 > DateAndTime.Timer + 5 Then timer1 = DateAndTime.Timer - 3   'this is so it wont get stuck in here forever if the time flips over to 0 before the loop finishes
        End While

        ' The send loop always runs at least once, so i is never 0 here and CheckAck always
        ' decides the result.
        If i <> 0 Then
            tmpsvrpackagemembank = CheckAck()
        Else
            tmpsvrpackagemembank = 0
        End If

        Return tmpsvrpackagemembank

    End Function

    Private Function BulkLockUnlock(ByVal SerialNumber As String, ByVal Doors As Byte, ByVal State As Byte) As Integer
        Dim ReturnedValue As Integer
        Dim i As Integer
        Dim m As Integer
        Dim packet As String

        ' Send Bulk Lock/Unlock
        packet = gsAssembleDataPackageDoorBulkLockUnlock(SerialNumber, Doors, State)

        ' Try to send the command to ACU
        i = 0
        m = 0
        ' Retries up to 3 times and stops at the first send that sets m to a non-zero value.
        While i < 3 And m = 0
            Senddata(packet, m)    'send the command
            i = i + 1
        End While

        ' Check for answer!
        If m = -1 Then
            ReturnedValue = CheckAck()
        Else
            ReturnedValue = 0
        End If

        Return ReturnedValue

    End Function

    Function ResetAnitPass(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByVal tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer

        Dim i As Integer
        Dim s As Integer

        tmpsvrpackage = GsAssembleDataPackage(SETPANEL_UPLOADALLCARDS, tmpsvrpackageserial, Nothing)

        i = 0
        s = 0
        While i < 3 And s = 0
            Senddata(tmpsvrpackage, s)    'send the command

            i = i + 1
        End While

        If i <> 0 Then
            CheckAck()
        End If

        ' Returns the Senddata status, not the CheckAck result, which is discarded.
        Return s

    End Function

    Public Sub ArmDisarmPartition(ByVal ArmPartition As Boolean, ByVal PartitionNumber As Integer, ByVal DSCUserCode As Long, ByVal DSCSite_ID As System.Guid, ByVal DSCPanel_ID As System.Guid)

        ' Any failure, including the panel lookup, ends the sub silently without writing a log
        ' entry.
        On Error GoTo toperror

        Dim tmpcommand As String = ""
        Dim strReturnCodes As String = ""
        Dim tmplng As Long = 1

        ' make sure a user code of -1 can only be used for DSC Panels

        If DSCUserCode = -1 Then
            Using DB As DbConnection = DAL.Common.GetNewConnection
                Using DBA As DbCommand = DAL.Common.GetNewCommand("SELECT Type FROM Panel WHERE ID = @Panel_ID ", DB)
                    DBA.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, DSCPanel_ID))
                    DB.Open()
                    Using dsTypeCheck As DbDataReader = DBA.ExecuteReader
                        If dsTypeCheck.HasRows Then
                            dsTypeCheck.Read()
                            If dsTypeCheck.Item("Type") <> 9 Then Exit Sub
                        End If
                    End Using
                    DB.Close()
                End Using
            End Using
        End If

        If ArmPartition = True Then ' arm
            CreatePackage(203, PartitionNumber, tmplng, DSCUserCode, strReturnCodes, tmpcommand, DSCPanel_ID, DSCSite_ID)
            ' The log entry says "Attempted" because it is written whatever the panel did with
            ' the command.
            WriteSystemLog(DSCSite_ID, SETPANEL_DOORNAMES, "Partition # " & PartitionNumber & " Attempted Armed via P3")
        Else ' disarm
            CreatePackage(204, PartitionNumber, tmplng, DSCUserCode, strReturnCodes, tmpcommand, DSCPanel_ID, DSCSite_ID)
            WriteSystemLog(DSCSite_ID, SETPANEL_DOORNAMES, "Partition # " & PartitionNumber & " Attempted Disarmed via P3")
        End If

toperror:
        Exit Sub

    End Sub

    Public Sub ArmDisarmArea(ByVal ArmArea As Boolean, ByVal AreaNumber As Integer, ByVal PIN As Long, ByVal Site_ID As System.Guid, ByVal Panel_ID As System.Guid)

        ' Errors are swallowed: the caller gets no sign that the arm or disarm failed.
        On Error GoTo toperror

        Dim tmpcommand As String = ""
        Dim strReturnCodes As String = ""

        If ArmArea = True Then ' arm
            CreatePackage(401, AreaNumber, 0, PIN, strReturnCodes, tmpcommand, Panel_ID, Site_ID)
            WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Area # " & AreaNumber & " Attempted Armed via P3")
        Else ' disarm
            CreatePackage(402, AreaNumber, 0, PIN, strReturnCodes, tmpcommand, Panel_ID, Site_ID)
            WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Area # " & AreaNumber & " Attempted Disarmed via P3")
        End If

toperror:

        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns Nothing when no panel matches or the poll fails. With several rows, the last one
    ''' wins.
    ''' </summary>
    Public Function GetReaderJumperSettings(ByVal Panel_ID As System.Guid)

        Dim packet As String = Nothing
        Dim listtype As String = Nothing
        Dim ReaderMap As String = Nothing
        Dim PollCommand As String = Nothing

        ' Get Panel Serial Number and Panel Type
        ' Get list of Reader IDs and check Jumpers according to readers
        ' Output Binary Bit Jumper string

        Using ACUDAL As DbCommand = DAL.Common.GetNewCommand("SELECT SerialNumber, Type FROM Panel WITH (NOLOCK) WHERE Panel.ID = @Panel_ID ", DAL.Common.GetNewConnection)

            ' Add the parameters

            ACUDAL.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

            ACUDAL.Connection.Open()

            ' Get the details of the panel

            Using dsACU As DbDataReader = ACUDAL.ExecuteReader
                If dsACU.HasRows Then
                    Do While dsACU.Read
                        ' Types 4 and 5 poll with 1522; every other type polls with 962.
                        If dsACU.Item("Type") = 4 Or dsACU.Item("Type") = 5 Then ' 1500 Panel
                            PollCommand = 1522
                        Else
                            PollCommand = 962
                        End If
                        If PollPanelTypeStatus(dsACU.Item("SerialNumber"), listtype, PollCommand, 2, 0, 0, packet) Then ' Get EP7 Jumper Details
                            ReaderMap = LongToBinary(AscB(Mid(packet, 1, 1)), True, False)
                            ' A map of 6 characters or fewer is returned as converted, without
                            ' trimming.
                            If Len(ReaderMap) > 6 Then
                                If dsACU.Item("Type") = 3 Then ' NEO
                                    Dim dummy As String = ""
                                    ReaderMap = Right(ReaderMap, 8)
                                    For z As Integer = 8 To 1 Step -1
                                        dummy = dummy & Mid(ReaderMap, z, 1)
                                    Next
                                    ReaderMap = Mid(dummy, 1, 6)
                                    Dim discardedkeys As String = New String(Chr(0), 6)
                                    Dim x As Integer = 1
                                    For Each jumper As Char In ReaderMap
                                        ' The two reversals cancel: for an 8-bit map
                                        ' "abcdefgh" the first pass gives "hgfedc" and this
                                        ' pass gives "cdefgh", the same six characters
                                        ' Right(ReaderMap, 6) would return.
                                        Mid(discardedkeys, x, 1) = Mid(ReaderMap, 7 - x, 1)
                                        x += 1
                                    Next
                                    ReaderMap = discardedkeys
                                Else
                                    ReaderMap = Right(ReaderMap, 6)
                                End If
                            End If
                        End If
                    Loop
                End If
            End Using

            ACUDAL.Connection.Close()

        End Using

        Return ReaderMap

    End Function

    Function LoadGroup(ByVal Panel_ID As System.Guid, ByVal elevator As Boolean) As Boolean

        On Error GoTo toperror
        Dim datasetstr As String
        Dim lloop As Integer
        Dim sSql As String
        Dim i As Integer

        Dim TZID As Guid = New Guid("846e966e-2400-2400-2400-2400846e966e")
        Dim TZNumberNC As Guid = New Guid("846e966e-0000-0000-0000-0000846e966e")

        ' Starts with one empty slot, so a panel with no rows still returns an array of length
        ' 1.
        ReDim UpldGroupArray(0)

        Dim Time As String = Nothing
        Dim Zero As String = Nothing
        For I = 1 To 255
            Time = Time & ChrW("255")
            Zero = Zero & ChrW("000")
        Next

        If elevator = True Then 'ELEVATOR CONTROLLER!!!!
            sSql = "SELECT SiteTimeZones.TimeZoneNumber, [Group].Name AS GName, Bank.Name, Panel.Type, [Floor].Number, [Group].Number AS GNum, ElevatorGroupAccessLevel.* " _
             & "FROM ElevatorGroupAccessLevel WITH (NOLOCK) " _
             & "INNER JOIN [Floor] ON [Floor].ID = ElevatorGroupAccessLevel.Floor_ID " _
             & "INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = [Floor].ID " _
             & "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = BankFloors.Bank_ID " _
             & "INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = Bank.ID " _
             & "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ECU.Panel_ID " _
             & "INNER JOIN [Group] WITH (NOLOCK) ON [Group].ID = ElevatorGroupAccessLevel.Group_ID " _
             & "LEFT JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = ElevatorGroupAccessLevel.TimeZone_ID " _
             & "WHERE Panel.ID = @Panel_ID " _
             & "ORDER BY [Floor].Number, [Group].Number "
        Else
            sSql = "SELECT SiteTimeZones.TimeZoneNumber, Reader.Direction, Door.Name, Reader.Number, [Group].Number AS GNum, DoorGroupAccessLevel.* " _
                   & "FROM DoorGroupAccessLevel WITH (NOLOCK) " _
                   & "INNER JOIN Reader WITH (NOLOCK) ON Reader.ID = DoorGroupAccessLevel.Reader_ID  " _
                   & "INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Reader_ID = Reader.ID " _
                   & "INNER JOIN Door WITH (NOLOCK) ON Door.ID = DoorReaders.Door_ID " _
                   & "INNER JOIN [Group] WITH (NOLOCK) ON [Group].ID = DoorGroupAccessLevel.Group_ID " _
                   & "LEFT JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = DoorGroupAccessLevel.TimeZone_ID " _
                   & "WHERE Door.Panel_ID = @Panel_ID " _
                   & "ORDER BY Reader.Number, [Group].Number"
        End If

        command = DAL.Common.GetNewCommand(sSql, DAL.Common.GetNewConnection)
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        ' adapter must already be set on this thread. Fill opens and closes the connection
        ' itself, so it is not opened here.
        adapter.SelectCommand = command

        Dim uploadtable As New DataTable

        adapter.Fill(uploadtable)

        i = 0

        ' Rows come ordered by reader or floor, then group number. GNum 1 starts a new string
        ' and GNum 511 stores it, so each entry holds one character per group from 1 to 511.
        For Each row As DataRow In uploadtable.Rows
            If row.Item("GNum") = 1 Then
                ReDim Preserve UpldGroupArray(i)
                datasetstr = Nothing
            End If

            ' Groups from 512 up are skipped and never reach the panel string.
            If row.Item("GNum") < 512 Then
                If elevator = True Then 'ELEVATOR CONTROLLER!!!!

                    ' These two fixed IDs bypass the site time zone number: TZID encodes as
                    ' 255 and TZNumberNC as 0.
                    If Object.Equals(row.Item("TimeZone_ID"), TZID) Then
                        datasetstr = datasetstr & ChrW("255")
                    ElseIf Object.Equals(row.Item("TimeZone_ID"), TZNumberNC) Then
                        datasetstr = datasetstr & ChrW("000")
                    Else
                        ' PadLeft does not change the value: "7" becomes "007" and ChrW still
                        ' gives character 7. A row with no matching SiteTimeZones row has no
                        ' number to convert; the error ends the load and the function returns
                        ' False.
                        datasetstr = datasetstr & ChrW(row.Item("TimeZoneNumber").ToString.PadLeft(3, "0"))
                    End If

                    If row.Item("GNum") = 511 Then
                        UpldGroupArray(i) = datasetstr
                        i = i + 1
                    End If
                Else
                    If Object.Equals(row.Item("TimeZone_ID"), TZID) Then
                        datasetstr = datasetstr & ChrW("255")
                    ElseIf Object.Equals(row.Item("TimeZone_ID"), TZNumberNC) Then
                        datasetstr = datasetstr & ChrW("000")
                    Else
                        datasetstr = datasetstr & ChrW(row.Item("TimeZoneNumber").ToString.PadLeft(3, "0"))
                    End If

                    If row.Item("GNum") = 511 Then
                        UpldGroupArray(i) = datasetstr
                        i = i + 1
                    End If

                End If
            End If

        Next

        If elevator = True And UpldGroupArray.Length = 16 Then ' Please note that Group 16 (Array #15) is a spare for the user, so account for it here
            ' Grows the array from 16 to 40 entries (indices 0 to 39); each added entry sets
            ' every group to 0.
            For lloop = 16 To SETPANEL_GROUPUPDATE ' reset other groups to blank as well
                ReDim Preserve UpldGroupArray(lloop)
                ' 255 + 255 + 1 = 511 zero characters, one for each group, the same length as
                ' a loaded entry.
                datasetstr = Zero & Zero & ChrW("000")
                UpldGroupArray(lloop) = datasetstr
            Next
        End If

        ' Reached only when nothing failed; any error jumps to toperror and the function
        ' returns False.
        Return True

toperror:

    End Function

    Sub SetUploadACUTimeSync(ByVal thissiteid As Guid, ByVal thisunitid As Guid)

        ' Errors are ignored, so a failed clock sync is not reported to the caller.
        On Error GoTo toperror

        Dim strReturnCodes As String = Nothing
        Dim PanelCommand As String = ""
        ' Synchronise Panel Time to service time
        CreatePackage(9, 32865, 0, 0, PanelCommand, strReturnCodes, thisunitid, thissiteid)

toperror:

    End Sub

    Public Function CallNewSyncClock(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String) As Integer
        Dim i As Integer
        Dim s As Integer

        tmpsvrpackage = gsAssembleDataPackageSyncClock(SYNC_CLOCK, tmpsvrpackageserial, tmpsvrpackage)

        i = 0
        s = 0
        ' Retries up to 3 times and stops once Senddata sets s to a non-zero value.
        While i < 3 And s = 0
            Senddata(tmpsvrpackage, s)    'send the command
            i = i + 1
        End While

        ' i is at least 1 here, so the result always comes from CheckAck.
        If i <> 0 Then
            s = CheckAck()
        Else
            s = 0
        End If
        Return s
    End Function

    Sub SetUploadTZandGroups(ByVal Site_ID As System.Guid, ByVal Panel_ID As System.Guid, ByVal ACUType As Integer)

        On Error GoTo toperror

        Dim PanelCommand As String = ""
        Dim strReturnCodes As String = Nothing

        ' Update Timezone First // Send Group Update
        Select Case ACUType
            ' Types 0 to 3 and 10 send 56; types 4 and 5 send SETPANEL_ELVTZALL. Any other
            ' type sends nothing.
            Case 0 To 3, SETPANEL_ACUNAME
                CreatePackage(56, CStr(0), 2, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)
                ' Cleared so the second package does not start with the first call's output.
                PanelCommand = ""
                strReturnCodes = Nothing
                CreatePackage(SETPANEL_GROUPUPDATE, CStr(0), 3, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)

            Case 4 To 5
                CreatePackage(SETPANEL_ELVTZALL, CStr(0), 2, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)
                PanelCommand = ""
                strReturnCodes = Nothing
                CreatePackage(SETPANEL_GROUPUPDATE, CStr(0), 3, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)
        End Select

toperror:

    End Sub

End Class
