' Sends control commands to access-control units and panels for the service: timezone toggles,
' bulk door lock or unlock, an upload-all-cards command, clock sync, arming and disarming, and
' timezone and group uploads. The functions that take a serial number build a packet with an
' assembler helper and push it through Senddata up to three times until the send flag turns
' nonzero. Depending on that flag, they then read the unit's reply with CheckAck. The subs that
' take site and panel IDs instead hand a command code to CreatePackage and return nothing. Those
' subs use On Error GoTo toperror, so any runtime error ends them without a message.
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Net.Mail


Partial Class Service1
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' SYNC_CLOCK is the command code passed to gsAssembleDataPackageSyncClock by CallNewSyncClock.
    ''' </summary>
    Public Const SYNC_CLOCK As Integer = 152
    ''' <summary>
    ''' SetUploadTZandGroups sends this code and one of the timezone-upload codes.
    ''' </summary>
    Public Const SETPANEL_GROUPUPDATE As Integer = 39
    Public Const SETPANEL_ELVTZALL As Integer = 57

    ''' <summary>
    ''' ThreadStatic gives every thread its own copy, so the array starts as Nothing on each thread
    ''' and is not shared between threads.
    ''' </summary>
    <ThreadStatic> Private Shared UpldGroupArray() As String

    ''' <summary>
    ''' Builds a command 151 packet from the serial number, memamount and TimeZoneState, then
    ''' returns CheckAck's result. The other arguments are ByVal, so the caller sees only the return
    ''' value.
    ''' </summary>
    Function ToggleTZ(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByVal tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String, ByVal TimeZoneState As Boolean) As Integer

        Dim i As Integer
        Dim s As Integer
        Dim timer1 As Single

        ' Toggle Time Zone 1 of All Readers ON or OFF Registers
        tmpsvrpackage = gsAssembleDataPackageToggleTZ(151, tmpsvrpackageserial, tmpsvrpackagememamount, TimeZoneState)

        i = 0
        s = 0
        ' The loop stops at the first Senddata that leaves s nonzero, or after three tries.
        ' Because i starts at 0, the body always runs at least once.
        While i < 3 And s = 0
            Senddata(tmpsvrpackage, s)    'send the command
            i = i + 1
        End While

        timer1 = DateAndTime.Timer  'timer1 is now set to a time.  comparing it to Timer, if it goes GREATER than this reset it to this - 3 seconds
        ' This waits up to 5 seconds for commloc() to turn nonzero. For example, with timer1 = 100
        ' it exits once Timer passes 105.
        While DateAndTime.Timer <= timer1 + 5 And commloc() = 0
            'this loop will check the value of Datcomplete every loop until it gets a value or it times out
            If timer1 > DateAndTime.Timer + 5 Then timer1 = DateAndTime.Timer - 3   'this is so it wont get stuck in here forever if the time flips over to 0 before the loop finishes
        End While

        If i <> 0 Then
            tmpsvrpackagemembank = CheckAck()
        Else
            tmpsvrpackagemembank = 0
        End If

        Return tmpsvrpackagemembank

    End Function

    ''' <summary>
    ''' Sends a bulk lock or unlock for the doors in Doors and returns CheckAck's value, or 0.
    ''' </summary>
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

        ' Sends SETPANEL_UPLOADALLCARDS with no extra data.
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

        ' The caller gets the send flag s; the value CheckAck returns is not used.
        Return s

    End Function

    Public Sub ArmDisarmPartition(ByVal ArmPartition As Boolean, ByVal PartitionNumber As Integer, ByVal DSCUserCode As Long, ByVal DSCSite_ID As System.Guid, ByVal DSCPanel_ID As System.Guid)

        ' Any runtime error, including a database failure, jumps to toperror and leaves the sub
        ' with no command sent.
        On Error GoTo toperror

        Dim tmpcommand As String = ""
        Dim strReturnCodes As String = ""
        Dim tmplng As Long = 1

        ' make sure a user code of -1 can only be used for DSC Panels

        If DSCUserCode = -1 Then
            ' A user code of -1 is accepted only when the panel's Type column is 9.
            Using DB As DbConnection = DAL.Common.GetNewConnection
                Using DBA As DbCommand = DAL.Common.GetNewCommand("SELECT Type FROM Panel WHERE ID = @Panel_ID ", DB)
                    DBA.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, DSCPanel_ID))
                    DB.Open()
                    Using dsTypeCheck As DbDataReader = DBA.ExecuteReader
                        ' If no Panel row matches the ID, the check is passed over and the command
                        ' is still sent.
                        If dsTypeCheck.HasRows Then
                            dsTypeCheck.Read()
                            ' Exit Sub inside the Using blocks still disposes the reader, the
                            ' command and the connection.
                            If dsTypeCheck.Item("Type") <> 9 Then Exit Sub
                        End If
                    End Using
                    DB.Close()
                End Using
            End Using
        End If

        ' The attempt is logged after CreatePackage returns. If CreatePackage raises an error, the
        ' handler skips the log entry.
        If ArmPartition = True Then ' arm
            CreatePackage(203, PartitionNumber, tmplng, DSCUserCode, strReturnCodes, tmpcommand, DSCPanel_ID, DSCSite_ID)
            WriteSystemLog(DSCSite_ID, SystemTransactionType.Attempt, "Partition # " & PartitionNumber & " Attempted Armed via P3")
        Else ' disarm
            CreatePackage(204, PartitionNumber, tmplng, DSCUserCode, strReturnCodes, tmpcommand, DSCPanel_ID, DSCSite_ID)
            WriteSystemLog(DSCSite_ID, SystemTransactionType.Attempt, "Partition # " & PartitionNumber & " Attempted Disarmed via P3")
        End If

