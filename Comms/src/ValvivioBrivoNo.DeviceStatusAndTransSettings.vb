' Writes status replies received from a panel into the DeviceStatus and TimeZoneStatus tables,
' resets device statuses and requests fresh status groups through CreatePackage, and resolves
' which transaction and logging settings apply to a device. Each update method takes a panel ID
' and a reply string. Where the reply is positional, the method first looks up the panel's
' devices, then runs one parameterised UPDATE per device. UpdateIOCBStatus and UpdateReaderMode
' both use the class-level command and adapter fields for their SELECT, so each replaces the
' adapter's SelectCommand. GetTransactionSettings yields a TransactionSettings ID, which
' GetTransSettingsLoggingFileter then maps through a time zone schedule to the on or off logging
' settings.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports ChilkatP9
Imports System.Timers
Imports AuroraAudits
Imports System.Security.Permissions
Imports System.Data.Common

Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

#Region "Properties"
    'Gen2 Interrogation Types
    ' B is reader modes
    ' A is for Analogue Inputs
    'R is for Tz status
#End Region

#Region "Update Statii"

    ''' <summary>
    ''' Maps each character of a positional reply onto the IOCB that has the matching Number. The
    ''' IOCB whose Number is n reads character n of Answer, counting from 1, so Number must be 1 or
    ''' more. Type selects the decoding, and any Type other than 0 or 1 leaves every row without a
    ''' command, so nothing is written. For Type 0, a Number past the end of Answer yields an empty
    ''' character, which matches no case, so that row is skipped.
    ''' </summary>
    Public Sub UpdateIOCBStatus(ByVal Panel_ID As Guid, ByVal Answer As String, ByVal Type As Integer, Optional ByVal SIAnswer As String = Nothing)
        Dim thiscommand As String                       'SQL Server command to use

        'Get all devices connected to the pump
        command = DAL.Common.GetNewCommand("SELECT IOCB.ID, IOCB.Number FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = @Type ORDER BY IOCB.Number", DAL.Common.GetNewConnection)
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, Type))
        ' command and adapter are class-level fields that UpdateReaderMode also sets. Fill opens
        ' the closed connection itself and closes it again afterwards.
        adapter.SelectCommand = command
        Dim ciom As New Data.DataTable
        adapter.Fill(ciom)

        For Each ciomrow As DataRow In ciom.Rows

            ' Reset for every row so that a row whose character matches no case is skipped by the
            ' check below, instead of rerunning the previous row's update.
            thiscommand = ""

            Select Case Type

                Case 0
                    'NORMAL STATUII
                    Select Case Mid(Answer, ciomrow("Number"), 1)
                        ' Every Type 0 letter sets Status 4. A and F give ArmedStatus 2, while T
                        ' and O give ArmedStatus 1. A and T give reason 3, while F and O give
                        ' reason 2.
                        Case "A" 'ARMED
                            thiscommand = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "T" 'Timed ON
                            thiscommand = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "F"
                            thiscommand = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "O" 'OFF
                            thiscommand = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    End Select

                Case 1
                    ' Type 1 combines two replies. Answer gives a base Status: 0 gives 4, 1 gives
                    ' 2, and anything else leaves 0. The SIAnswer character at the same position
                    ' then sets ArmedStatus and the reason, and may override Status.
                    Dim thisstatus As Integer = 0

                    Select Case Mid(Answer, ciomrow("Number"), 1)
                        Case "0"
                            thisstatus = 4
                        Case "1"
                            thisstatus = 2
                    End Select

                    'Secure Image Tags
                    Select Case Mid(SIAnswer, ciomrow("Number"), 1)
                        ' B and D force Status 1 whatever Answer held. Example: Answer character 0
                        ' with SIAnswer A writes Status 4, ArmedStatus 1, reason 3, while the same
                        ' Answer with SIAnswer B writes Status 1, ArmedStatus 2, reason 2.
                        Case "B" 'AUTHORISATION - STAFF
                            thisstatus = 1
                            thiscommand = "UPDATE DeviceStatus SET Status = '" & thisstatus & "', ArmedStatus = 2, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "X" 'AUTHORISATION - CUSTOMER
                            thiscommand = "UPDATE DeviceStatus SET Status = '" & thisstatus & "', ArmedStatus = 2, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        Case "D" 'DEFENDED DEFUN   (ARMED FULL)
                            thisstatus = 1
                            thiscommand = "UPDATE DeviceStatus SET Status = '" & thisstatus & "', ArmedStatus = 1, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID"
                        Case "A"   'ARMED  (FULL)
                            thiscommand = "UPDATE DeviceStatus SET Status = '" & thisstatus & "', ArmedStatus = 1, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                        ' Reached for any other letter, and also when SIAnswer is omitted or
                        ' shorter than Number. As a result every Type 1 row gets an update, here
                        ' with ArmedStatus and reason both 0.
                        Case Else 'UNKNOWN NOT ARMED OR DEFENDED
                            thiscommand = "UPDATE DeviceStatus SET Status = '" & thisstatus & "', ArmedStatus = 0, ArmedStatusReason = 0, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    End Select
                Case Else

            End Select

            ' Each device row with a command opens its own connection and runs one update.
            If thiscommand <> "" Then
            Using thiscn As DbConnection = DAL.Common.GetNewConnection
                Using thiscm As DbCommand = DAL.Common.GetNewCommand(thiscommand, thiscn)
                    thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@IOCB_ID", DbDataType.UniqueIdentifier, 16, ciomrow("ID")))
                    ' The UTC timestamp is taken separately for each row, so rows updated in one
                    ' call can carry slightly different times.
                    thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, Date.UtcNow))

                    thiscn.Open()

                    thiscm.ExecuteNonQuery()
                    thiscn.Close()
                End Using
            End Using
            End If
        Next

    End Sub

    Public Sub UpdateTimeZoneStatus(ByVal thistimezone As Guid, ByVal thisstatus As Integer, ByVal Panel_ID As Guid)
        ' Any error, including a failed connection or update, jumps to fin and the method returns
        ' silently, so the caller cannot tell whether the status was stored.
        On Error GoTo fin

        Using cn As DbConnection = DAL.Common.GetNewConnection
            ' Only changes an existing row for this panel and time zone. When no such row exists,
            ' nothing is inserted.
            Using cm As DbCommand = DAL.Common.GetNewCommand("UPDATE TimeZoneStatus SET TimeZoneStatus.Status = @Status WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID ", cn)
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, thistimezone))
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, thisstatus))

                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
fin:
    End Sub

    ''' <summary>
    ''' Expects Answer as two comma-separated counts, active credentials first and inactive second,
    ''' and throws when there are fewer than two fields. Example: 120,7 stores 120 in
    ''' DefaultArmedStatus and 7 in TroubleStatus on the panel's own DeviceStatus row.
    ''' </summary>
    Public Sub UpdatePanelCardCount(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim thisstatus As String = Answer
        Dim reply() As String = Split(thisstatus, ",")
        Dim comm As String = "UPDATE DeviceStatus SET DefaultArmedStatus = @ActiveCredentials, TroubleStatus = @InactiveCredentials WHERE Device_ID = @Device_ID "

        Using cn As DbConnection = DAL.Common.GetNewConnection
            Using cm As DbCommand = DAL.Common.GetNewCommand(comm, cn)
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@ActiveCredentials", DbDataType.Int, 4, reply(0)))
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@InactiveCredentials", DbDataType.Int, 4, reply(1)))
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads two comma-separated values and compares each numerically with 128. If either value is
    ''' 128 or more, the panel's ArmedStatus becomes 2; otherwise it becomes 3. Example: 130,5 gives
    ''' 2, and 5,7 gives 3.
    ''' </summary>
    Public Sub UpdateLockDownStatus(ByVal Panel_ID As Guid, ByVal Answer As String)

        Dim thisstatus As String = Answer

        Dim reply() As String = Split(thisstatus, ",")
        Dim comm As String

        ' Or evaluates both sides, so both fields must be present even when the first already
        ' reaches 128.
        If reply(0) >= 128 Or reply(1) >= 128 Then
            comm = "UPDATE DeviceStatus SET ArmedStatus = 2 WHERE Device_ID = @Panel_ID "
        Else
            comm = "UPDATE DeviceStatus SET ArmedStatus = 3 WHERE Device_ID = @Panel_ID "
        End If
        Using cn As DbConnection = DAL.Common.GetNewConnection
            Using cm As DbCommand = DAL.Common.GetNewCommand(comm, cn)
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Gives each reader on the panel the reply character at its position in Number order. The
    ''' first reader row reads character 1, the second reads character 2, and so on, whatever the
    ''' Number values themselves are. Example: with three readers and Answer 21, the first reader
    ''' gets 2, the second gets 1, and the third is left unchanged.
    ''' </summary>
    Public Sub UpdateReaderMode(ByVal Panel_ID As Guid, ByVal Answer As String)

        ' Trimming stops leading spaces from shifting every position.
        Answer = Answer.Trim
        command = DAL.Common.GetNewCommand("SELECT Reader.ID, Reader.Number FROM Reader WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number", DAL.Common.GetNewConnection)
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim rows As New Data.DataTable
        adapter.Fill(rows)

        Dim i As Integer = 1    'position in the answer
        Using cn As DbConnection = DAL.Common.GetNewConnection
            ' One connection and one command serve all readers. The parameters are created once
            ' here, and only their values change for each row.
            Using cm As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET Status = @Status, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Reader_ID ", cn)
                cm.Parameters.Add(DAL.Common.CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16))
                cm.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                cm.Parameters.Add(DAL.Common.CreateParameter("@Status", DbDataType.Int, 4))



                cn.Open()

                For Each thetransdatasettingsrow As DataRow In rows.Rows
                    ' An empty result means the reply is shorter than the reader list, so the
                    ' remaining readers keep their stored status. i still advances for every row.
                    If Mid(Answer, i, 1) <> "" Then
                        cm.Parameters("@Reader_ID").Value = thetransdatasettingsrow("ID")
                        cm.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                        cm.Parameters("@Status").Value = Mid(Answer, i, 1)
                        cm.ExecuteNonQuery()
                    End If
                    i += 1
                Next
                cn.Close()
            End Using
        End Using

    End Sub


#End Region

#Region "Pump Command Building"


#End Region

#Region "Examine Remote Output Change"

    ''' <summary>
    ''' Sets ArmedStatusReason to 5 for the devices each branch covers, then requests the status
    ''' groups that fit the ACU type. The branches are tested in order, so a value of 3 or less
    ''' always takes the first branch, even if it equals one of the SETPANEL constants.
    ''' </summary>
    Public Sub GetAllDeviceStatus(ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ACUType As Integer)

        '-------------------------------------------------------------------------------
        ' This function will interrogate all the sum descriptors of the status messgaes
        '-------------------------------------------------------------------------------
        Dim contents As String = ""
        ' Holds each UPDATE text in turn. contents and line start empty and are passed to every
        ' CreatePackage call.
        Dim thiscommand As String = Nothing
        Dim line As String = Nothing                    'Arguemnt of command to send
        'DM787 DOOR ALARMS AND WARNINGS SET TO UNKNOWN AFTER RECONNECTING TO PANEL (TFS 5416)
        'go through all device connected to the panel and set Armed Status Reason to 5 'unknown'

        If ACUType <= 3 Then

            Using thiscn As DbConnection = DAL.Common.GetNewConnection()
                thiscn.Open()

                'clear door statuses
                thiscommand = "UPDATE DeviceStatus " _
            & "SET ArmedStatusReason = 5 " _
            & "FROM DeviceStatus " _
            & "INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID " _
            & "WHERE Door.Panel_ID = @Panel_ID "

                ' A single command runs three updates. Only CommandText changes between them, and
                ' the @Panel_ID parameter added here stays bound for the input and aux updates.
                Using thiscm As DbCommand = DAL.Common.GetNewCommand(thiscommand, thiscn)
                    thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    thiscm.ExecuteNonQuery()

                    'clear input statuses
                    thiscommand = "UPDATE DeviceStatus " _
                & "SET ArmedStatusReason = 5 " _
                & "FROM DeviceStatus " _
                & "INNER JOIN Input ON Input.ID = DeviceStatus.Device_ID " _
                & "WHERE Input.Panel_ID = @Panel_ID "
                    thiscm.CommandText = thiscommand

                    thiscm.ExecuteNonQuery()

                    'clear aux statuses
                    thiscommand = "UPDATE DeviceStatus " _
                & "SET ArmedStatusReason = 5 " _
                & "FROM DeviceStatus " _
                & "INNER JOIN AuxiliaryOutput ON AuxiliaryOutput.ID = DeviceStatus.Device_ID " _
                & "WHERE AuxiliaryOutput.Panel_ID = @Panel_ID "
                    thiscm.CommandText = thiscommand

                    thiscm.ExecuteNonQuery()

                End Using

                thiscn.Close()
            End Using


            ' The status groups are requested only after the resets above have run. The numeric
            ' arguments are passed as they stand.
            CreatePackage(DOOR_STATUS, 769, 0, 8, contents, line, Panel_ID, Site_ID) 'door locked/unlocked
            CreatePackage(READERACCESS_STATUS, 4624, 0, 8, contents, line, Panel_ID, Site_ID) 'Reader Access Modes
            CreatePackage(AI_STATUS, 160, 0, 4, contents, line, Panel_ID, Site_ID)  'AI STATUS

            CreatePackage(AUXOUTPUT_STATUS, 1712, 0, 2, contents, line, Panel_ID, Site_ID)     'ECU Output change

            ' ACU types of 1 or lower also have their IOCB statuses reset, on a fresh connection,
            ' and then request IOCB output and input status.
            If ACUType <= 1 Then

                'clear iocb statuses
                thiscommand = "UPDATE DeviceStatus " _
                & "SET ArmedStatusReason = 5 " _
                & "FROM DeviceStatus " _
                & "INNER JOIN IOCB ON IOCB.ID = DeviceStatus.Device_ID " _
                & "WHERE IOCB.Panel_ID = @Panel_ID "

                Using thiscn As DbConnection = DAL.Common.GetNewConnection()
                    Using thiscm As DbCommand = DAL.Common.GetNewCommand(thiscommand, thiscn)
                        thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        thiscn.Open()
                        thiscm.ExecuteNonQuery()
                        thiscn.Close()
                    End Using
                End Using

                CreatePackage(IOCBOUTPUT_STATUS, 9632, 0, 64, contents, line, Panel_ID, Site_ID)    'IOCB output status
                CreatePackage(IOCBINPUT_STATUS, 6848, 0, 8, contents, line, Panel_ID, Site_ID)    'IOCB Input Status
            End If

        ElseIf ACUType = 4 Or ACUType = 5 Then
            'clear floor statuses
            thiscommand = "UPDATE DeviceStatus " _
            & "SET ArmedStatusReason = 5 " _
            & "FROM DeviceStatus " _
            & "INNER JOIN Floor ON Floor.ID = DeviceStatus.Device_ID " _
            & "INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID " _
            & "INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID " _
            & "WHERE ECU.Panel_ID = @Panel_ID"

            ' Floors are not linked to the panel directly. The join reaches them through
            ' BankFloors and the ECUs of each bank, so only floors in banks that have an ECU on
            ' this panel are reset.
            Using thiscn As DbConnection = DAL.Common.GetNewConnection()
                Using thiscm As DbCommand = DAL.Common.GetNewCommand(thiscommand, thiscn)
                    thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    thiscn.Open()
                    thiscm.ExecuteNonQuery()
                    thiscn.Close()
                End Using
            End Using

            ' Types 4 and 5 request only the aux output group, with different arguments from the
            ' first branch.
            CreatePackage(AUXOUTPUT_STATUS, 918, 0, 5, contents, line, Panel_ID, Site_ID)     'ECU Output change
        ElseIf ACUType = SETPANEL_ACUNAME OrElse ACUType = SETPANEL_DOORNAMES Then

            'clear door statuses
            thiscommand = "UPDATE DeviceStatus " _
        & "SET ArmedStatusReason = 5 " _
        & "FROM DeviceStatus " _
        & "INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID " _
        & "WHERE Door.Panel_ID = @Panel_ID "

            Using thiscn As DbConnection = DAL.Common.GetNewConnection()
                Using thiscm As DbCommand = DAL.Common.GetNewCommand(thiscommand, thiscn)
                    thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    thiscn.Open()
                    thiscm.ExecuteNonQuery()
                    thiscn.Close()
                End Using
            End Using

            CreatePackage(DOOR_STATUS, 769, 0, 8, contents, line, Panel_ID, Site_ID)     'Door locked/unlocked

        End If

        ' TZ status is requested after every branch above. Any other ACU type gets no reset and no
        ' request at all.
        If ACUType <= 5 OrElse ACUType = SETPANEL_ACUNAME OrElse ACUType = SETPANEL_DOORNAMES Then
            CreatePackage(TZ_STATUS, 512, 2, 32, contents, line, Panel_ID, Site_ID)      'TZ status
        End If

    End Sub


    'Each device has its own list of which transactions land on the operator screen and which are just logged.
    'These are called transaction settings.  There is a default list depending on the device.
    'If the list is changed it is changed on a device single device basis.  T
    'though complicated to implement as this system needs to get these details from the SQL server
    'It is designed to deal with site wide changes quickly
    'It attempts to use local copies of stuff so that it does not invoke lots of SQL server traffic
    'The date (and time) checking logic is sit as part of each device communications request
    'So any changes to the transaction log are made at that time
    'The default (if not specified for a particular device)
    'is to just log ALL transactions on the screen

    Public Shared Function GetTransactionSettings(ByVal Device_ID As Guid, ByVal TransType As Integer) As Guid

        Using thiscn As DbConnection = DAL.Common.GetNewConnection
            Dim comm As String = Nothing
            ' For the listed types, Device_ID is treated as a reader ID, and the settings are
            ' taken from the door joined to it through DoorReaders. Every other type is looked up
            ' on Device_ID itself. The door subquery must return at most one row, because SQL
            ' Server raises an error when a scalar subquery returns several.
            Select Case TransType
                Case 1, _
                    2, _
                    24 To SETPANEL_FACILITYCODES, _
                    39, _
                    61, _
                    79, _
                    80 To PULSE_BRKSDENIED, _
                    158
                    ' NOLOCK reads without waiting on concurrent writers, so the result can
                    ' reflect uncommitted changes.
                    comm = "SELECT DeviceTransaction.TransactionSettings_ID " _
                & "FROM DeviceTransaction WITH (NOLOCK) " _
                & "INNER JOIN TransactionSettings WITH (NOLOCK) ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " _
                & "WHERE DeviceTransaction.Device_ID = (SELECT Door.ID FROM Door WITH (NOLOCK) INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Door_ID = Door.ID WHERE DoorReaders.Reader_ID = @Device_ID ) " _
                & "AND DeviceTransaction.TransactionType = @TransType " _
                & "AND TransactionSettings.Active = 1 "
                    'And Transactions are disabled if they are "INACTIVE"
                Case Else
                    comm = "SELECT DeviceTransaction.TransactionSettings_ID " _
           & "FROM DeviceTransaction WITH (NOLOCK) " _
           & "INNER JOIN TransactionSettings WITH (NOLOCK) ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " _
           & "WHERE DeviceTransaction.Device_ID = @Device_ID " _
           & "AND DeviceTransaction.TransactionType = @TransType " _
           & "AND TransactionSettings.Active = 1 "
                    'And Transactions are disabled if they are "INACTIVE"
            End Select
            Using thiscm As DbCommand = DAL.Common.GetNewCommand(comm, thiscn)
                thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))
                thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, TransType))
                thiscn.Open()


                Using thisdr = thiscm.ExecuteReader
                    ' Only the first matching row is used. When no row matches, the function
                    ' returns Nothing, which for a Guid return type is Guid.Empty, and the Using
                    ' blocks dispose the connection on either return path.
                    If thisdr.HasRows Then
                        thisdr.Read()
                        Return thisdr("TransactionSettings_ID")
                    End If
                End Using

                thiscn.Close()
                Return Nothing

            End Using
        End Using


    End Function


    ''' <summary>
    ''' Picks the logging settings that apply to a transaction at TransDate. It reads the
    ''' LoggingFilter for the settings ID, then returns either the On or the Off settings from
    ''' GetLoggingSettings according to the time zone schedule. It returns the string N when no
    ''' filter with a time zone exists. The return type is Object because the result is either what
    ''' GetLoggingSettings returns or that string.
    ''' </summary>
    Public Function GetTransSettingsLoggingFileter(ByVal TransSetting_ID As Guid, ByVal TransDate As Date, ByVal Site_ID As Guid, ByVal Panel_ID As Guid) As Object
        Dim TimeZone_ID As Guid = Guid.Empty
        Dim LoggingSettingsOn_ID As Guid = Guid.Empty
        Dim LoggingSettingsOff_ID As Guid = Guid.Empty
        Using thiscn As DbConnection = DAL.Common.GetNewConnection
            Using thiscm As DbCommand = DAL.Common.GetNewCommand("SELECT LoggingFilter.TimeZone_ID, LoggingFilter.LoggingSettingsOn_ID, LoggingFilter.LoggingSettingsOff_ID FROM LoggingFilter WITH (NOLOCK) WHERE LoggingFilter.TransactionSettings_ID = @TransSetting_ID ", thiscn)
                thiscm.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransSetting_ID", DbDataType.UniqueIdentifier, 16, TransSetting_ID))
                thiscn.Open()
                Using thisdr As DbDataReader = thiscm.ExecuteReader
                    If thisdr.HasRows Then
                        ' When several filters share the settings ID, the loop leaves the last row
                        ' read in the three variables.
                        Do While thisdr.Read()
                            TimeZone_ID = thisdr("TimeZone_ID")
                            LoggingSettingsOn_ID = thisdr("LoggingSettingsOn_ID")
                            LoggingSettingsOff_ID = thisdr("LoggingSettingsOff_ID")
                        Loop
                    End If
                End Using
                thiscn.Close()
            End Using
        End Using

        If Not TimeZone_ID = Guid.Empty Then
            ' This fixed time zone ID selects the On settings without consulting any schedule.
            If TimeZone_ID = New Guid("846E966E-2400-2400-2400-2400846E966E") Then
                Return GetLoggingSettings(LoggingSettingsOn_ID)
            Else
                ' Otherwise ScheduleOn decides, from the transaction's date, site and panel,
                ' whether the On or Off settings apply.
                If ScheduleOn(TimeZone_ID, TransDate, Site_ID, Panel_ID) Then
                    'Check the time zone determine whether to ignore the reader or not.
                    Return GetLoggingSettings(LoggingSettingsOn_ID)
                Else
                    Return GetLoggingSettings(LoggingSettingsOff_ID)
                End If
            End If
        Else
            ' Reached when no filter row exists or when its TimeZone_ID is empty.
            Return "N"
        End If
    End Function

#End Region

End Class