toperror:
        Exit Sub

    End Sub

    Public Sub ArmDisarmArea(ByVal ArmArea As Boolean, ByVal AreaNumber As Integer, ByVal PIN As Long, ByVal Site_ID As System.Guid, ByVal Panel_ID As System.Guid)

        On Error GoTo toperror

        Dim tmpcommand As String = ""
        Dim strReturnCodes As String = ""

        If ArmArea = True Then ' arm
            ' Areas use codes 401 and 402 with 0 as the third argument, and there is no panel-type
            ' check on the PIN.
            CreatePackage(401, AreaNumber, 0, PIN, strReturnCodes, tmpcommand, Panel_ID, Site_ID)
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Area # " & AreaNumber & " Attempted Armed via P3")
        Else ' disarm
            CreatePackage(402, AreaNumber, 0, PIN, strReturnCodes, tmpcommand, Panel_ID, Site_ID)
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Area # " & AreaNumber & " Attempted Disarmed via P3")
        End If

toperror:

        Exit Sub

    End Sub


    Sub SetUploadACUTimeSync(ByVal thissiteid As Guid, ByVal thisunitid As Guid)

        On Error GoTo toperror

        Dim strReturnCodes As String = Nothing
        ' Asks CreatePackage for a SETPANEL_TIME command for the given unit and site; nothing is
        ' returned to the caller.
        Dim PanelCommand As String = ""
        ' Synchronise Panel Time to service time
        CreatePackage(SETPANEL_TIME, 32865, 0, 0, PanelCommand, strReturnCodes, thisunitid, thissiteid)

toperror:

    End Sub

    Public Function CallNewSyncClock(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String) As Integer
        Dim i As Integer
        Dim s As Integer

        ' The incoming tmpsvrpackage is passed to the assembler and replaced by the packet it
        ' returns.
        tmpsvrpackage = gsAssembleDataPackageSyncClock(SYNC_CLOCK, tmpsvrpackageserial, tmpsvrpackage)

        i = 0
        s = 0
        While i < 3 And s = 0
            Senddata(tmpsvrpackage, s)    'send the command
            i = i + 1
        End While

        ' Returns CheckAck's value for the clock-sync command.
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
            ' Types 0 to 3, and a type equal to SETPANEL_ACUNAME, get SETPANEL_TZALL. Timezones
            ' are always sent before the group update.
            Case 0 To 3, SETPANEL_ACUNAME
                CreatePackage(SETPANEL_TZALL, CStr(0), 2, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)
                ' Both buffers are cleared so the group-update call does not start with values
                ' left from the timezone call.
                PanelCommand = ""
                strReturnCodes = Nothing
                CreatePackage(SETPANEL_GROUPUPDATE, CStr(0), 3, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)

            ' Types 4 and 5 get SETPANEL_ELVTZALL instead. Any type outside both cases sends
            ' nothing.
            Case 4 To 5
                CreatePackage(SETPANEL_ELVTZALL, CStr(0), 2, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)
                PanelCommand = ""
                strReturnCodes = Nothing
                CreatePackage(SETPANEL_GROUPUPDATE, CStr(0), 3, 0, PanelCommand, strReturnCodes, Panel_ID, Site_ID)
        End Select

toperror:

    End Sub

End Class
