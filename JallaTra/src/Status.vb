' Polls panels over a serial or network link and writes what they report into the database.
' GetStatus opens the port set on a Panel and has CheckStatus send a status request and turn the
' short reply into flags on that Panel. It then counts failed polls in ErrorCount, writes
' comm-error, connection-lost and connection-restored alarm rows, and updates DeviceStatus. The
' Poll functions share one exchange: build a download package, send it, receive and verify the
' reply, then decode its bytes into a per-device character string in Answer. The Update methods
' take such strings and write ArmedStatus or Status per door, input, output, floor, reader, time
' zone or IOCB row. GetAllDeviceStatus marks devices with ArmedStatusReason 5 and queues the
' requests that refresh them, and UpdateDeviceStatus writes only the columns it is given.
Imports System.Data.Common

Friend Class Status
    ''' <summary>
    ''' Sends one status request for P and records the reply in P.HasAlarms, P.HasTransactions,
    ''' P.GotStatusResponse and possibly P.TransactionLength. The three flags are cleared first, so
    ''' a dropped socket, failed send or receive, empty reply or rejected reply all leave them
    ''' False. GetStatus reads GotStatusResponse afterwards to decide whether this poll counts as a
    ''' comms error.
    ''' </summary>
    Private Shared Sub CheckStatus(ByRef P As Panel)
        P.HasAlarms = False
        P.HasTransactions = False
        P.GotStatusResponse = False

        ' The opcode depends on Parent.IsCYVORIA. VerifyData below is given the same choice, and
        ' the two must stay in step.
        Dim SendString As String = PackagesComm.GsAssembleDataPackage(If(P.Parent.IsCYVORIA, CInt(JallaTra.Enums.OptCodes.CYVORIA_Module_Status), CInt(JallaTra.Enums.OptCodes.Panel_Status)), P.Serial, String.Empty)
        ' StartTime is passed to ReceiveDataPkg and then to VerifyData, which pair the reply with
        ' the time the wait began.
        Dim StartTime As Long
        ' On a network link whose socket has dropped, the method returns with GotStatusResponse
        ' still False, so GetStatus counts the poll as a failure.
        If SharedValues.usingnic AndAlso Not SharedValues.Socket.Connected Then Return
        If Not PackagesComm.Senddata(SendString) Then Exit Sub
        ' The same variable that held the outgoing request is handed to ReceiveDataPkg, and from
        ' here on its content is read as the reply.
        If Not PackagesComm.ReceiveDataPkg(SendString, StartTime) Then Exit Sub
        ' An empty reply ends the poll with every flag still False.
        If Len(SendString) <= 0 Then Exit Sub
        ' Result stays False unless VerifyData sets it, and a True value rejects the reply below.
        Dim Result As Boolean = False
        PackagesComm.VerifyData(SendString, StartTime, If(P.Parent.IsCYVORIA, JallaTra.Enums.OptCodes.CYVORIA_Module_Status, JallaTra.Enums.OptCodes.Panel_Status), Result)

        'Message was invalid so ignore
        If Result Then Exit Sub

        'T = True i.e. an alarm is present
        'F = False an alarm is not present
        If Not (Mid(SendString, 1, 1) = "F" Or Mid(SendString, 1, 1) = "T") Then Exit Sub

        ' This is the only place GotStatusResponse becomes True, and only when the reply starts
        ' with T or F. GetStatus uses it to reset ErrorCount and to refresh LastPolled.
        P.GotStatusResponse = True

        ' Example: a reply of "TF" sets HasAlarms True and leaves HasTransactions False.
        If Mid(SendString, 1, 1) = "T" Then P.HasAlarms = True

        ' A one-character reply makes Mid return an empty string here, so HasTransactions stays
        ' False.
        If Mid(SendString, 2, 1) = "T" Then P.HasTransactions = True

        ' The third byte is optional. A value of 1 sets TransactionLength to 34. Any other value,
        ' or a reply of only two characters, leaves TransactionLength as it was, because it is not
        ' cleared at the top.
        If SendString.Length >= 3 Then
            If Utils.AscB(Mid(SendString, 3, 1)) = 1 Then P.TransactionLength = 34
        End If

    End Sub

    ''' <summary>
    ''' Opens the panel's port, polls it through CheckStatus, and keeps the comms-error count and
    ''' the DeviceStatus row up to date. A panel whose Status is not Connected goes through the
    ''' counting and alarm branch. A Connected panel that answers only has LastPolled refreshed. A
    ''' Connected panel that does not answer matches neither branch, so nothing is counted or
    ''' written for it.
    ''' </summary>
    Public Shared Sub GetStatus(ByRef P As Panel)
        ' Because of On Error Resume Next, a runtime error in opening a port or in a database call
        ' moves on to the next statement. The remaining steps still run, and no exception reaches
        ' the caller.
        On Error Resume Next

        Dim sqlSetString As String = Nothing
        Dim sqlFieldString As String = Nothing

        ' For connection types other than Serial and Network, no port is opened before CheckStatus
        ' runs.
        Select Case P.ConnectionType
            Case Enums.ConnectionType.Serial
                Commands.OpenComPort(P.Port, P.PortSpeed, P.Site_ID)
            Case Enums.ConnectionType.Network
                Commands.OpenNICPort(P.IP, P.Site_ID, P.Port)
        End Select

        ' CheckStatus must run before the branches below, because they read the GotStatusResponse
        ' flag that it sets.
        CheckStatus(P)

        If P.Status <> Enums.Status.Connected Then

            If Not P.GotStatusResponse Then

                ' Each missed poll adds one. The alarm blocks test for the exact values 10 and 20,
                ' so each fires once per run of failures, as long as the count is held at 20
                ' further down.
                P.ErrorCount += 1

                ' Send alarm if the panel is having comm troubles
                If P.ErrorCount = 10 Then
                    ' Writes a TransType 99 row with an id generated by the database. The other
                    ' column values are fixed literals shared with the 98 and 97 rows below, and
                    ' only TransType differs between the three.
                    Dim sqlAlarmString As String = "INSERT INTO Alarm " & "(ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) VALUES " & "(NEWID(), @Site_ID, @Panel_ID, 99, @DateTime, 'N', 1, 6, @Device_Number)"
                    ' The time is taken once, so the alarm row and the output-module message carry
                    ' the same UTC timestamp.
                    Dim currentTime As Date = Date.UtcNow

                    Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                        Using MyCommand As DbCommand = DAL.Common.GetNewCommand(sqlAlarmString, MyConnection)

                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                            ' The timestamp is passed as text formatted to whole seconds, so a
                            ' time of 13:05:07.900 is stored as 13:05:07.
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(currentTime, "yyyy-MM-dd HH:mm:ss")))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, P.Number))

                            MyConnection.Open()

                            MyCommand.ExecuteNonQuery()
                            MyConnection.Close()
                        End Using
                    End Using

                    ' The output module is told only when its PanelCommError setting is on. It
                    ' gets the same code 99 and timestamp as the database row, with the panel's
                    ' name, ids and site details.
                    If P.Parent.OutputModuleSettings.PanelCommError Then
                        P.Parent.OutputModuleSettings.Send(99, currentTime, P.Number, P.Name, Nothing, P.ID, P.Name, P.Site_ID, P.SiteCustomID, P.SiteName, Guid.Empty, String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty)
                    End If

                ElseIf P.ErrorCount = 20 Then
                    ' The twentieth consecutive failure writes a TransType 98 row with the same
                    ' shape as the 99 row, and it is gated by the PanelConnectionLost setting.
                    Dim currentTime As Date = Date.UtcNow
                    'Add connection lost alarm on 20 errors
                    Dim sqlAlarmString As String = "INSERT INTO Alarm " & "(ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) VALUES " & "(NEWID(), @Site_ID, @Panel_ID, 98, @DateTime, 'N', 1, 6, @Device_Number)"
                    Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                        Using MyCommand As DbCommand = DAL.Common.GetNewCommand(sqlAlarmString, MyConnection)

                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(currentTime, "yyyy-MM-dd HH:mm:ss")))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, P.Number))

                            MyConnection.Open()

                            MyCommand.ExecuteNonQuery()
                            MyConnection.Close()
                        End Using
                    End Using

                    If P.Parent.OutputModuleSettings.PanelConnectionLost Then
                        P.Parent.OutputModuleSettings.Send(98, currentTime, P.Number, P.Name, Nothing, P.ID, P.Name, P.Site_ID, P.SiteCustomID, P.SiteName, Guid.Empty, String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty)
                    End If
                End If

                'Change the panel status to "Not communicating" if necessary
                If P.Status <> JallaTra.Enums.Status.NoApplicationReady AndAlso P.ErrorCount >= 20 Then
                    ' The first time the count reaches 20, the database Status is set to the
                    ' literal 2 while the in-memory Status becomes NoApplicationReady. After that
                    ' the Status check skips this block, so the fragment is added only once.
                    sqlSetString = ", Status = 2"
                    P.Status = JallaTra.Enums.Status.NoApplicationReady
                    P.ErrorCount = 20
                End If

                Rem ^ we stop the error count at 20
                If P.ErrorCount > 20 Then
                    ' This keeps the count at 20. Example: at 20 a new failure makes 21, which
                    ' matches neither 10 nor 20, so no alarm repeats, and then it is cut back to
                    ' 20.
                    P.ErrorCount = 20
                End If

            Else

                ' This branch runs when a reply arrived while Status is not Connected. It builds
                ' ", Status = n" from the numeric value of Connected. Only the database column
                ' changes here, and P.Status itself is left as it was.
                If P.Status <> JallaTra.Enums.Status.Connected Then

                    sqlSetString = ", Status = " & CStr(JallaTra.Enums.Status.Connected)

                End If

                'Add connection restored alarm after 20 errors
                If P.ErrorCount >= 20 Then
                    ' The restored alarm (TransType 97) is written only if the count had reached
                    ' 20, that is, after a lost alarm. A recovery at count 10 to 19 writes no
                    ' alarm.
                    Dim currentTime As Date = Date.UtcNow
                    Dim sqlAlarmString As String = "INSERT INTO Alarm " & "(ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) VALUES " & "(NEWID(), @Site_ID, @Panel_ID, 97, @DateTime, 'N', 1, 6, @Device_Number)"
                    Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                        Using MyCommand As DbCommand = DAL.Common.GetNewCommand(sqlAlarmString, MyConnection)

                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, P.Site_ID))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(currentTime, "yyyy-MM-dd HH:mm:ss")))
                            MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, P.Number))

                            MyConnection.Open()

                            MyCommand.ExecuteNonQuery()
                            MyConnection.Close()
                        End Using
                    End Using

                    If P.Parent.OutputModuleSettings.PanelConnectionRestored Then
                        P.Parent.OutputModuleSettings.Send(97, currentTime, P.Number, P.Name, Nothing, P.ID, P.Name, P.Site_ID, P.SiteCustomID, P.SiteName, Guid.Empty, String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty)
                    End If
                End If
                ' A successful reply resets the count and adds a LastPolled assignment to the
                ' update below.
                P.ErrorCount = 0
                sqlFieldString = ", LastPolled = @LastPolled "
            End If

            Using Connection As DbConnection = DAL.Common.GetNewConnection
                ' The three placeholders are the error count (NULL when zero), the LastPolled
                ' fragment and the Status fragment. Each fragment starts with a comma, so a
                ' missing one leaves only blanks. Example: a fifth failure gives "SET
                ' CommsErrorCount = 5 ...". A recovery after 20 failures gives "SET
                ' CommsErrorCount = NULL , LastPolled = @LastPolled , Status = n".
                Using Command As DbCommand = DAL.Common.GetNewCommand(String.Format("UPDATE DeviceStatus SET CommsErrorCount = {0} {1} {2} WHERE DeviceStatus.Device_ID = @Device_ID ", If(P.ErrorCount = 0, "NULL", P.ErrorCount.ToString), sqlFieldString, sqlSetString), Connection)
                    Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                    ' @LastPolled is added only when its fragment is in the text, which keeps the
                    ' parameters matched to the placeholders.
                    If sqlFieldString IsNot Nothing Then
                        Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastPolled", DbDataType.DateTime, 8, Format(Now.ToUniversalTime(), "yyyy-MM-dd HH:mm:ss")))
                    End If
                    Connection.Open()
                    Command.ExecuteNonQuery()
                    Connection.Close()
                End Using
            End Using

        ElseIf P.Status = JallaTra.Enums.Status.Connected AndAlso P.GotStatusResponse Then

            'Update LastPolled of the panel
            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                ' A Connected panel that answered only has LastPolled refreshed, and
                ' CommsErrorCount is left untouched.
                Using MyCommand As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET LastPolled = @DateTime WHERE DeviceStatus.Device_ID = @Panel_ID ", MyConnection)

                    MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, P.ID))
                    MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now.ToUniversalTime(), "yyyy-MM-dd HH:mm:ss")))

                    MyConnection.Open()

                    MyCommand.ExecuteNonQuery()
                    MyConnection.Close()
                End Using
            End Using

        End If
    End Sub

    ''' <summary>
    ''' Reads a memory block and turns up to the first eight reply bytes into a two-letter door code
    ''' each, "UK" or "LK", appended to Answer. It returns True only when the send, receive and
    ''' verification all succeed. Each failure path calls CancelPackage before returning False.
    ''' </summary>
    Public Shared Function PollDoorStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim StartTime As Long
        Dim ReturnFlag As Integer
        Dim K As Integer  ' loop variable
        Dim DoorByte As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)

        If PackagesComm.Senddata(PackageData) Then

            Rem receive and check for errors
            If PackagesComm.ReceiveDataPkg(PackageData, StartTime) Then

                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)

                ' ReturnFlag is an Integer used as a Boolean. Zero means VerifyData accepted the
                ' reply, and any other value skips the decoding.
                If Not ReturnFlag Then

                    ' Only the first eight bytes are decoded. A longer reply is cut off by the
                    ' exit below, and a shorter one yields fewer codes.
                    For K = 1 To CInt(Len(PackageData))

                        If K > 8 Then
                            Exit For
                        End If

                        DoorByte = Utils.AscB(Mid(PackageData, K, 1))

                        ' And binds tighter than Or, so this tests bit 128, bit 2 or bit 1.
                        ' Example: byte &H80 gives "UK", and byte &H04 gives "LK".
                        If DoorByte And 128 Or DoorByte And 2 Or DoorByte And 1 Then
                            ' Answer is appended to, not replaced, so the caller has to pass it
                            ' empty for the codes to start at position 1.
                            Answer &= "UK"
                        Else
                            Answer &= "LK"
                        End If

                    Next

                    ' Eight bytes give 16 characters, the width that UpdateDoorStatus reads two
                    ' characters at a time.
                    Answer = Utils.Padblank(16, Answer)

                    Return True
                End If

                ' This path is reached when VerifyData rejected the reply.
                PackagesComm.CancelPackage()
                Return False
            End If
        End If

        PackagesComm.CancelPackage()
        Return False
    End Function

    ''' <summary>
    ''' Reads output states and writes one character per output into Answer: "O" for a set bit and
    ''' "F" for a clear one. Which bytes and bits are used depends on MemoryLocation and PanelType.
    ''' Most layouts append to Answer, but types 4 and 5 replace it. A PanelType outside 0 to 5
    ''' leaves Answer unchanged and still returns True.
    ''' </summary>
    Public Shared Function PollAuxOutputStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String, ByVal PanelType As Integer) As Boolean
        Dim StartTime As Long
        Dim ReturnFlag As Integer
        Dim I As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)

        Dim Valid As Boolean = PackagesComm.Senddata(PackageData)
        ' The request is cleared once it is sent. If the receive step is skipped because the send
        ' failed, the length check below sees an empty value and fails the call.
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = PackagesComm.ReceiveDataPkg(PackageData, StartTime)
            If Not Valid Then
                ' -1 marks a failed receive, so the check below takes the cancel path.
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If
        End If

        ' Or is not short-circuit here. An empty reply or any nonzero flag makes the call invalid
        ' and cancels the package.
        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else
            ' Location 1716 reads all eight bits of the first byte, least significant bit first.
            ' Example: byte 5 gives "OFOFFFFF".
            If MemoryLocation = 1716 Then   ' ps2 low level
                For I = 0 To 7
                    ' Math.Pow returns a Double, which is converted to an integer mask for And. A
                    ' nonzero result counts as True.
                    If Utils.AscB(Mid(PackageData, 1, 1)) And Math.Pow(2, I) Then
                        Answer &= "O"
                    Else
                        Answer &= "F"
                    End If
                Next I
            Else
                ' Get panel status
                Select Case PanelType
                    ' Type 0 takes eight outputs from the second byte rather than the first.
                    Case 0
                        For I = 0 To 7
                            If Utils.AscB(Mid(PackageData, 2, 1)) And Math.Pow(2, I) Then
                                Answer &= "O"
                            Else
                                Answer &= "F"
                            End If
                        Next I
                    ' Type 1 takes outputs 1 to 4 from the high nibble of byte 1 and outputs 5 to
                    ' 8 from the low nibble of byte 2. Example: bytes &H30 and &H01 give
                    ' "OOFFOFFF".
                    Case 1
                        For I = 0 To 7
                            If I < 4 Then
                                If Utils.AscB(Mid(PackageData, 1, 1)) And Math.Pow(2, I + 4) Then
                                    Answer &= "O"
                                Else
                                    Answer &= "F"
                                End If
                            Else
                                If Utils.AscB(Mid(PackageData, 2, 1)) And Math.Pow(2, I - 4) Then
                                    Answer &= "O"
                                Else
                                    Answer &= "F"
                                End If
                            End If
                        Next I
                    ' Types 2 and 3 use bits 2 to 7 of the first byte, which gives six characters.
                    Case 2
                        For I = 2 To 7
                            If Utils.AscB(Mid(PackageData, 1, 1)) And Math.Pow(2, I) Then
                                Answer &= "O"
                            Else
                                Answer &= "F"
                            End If
                        Next I

                    Case 3
                        For I = 2 To 7
                            If Utils.AscB(Mid(PackageData, 1, 1)) And Math.Pow(2, I) Then
                                Answer &= "O"
                            Else
                                Answer &= "F"
                            End If
                        Next I

                    ' Types 4 and 5 build two 20-character strings that start all "F". Set bits of
                    ' byte 1 and byte 2 fill FirstAnswer positions 1 to 16, and the low nibble of
                    ' byte 3 fills 17 to 20. The high nibble of byte 3 fills SecondAnswer 1 to 4,
                    ' byte 4 fills 5 to 12 and byte 5 fills 13 to 20.
                    Case 4, 5
                        Dim FirstAnswer As String = New String("F", 20)
                        Dim SecondAnswer As String = New String("F", 20)
                        Dim Byte1 As Integer = Utils.AscB(Mid(PackageData, 1, 1))
                        Dim Byte2 As Integer = Utils.AscB(Mid(PackageData, 2, 1))
                        Dim Byte3 As Integer = Utils.AscB(Mid(PackageData, 3, 1))
                        Dim Byte4 As Integer = Utils.AscB(Mid(PackageData, 4, 1))
                        Dim Byte5 As Integer = Utils.AscB(Mid(PackageData, 5, 1))

                        For I = 0 To 7
                            If Byte1 And Math.Pow(2, I) Then
                                Mid(FirstAnswer, I + 1, 1) = "O"
                            Else
                                Mid(FirstAnswer, I + 1, 1) = "F"
                            End If
                            If Byte2 And Math.Pow(2, I) Then
                                Mid(FirstAnswer, I + 8 + 1, 1) = "O"
                            Else
                                Mid(FirstAnswer, I + 8 + 1, 1) = "F"
                            End If
                            If I < 4 Then
                                If Byte3 And Math.Pow(2, I) Then
                                    Mid(FirstAnswer, I + 16 + 1, 1) = "O"
                                Else
                                    Mid(SecondAnswer, I + 16 + 1, 1) = "F"
                                End If
                            ElseIf Byte3 And Math.Pow(2, I) Then
                                Mid(SecondAnswer, I - 4 + 1, 1) = "O"
                            Else
                                Mid(SecondAnswer, I - 4 + 1, 1) = "F"
                            End If
                            If Byte4 And Math.Pow(2, I) Then
                                Mid(SecondAnswer, I + 4 + 1, 1) = "O"
                            Else
                                Mid(SecondAnswer, I + 4 + 1, 1) = "F"
                            End If
                            If Byte5 And Math.Pow(2, I) Then
                                Mid(SecondAnswer, I + 12 + 1, 1) = "O"
                            Else
                                Mid(SecondAnswer, I + 12 + 1, 1) = "F"
                            End If
                        Next I
                        ' This replaces Answer with the 40-character result instead of appending
                        ' to it.
                        Answer = FirstAnswer & SecondAnswer
                End Select
            End If
        End If

        Return Valid
    End Function

    ''' <summary>
    ''' Runs the same download exchange and, on success, puts the raw verified reply into Answer.
    ''' Valid is an Integer: the Boolean from Senddata is stored as -1 for True or 0 for False, and
    ''' it is converted back on return, where any nonzero value is True.
    ''' </summary>
    Public Shared Function PollPanelTypeStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim StartTime As Long
        Dim Valid As Integer, ReturnFlag As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)
        Valid = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = CInt(PackagesComm.ReceiveDataPkg(PackageData, StartTime))
            ' CInt(True) is -1, so a zero result here means the receive failed.
            If Valid = 0 Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If

        End If

        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else
            ' No decoding is done, so the caller gets the reply bytes as received.
            Answer = PackageData
        End If

        Return Valid

    End Function

    ''' <summary>
    ''' Follows the same steps as PollPanelTypeStatus and returns the raw verified reply. Only the
    ''' memory location, amount and bank that the caller passes make the request different.
    ''' </summary>
    Public Shared Function PollEpromStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim StartTime As Long
        Dim Valid As Integer, ReturnFlag As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)
        Valid = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = CInt(PackagesComm.ReceiveDataPkg(PackageData, StartTime))
            If Valid = 0 Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If
        End If

        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else
            Answer = PackageData
        End If

        Return Valid

    End Function

    ''' <summary>
    ''' Decodes 64 reply bytes into a 64-character string, one letter per board position. Each
    ''' byte's hex text is matched against fixed lists for "T", "F" and "O". A zero byte, or any
    ''' value not listed, leaves the default "A". UpdateIOCBStatus reads these letters when Type is
    ''' 0.
    ''' </summary>
    Public Shared Function PollIOCBOutputStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim StartTime As Long
        Dim ReturnFlag As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)

        Dim Valid As Boolean = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = PackagesComm.ReceiveDataPkg(PackageData, StartTime)
            If Not Valid Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If

        End If

        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else
            ' Every position starts as "A", so a value not in the lists below is reported as "A".
            Answer = New String("A", 64)
            For I As Integer = 1 To 64
                ' Hex gives upper-case digits with no leading zero, so the case "0" matches only a
                ' zero byte. Example: &H34 gives "34", which maps to "T", and &H05 gives "5",
                ' which stays "A".
                Select Case Hex(Utils.AscB(Mid(PackageData, I, 1)))
                    Case "0"
                        Mid(Answer, I, 1) = "A" 'AD
                    Case "20", "30", "10", "28", "38", "18", "14", "34"
                        Mid(Answer, I, 1) = "T"
                    Case "40", "60", "50", "70", "54", "74", "68"
                        Mid(Answer, I, 1) = "F"
                    Case "80", "A0", "90", "B0", "94", "B4", "A8"
                        Mid(Answer, I, 1) = "O"
                End Select
            Next
        End If
        Return Valid
    End Function

    ''' <summary>
    ''' Builds an IOCB pulse package with MemoryAmount as its argument, sends it, and reports
    ''' whether CheckAck accepted the answer. Any PackageData passed in is overwritten before use.
    ''' </summary>
    Public Shared Function PulseIOCBOutput(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryAmount As Long) As Boolean
        PackageData = PackagesComm.gsAssembleDataPackageIOCB(JallaTra.Enums.OptCodes.PS3000_IOCB_Pulse, SerialNumber, MemoryAmount)
        If PackagesComm.Senddata(PackageData) Then
            Return PackagesComm.CheckAck()
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Expands every reply byte into eight "0" or "1" characters, most significant bit first, and
    ''' appends them to Answer. Example: &amp;HA0 gives "10100000". UpdateIOCBStatus with Type 1
    ''' reads this string by board number.
    ''' </summary>
    Public Shared Function PollIOCBInputStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim StartTime As Long
        ' False converts to 0 here, so the flag starts out meaning "accepted".
        Dim ReturnFlag As Integer = False
        Dim Valid As Boolean
        Dim t As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)

        If PackagesComm.Senddata(PackageData) Then
            PackageData = Nothing
            'receive and check for errors
            Valid = PackagesComm.ReceiveDataPkg(PackageData, StartTime)
            If Not Valid Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If
        Else
            PackageData = Nothing
        End If

        ' If the send failed, PackageData was cleared above, so this check cancels the package and
        ' returns False.
        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else
            Dim cLetter As Char
            For Each cLetter In PackageData
                For t = 7 To 0 Step -1
                    ' The shift selects bits from 7 down to 0, and any content already in Answer
                    ' stays in front of the new digits.
                    Answer += If((Utils.AscB(cLetter) And (1 << t)) <> 0, "1", "0")
                Next
            Next
        End If

        Return Valid
    End Function

    ''' <summary>
    ''' Reads either device states or locker states, depending on lockerstatus. Without
    ''' lockerstatus, it writes a 64-character string that UpdateIOCBStatus reads as SIAnswer. With
    ''' lockerstatus, it writes a 255-character string of "N" and "S".
    ''' </summary>
    Public Shared Function PollSIStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoyrAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String, ByRef lockerstatus As Boolean) As Boolean
        Dim StartTime As Long
        Dim ReturnFlag As Integer
        Dim K As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoyrAmount, MemoryBank)

        Dim Valid As Boolean = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = PackagesComm.ReceiveDataPkg(PackageData, StartTime)
            If Not Valid Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If
        End If

        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()

        ElseIf Not lockerstatus Then

            Answer = New String("A", 64)

            For K = 1 To CInt(64)
                ' And binds tighter than Or, so this tests bit 128 or bit 64. A byte with neither
                ' bit keeps "A". Both bits give "B", only bit 64 gives "X", and only bit 128 gives
                ' "D". Example: &HC0 gives "B", &H40 gives "X" and &H80 gives "D".
                If (Utils.AscB(Mid(PackageData, K, 1)) And 128 Or Utils.AscB(Mid(PackageData, K, 1)) And 64) Then
                    If (Utils.AscB(Mid(PackageData, K, 1)) And 64) Then
                        If (Utils.AscB(Mid(PackageData, K, 1)) And 128) Then
                            Mid(Answer, K, 1) = "B"
                        Else
                            Mid(Answer, K, 1) = "X"
                        End If
                    Else
                        Mid(Answer, K, 1) = "D"
                    End If
                End If
            Next

        Else

            ' All 255 positions start as "N". Only a byte of 255 changes its position to "S", and
            ' every other value leaves "N".
            Answer = New String("N", 255)

            For K = 1 To CInt(255)

                Select Case Utils.AscB(Mid(PackageData, K, 1))
                    Case 0
                        Mid(Answer, K, 1) = "N"
                    Case 255
                        Mid(Answer, K, 1) = "S"
                End Select

            Next

        End If

        Return Valid

    End Function

    ''' <summary>
    ''' Turns up to eight reply bytes into reader mode digits. Modes 0 and 1 become "0", 2 becomes
    ''' "1", and 3 becomes "2". Any other value appends nothing, so the later digits move left.
    ''' Example: bytes 1, 2, 9, 3 give "012". The result goes through Padblank at width 8, and
    ''' UpdateReaderMode stores each character as a reader Status.
    ''' </summary>
    Public Shared Function PollreaderaccessStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String) As Boolean
        Dim StartTime As Long
        Dim ReturnFlag As Integer
        Dim K As Integer, ModeOption As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)

        Dim Valid As Boolean = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = PackagesComm.ReceiveDataPkg(PackageData, StartTime)
            If Not Valid Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If
        End If

        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else

            For K = 0 To CInt(Len(PackageData)) - 1

                If K > 7 Then
                    Exit For
                End If

                ModeOption = Utils.AscB(Mid(PackageData, K + 1, 1))

                Select Case ModeOption

                    Case 0, 1
                        Answer &= "0"
                    Case 2
                        Answer &= "1"
                    Case 3
                        Answer &= "2"

                End Select

            Next

            Answer = Utils.Padblank(8, Answer)

        End If

        Return Valid

    End Function

    ''' <summary>
    ''' Combines bytes 1 and 3 into an input mask and bytes 2 and 4 into a relay mask with And. It
    ''' writes 8 input characters followed by 8 relay characters. A position starts as "A" and
    ''' becomes "D" when its bit is clear.
    ''' </summary>
    Public Shared Function PollAIStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef Answer As String, ByVal PanelType As Integer) As Boolean
        Dim StartTime As Long
        Dim ReturnFlag As Integer
        Dim I As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)

        Dim Valid As Boolean = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = PackagesComm.ReceiveDataPkg(PackageData, StartTime)
            If Not Valid Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If
        End If

        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else
            Dim AuxInputAnswer As String = New String("A", 8)
            Dim AuxRelayAnswer As String = New String("A", 8)
            Dim Masking As Integer
            ' Masking is 2, 8 or 16, and it is only compared below. Masking > 0 always holds, so
            ' CInt gives -1 (all bits) and the input bit alone decides. Masking > 8 holds only for
            ' 16. For PanelType 100 and 200, CInt gives 0 and every relay position becomes "D".
            Select Case PanelType
                Case 100
                    Masking = 2
                Case 200
                    Masking = 8
                Case Else
                    Masking = 16
            End Select

            ' A bit counts only if it is set in both bytes. Example: &H0F And &H05 gives &H05, so
            ' the inputs read "ADADDDDD".
            Dim AuxInput As Integer = Utils.AscB(Mid(PackageData, 1, 1)) And Utils.AscB(Mid(PackageData, 3, 1))
            Dim AuxRelay As Integer = Utils.AscB(Mid(PackageData, 2, 1)) And Utils.AscB(Mid(PackageData, 4, 1))

            For I = 0 To 7
                If (AuxInput And Math.Pow(2, I) And CInt(Masking > 0)) = 0 Then
                    Mid(AuxInputAnswer, I + 1, 1) = "D"
                End If
                If (AuxRelay And Math.Pow(2, I) And CInt(Masking > 8)) = 0 Then
                    Mid(AuxRelayAnswer, I + 1, 1) = "D"
                End If
            Next I
            Answer = AuxInputAnswer & AuxRelayAnswer
        End If
        Return Valid
    End Function

    Public Shared Function PollTZStatus(ByVal SerialNumber As String, ByVal PackageData As String, ByVal MemoryLocation As Long, ByVal MemoryAmount As Long, ByVal MemoryBank As Integer, ByRef tmpsvranswer As String) As Boolean
        Dim StartTime As Long
        Dim ReturnFlag As Integer
        Dim K As Integer, J As Integer, TzByte As Integer

        PackagesComm.CreateDownloadPackage(SerialNumber, PackageData, MemoryLocation, MemoryAmount, MemoryBank)

        Dim Valid As Boolean = PackagesComm.Senddata(PackageData)
        PackageData = Nothing

        If Valid Then
            'receive and check for errors
            Valid = PackagesComm.ReceiveDataPkg(PackageData, StartTime)
            If Not Valid Then
                ReturnFlag = -1
                PackageData = Nothing
            Else
                PackagesComm.VerifyData(PackageData, StartTime, Enums.OptCodes.Verify_Data, ReturnFlag)
            End If
        End If

        If Len(PackageData) = 0 Or ReturnFlag Then
            Valid = False
            PackagesComm.CancelPackage()
        Else

            ' 31 full bytes of 8 plus 6 bits of the last byte give 254 positions.
            tmpsvranswer = New String("F", 254)

            ' Bit J of byte K maps to position (K-1)*8+J+1. Example: byte 2, bit 3 is position 12,
            ' which UpdateTZStatus reads by TimeZoneNumber.
            For K = 1 To 32
                TzByte = Utils.AscB(Mid(PackageData, K, 1))
                Rem the last byte only holds 6 time zones
                For J = 0 To If(K = 32, 5, 7)
                    If TzByte And Math.Pow(2, J) Then
                        Mid(tmpsvranswer, ((K - 1) * 8) + J + 1, 1) = "O"
                    Else
                        Mid(tmpsvranswer, ((K - 1) * 8) + J + 1, 1) = "F"
                    End If
                Next
            Next

        End If

        Return Valid
    End Function

    ''' <summary>
    ''' Gives each door of the panel, in order of door number, the next two-character code from
    ''' Answer. "LK" sets ArmedStatus to 1, and anything else sets it to 2. The code is chosen by
    ''' row position, not by the door's Number value, so the third door reads characters 5 and 6
    ''' whatever its number is.
    ''' </summary>
    Public Shared Sub UpdateDoorStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim ModifiedDoor_IDs As DataTable = New DataTable
        Dim j As Integer

        Try
            Using SelectDoors As DbCommand = DAL.Common.GetNewCommand("SELECT Door.ID, Door.Number " & "FROM Door " & "WHERE Door.Panel_ID = @Panel_ID ORDER BY Door.Number")
                SelectDoors.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(SelectDoors, ModifiedDoor_IDs)
            End Using

            j = 1

            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                Using MyCommand As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @Door_ID ", MyConnection)

                    ' The parameters are created once, and their values are swapped for each row,
                    ' so one command and one open connection serve every door.
                    MyCommand.Parameters.Add(DAL.Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16))
                    MyCommand.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                    MyCommand.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                    MyConnection.Open()

                    For Each Door_Row As DataRow In ModifiedDoor_IDs.Rows
                        MyCommand.Parameters("@Door_ID").Value = Door_Row("ID")
                        MyCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                        ' A missing pair past the end of Answer makes Mid return less than "LK",
                        ' so that door gets 2.
                        MyCommand.Parameters("@ArmedStatus").Value = If(((Mid(Answer, j, 2) = "LK")), 1, 2)
                        MyCommand.ExecuteNonQuery()
                        j = j + 2
                    Next

                    MyConnection.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            ModifiedDoor_IDs.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sets ArmedStatus for each input of the panel from the character at that input's Number. "A"
    ''' sets 1 and anything else sets 2. A number past the end of Answer reads an empty string and
    ''' gets 2. A number of 0 or less makes Mid throw, and the Catch rethrows that.
    ''' </summary>
    Public Shared Sub UpdateInputStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim ModifiedInput_IDs As DataTable = New DataTable

        Try

            Using MyCommand As DbCommand = DAL.Common.GetNewCommand("SELECT Input.ID, Input.Number " & "FROM Input " & "WHERE Input.Panel_ID = @Panel_ID ORDER BY Input.Number")
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(MyCommand, ModifiedInput_IDs)
            End Using

            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                Using UpdateDeviceStatusParent As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @Input_ID ", MyConnection)

                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@Input_ID", DbDataType.UniqueIdentifier, 16))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                    MyConnection.Open()

                    For Each inputr As DataRow In ModifiedInput_IDs.Rows
                        UpdateDeviceStatusParent.Parameters("@Input_ID").Value = inputr("ID")
                        UpdateDeviceStatusParent.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                        UpdateDeviceStatusParent.Parameters("@ArmedStatus").Value = If(((Mid(Answer, CInt(inputr("Number")), 1) = "A")), 1, 2)

                        UpdateDeviceStatusParent.ExecuteNonQuery()
                    Next

                    MyConnection.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            ModifiedInput_IDs.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sets ArmedStatus for each auxiliary output from the character at its Number. "O" gives 1,
    ''' and anything else, including a position past the end of Answer, gives 2.
    ''' </summary>
    Public Shared Sub UpdateAuxOutputStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim ModifiedOutput_IDs As DataTable = New DataTable
        Dim modifieddoorr As DataRow

        Try

            Using MyCommand As DbCommand = DAL.Common.GetNewCommand("SELECT AuxiliaryOutput.ID, AuxiliaryOutput.Number " & "FROM AuxiliaryOutput WHERE AuxiliaryOutput.Panel_ID = @Panel_ID ORDER BY AuxiliaryOutput.Number")
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(MyCommand, ModifiedOutput_IDs)
            End Using

            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                Using UpdateDeviceStatusParent As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @AuxiliaryOutput_ID ", MyConnection)

                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                    MyConnection.Open()

                    For Each modifieddoorr In ModifiedOutput_IDs.Rows
                        UpdateDeviceStatusParent.Parameters("@AuxiliaryOutput_ID").Value = modifieddoorr("ID")
                        UpdateDeviceStatusParent.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                        UpdateDeviceStatusParent.Parameters("@ArmedStatus").Value = If(((Mid(Answer, CInt(modifieddoorr("Number")), 1) = "O")), 1, 2)
                        UpdateDeviceStatusParent.ExecuteNonQuery()
                    Next

                    MyConnection.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            ModifiedOutput_IDs.Dispose()
        End Try
    End Sub

    Public Shared Sub UpdateFloorStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim ModifiedFlooor_IDs As DataTable = New DataTable
        Dim Rw As DataRow

        Try
            ' Floors are found through the banks served by the panel's ECUs. A floor linked more
            ' than once on the same panel comes back in more than one row and is updated each
            ' time.
            Using MyCommand As DbCommand = DAL.Common.GetNewCommand("SELECT Floor.ID, Floor.Number " & "FROM Floor " & "INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID " & "INNER JOIN Bank ON Bank.ID = BankFloors.Bank_ID " & "INNER JOIN ECU ON ECU.Bank_ID = Bank.ID " & "WHERE ECU.Panel_ID = @Panel_ID ORDER BY Floor.Number")
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(MyCommand, ModifiedFlooor_IDs)
            End Using

            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                Using UpdateDeviceStatusParent As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @Floor_ID ", MyConnection)

                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@Floor_ID", DbDataType.UniqueIdentifier, 16))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                    MyConnection.Open()

                    For Each Rw In ModifiedFlooor_IDs.Rows
                        UpdateDeviceStatusParent.Parameters("@Floor_ID").Value = Rw("ID")
                        UpdateDeviceStatusParent.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                        ' The mapping is inverted compared with outputs: "O" gives 2, and anything
                        ' else gives 1.
                        UpdateDeviceStatusParent.Parameters("@ArmedStatus").Value = If(((Mid(Answer, CInt(Rw("Number")), 1) = "O")), 2, 1)
                        UpdateDeviceStatusParent.ExecuteNonQuery()
                    Next

                    MyConnection.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            ModifiedFlooor_IDs.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the TimeZoneStatus of each time zone of the panel's site from the character at its
    ''' TimeZoneNumber in Answer. "O" gives 1 and anything else gives 0. The rows are matched by
    ''' both panel id and time zone id.
    ''' </summary>
    Public Shared Sub UpdateTZStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim tzresults As DataTable = New DataTable
        Dim auxr As DbCommand

        Try

            Using Getcmd As DbCommand = DAL.Common.GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber, SiteTimeZones.TimeZone_ID FROM SiteTimeZones INNER JOIN Panel ON Panel.Site_ID = SiteTimeZones.Site_ID WHERE Panel.ID = @Panel_ID ")
                Getcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                auxr = Getcmd
                DAL.Common.FillDataTable(auxr, tzresults)
            End Using

            Using MyConnection As DbConnection = DAL.Common.GetNewConnection()
            Using MyCommand As DbCommand = DAL.Common.GetNewCommand("UPDATE TimeZoneStatus SET Status = @Status " & "WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID ", MyConnection)
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                ' The value of this parameter is set for each row in the loop below, and @Status
                ' is overwritten there as well.
                MyCommand.Parameters.Add(DAL.Common.CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, 0))

                ' The connection is opened through the command, which holds the connection created
                ' above.
                MyCommand.Connection.Open()
                For Each row As DataRow In tzresults.Rows
                    MyCommand.Parameters("@TimeZone_ID").Value = row("TimeZone_ID")
                    MyCommand.Parameters("@Status").Value = If((Mid(Answer, CInt(row("TimeZoneNumber")), 1) = "O"), 1, 0)

                    MyCommand.ExecuteNonQuery()
                Next
                MyCommand.Connection.Close()

            End Using
            End Using

        Catch ex As Exception
            Throw ex
        Finally
            tzresults.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes Status, ArmedStatus and ArmedStatusReason for each IOCB board of the given Type,
    ''' reading Answer at the board's Number. Type 0 reads the letters from PollIOCBOutputStatus.
    ''' Type 1 reads the "0" and "1" string from PollIOCBInputStatus together with the SIAnswer
    ''' letters from PollSIStatus. Any other Type writes nothing, and each row that is written opens
    ''' its own connection.
    ''' </summary>
    Public Shared Sub UpdateIOCBStatus(ByVal Panel_ID As Guid, ByVal Answer As String, ByVal Type As Integer, Optional ByVal SIAnswer As String = Nothing)

        Dim ModifiedIOCB As New DataTable
        Dim SQL As String

        Try
            Using Getcmd As DbCommand = DAL.Common.GetNewCommand("SELECT IOCB.ID, IOCB.Number " & "FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = @Type ORDER BY IOCB.Number")
                Getcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                Getcmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, Type))
                DAL.Common.FillDataTable(Getcmd, ModifiedIOCB)
            End Using


            For Each IOCB As DataRow In ModifiedIOCB.Rows

                SQL = ""

                Select Case Type
                    Case 0
                        ' A letter outside A, T, F and O leaves SQL empty, so that board is
                        ' skipped.
                        Select Case Mid(Answer, CInt(IOCB("Number")), 1)
                            Case "A" 'AD
                                SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "
                            Case "T"
                                SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "
                            Case "F"
                                SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "
                            Case "O"
                                SQL = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "
                        End Select

                    Case 1
                        ' IOCBStatus starts at 0. An input digit of "0" gives 4 and "1" gives 2.
                        ' The SI letters "B" and "D" then force it to 1, while "X" and "A" keep
                        ' it.
                        Dim IOCBStatus As Integer = 0
                        Select Case Mid(Answer, CInt(IOCB("Number")), 1)
                            Case "0"
                                IOCBStatus = 4
                            Case "1"
                                IOCBStatus = 2
                        End Select
                        ' A missing SIAnswer, or a position past its end, does not match any
                        ' letter, so the Case Else branch writes ArmedStatus 0 and reason 0.
                        Select Case Mid(SIAnswer, CInt(IOCB("Number")), 1)

                            Case "B" 'Bad wiring
                                IOCBStatus = 1
                                ' IOCBStatus is an integer computed in this method and joined into
                                ' the text. Example: input "1" with "X" gives Status '2',
                                ' ArmedStatus 2 and reason 3.
                                SQL = "UPDATE DeviceStatus SET Status = '" & IOCBStatus & "', ArmedStatus = 2, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "
                            Case "X" 'Short Circuit
                                SQL = "UPDATE DeviceStatus SET Status = '" & IOCBStatus & "', ArmedStatus = 2, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "
                            Case "D" 'No device connected
                                IOCBStatus = 1
                                SQL = "UPDATE DeviceStatus SET Status = '" & IOCBStatus & "', ArmedStatus = 1, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID"

                            Case "A" 'Device connected
                                SQL = "UPDATE DeviceStatus SET Status = '" & IOCBStatus & "', ArmedStatus = 1, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "

                            Case Else
                                SQL = "UPDATE DeviceStatus SET Status = '" & IOCBStatus & "', ArmedStatus = 0, ArmedStatusReason = 0, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @IOCB_ID "
                        End Select

                End Select

                ' SQL is reset for each board, so a board with no match is not written using the
                ' previous board's statement.
                If SQL <> "" Then
                Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                    Using MyCommand As DbCommand = DAL.Common.GetNewCommand(SQL, MyConnection)

                        MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@IOCB_ID", DbDataType.UniqueIdentifier, 16, IOCB("ID")))
                        MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, Date.UtcNow))

                        MyConnection.Open()

                        MyCommand.ExecuteNonQuery()
                        MyConnection.Close()
                    End Using
                End Using
                End If

            Next
        Catch ex As Exception
            Throw ex
        Finally
            ModifiedIOCB.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a single TimeZoneStatus value for one time zone of panel p. For panel types KF and
    ''' KE, it then queues a message built from the panel on the Parent's matching queue.
    ''' </summary>
    Public Shared Sub UpdateTimeZoneStatus(ByVal thistimezone As Guid, ByVal thisstatus As Integer, ByVal p As Panel)
        Using MyConnection As DbConnection = DAL.Common.GetNewConnection
            Using MyCommand As DbCommand = DAL.Common.GetNewCommand("UPDATE TimeZoneStatus SET TimeZoneStatus.Status = @Status " & "WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID ", MyConnection)

                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, p.ID))
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, thistimezone))
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, thisstatus))

                MyConnection.Open()

                MyCommand.ExecuteNonQuery()

                MyConnection.Close()
            End Using
        End Using
        If p.Type = JallaTra.Enums.Types.KF Then
            p.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(p, Enums.State.Connected))

        ElseIf p.Type = JallaTra.Enums.Types.KE Then

            p.Parent.AddToTKEMsgQueue(New TKEESConfigurationCommand(p).XSerialize)

        End If
    End Sub

    Public Shared Sub UpdatePanelCardCount(ByVal Panel_ID As Guid, ByVal Answer As String)
        ' Answer is expected to hold at least two fields. The first goes to DefaultArmedStatus and
        ' the second to TroubleStatus. With fewer than two fields, indexing the array throws.
        Dim cardoverflow() As String = Split(Answer, Enums.COMMA_DELIMITER)
        Using NewConn As DbConnection = DAL.Common.GetNewConnection
            Using UpdateDeviceStatusP As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET DefaultArmedStatus = @ActiveCredentials, " & "TroubleStatus = @InactiveCredentials WHERE Device_ID = @Device_ID ", NewConn)

                UpdateDeviceStatusP.Parameters.Add(DAL.Common.CreateParameterWithValue("@ActiveCredentials", DbDataType.Int, 4, cardoverflow(0)))
                UpdateDeviceStatusP.Parameters.Add(DAL.Common.CreateParameterWithValue("@InactiveCredentials", DbDataType.Int, 4, cardoverflow(1)))
                UpdateDeviceStatusP.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                NewConn.Open()
                UpdateDeviceStatusP.ExecuteNonQuery()
                NewConn.Close()

            End Using

        End Using

    End Sub

    Public Shared Sub UpdateLockDownStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim LockdownstatusA() As String = Split(Answer, Enums.COMMA_DELIMITER)
        Dim lockdownstring As String

        ' Or evaluates both fields, so each must parse as a number. Either field at 128 or more
        ' gives ArmedStatus 2, and otherwise 3. Example: "130,0" gives 2, and "5,7" gives 3.
        If CDbl(LockdownstatusA(0)) >= 128 Or CDbl(LockdownstatusA(1)) >= 128 Then
            lockdownstring = "UPDATE DeviceStatus SET ArmedStatus = 2 WHERE Device_ID = @Panel_ID "
        Else
            lockdownstring = "UPDATE DeviceStatus SET ArmedStatus = 3 WHERE Device_ID = @Panel_ID "
        End If
        Using NewConn As DbConnection = DAL.Common.GetNewConnection
            Using UpdateDeviceStatusP As DbCommand = DAL.Common.GetNewCommand(lockdownstring, NewConn)

                UpdateDeviceStatusP.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                NewConn.Open()
                UpdateDeviceStatusP.ExecuteNonQuery()
                NewConn.Close()

            End Using

        End Using

    End Sub

    Public Shared Sub UpdateReaderMode(ByVal Panel_ID As Guid, ByVal Answer As String)

        ' Trimming removes the padding added after PollreaderaccessStatus, so readers past the
        ' real digits are skipped below.
        Answer = Answer.Trim()

        Dim ModifiedReader_IDs As DataTable = New DataTable
        Dim K As Integer

        Try

            Using MyCommand As DbCommand = DAL.Common.GetNewCommand("SELECT Reader.ID, Reader.Number " & "FROM Reader WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number")
                MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DAL.Common.FillDataTable(MyCommand, ModifiedReader_IDs)
            End Using

            ' K follows row order, not Reader.Number, so the first reader by number reads the
            ' first character.
            K = 1
            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                Using UpdateDeviceStatusParent As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET Status = @Status, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " & "WHERE Device_ID = @Reader_ID ", MyConnection)

                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                    UpdateDeviceStatusParent.Parameters.Add(DAL.Common.CreateParameter("@Status", DbDataType.Int, 4))
                    MyConnection.Open()

                    For Each readerr As DataRow In ModifiedReader_IDs.Rows
                        ' K advances even when the position is empty, so each reader keeps its own
                        ' slot.
                        If Mid(Answer, K, 1) <> "" Then
                            UpdateDeviceStatusParent.Parameters("@Reader_ID").Value = readerr("ID")
                            UpdateDeviceStatusParent.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                            ' The digit character is stored as the reader's Status, through the
                            ' Int parameter.
                            UpdateDeviceStatusParent.Parameters("@Status").Value = Mid(Answer, K, 1)
                            UpdateDeviceStatusParent.ExecuteNonQuery()
                        End If
                        K += 1
                    Next
                    MyConnection.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            ModifiedReader_IDs.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Handles ACUType in four ranges. At 3 or below, it marks doors, inputs and auxiliary outputs
    ''' with ArmedStatusReason 5 and queues requests for panel type, serial numbers, unique codes
    ''' and transaction count. At 1 or below, it also marks IOCB boards and queues requests for
    ''' point names and descriptions. Types 4 and 5 mark floors and queue opcode 6, and types 10 and
    ''' 12 mark doors and queue a panel type request. Example: type 2 marks three device kinds,
    ''' queues four requests, then the door status request.
    ''' </summary>
    Public Shared Sub GetAllDeviceStatus(ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ACUType As Integer)
        Dim DoorN As String = ""
        Dim MemoryLocation As String = Nothing
        Dim UpdateString As String = Nothing

        If ACUType <= 3 Then

            Using MyConnection As DbConnection = DAL.Common.GetNewConnection

                MyConnection.Open()

                ' One connection and one command serve three updates. Only CommandText changes
                ' between them, and the @Panel_ID parameter stays bound.
                UpdateString = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID WHERE Door.Panel_ID = @Panel_ID "

                Using MyCommand As DbCommand = DAL.Common.GetNewCommand(UpdateString, MyConnection)
                    MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    MyCommand.ExecuteNonQuery()

                    UpdateString = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Input ON Input.ID = DeviceStatus.Device_ID WHERE Input.Panel_ID = @Panel_ID "
                    MyCommand.CommandText = UpdateString
                    MyCommand.ExecuteNonQuery()

                    UpdateString = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN AuxiliaryOutput ON AuxiliaryOutput.ID = DeviceStatus.Device_ID WHERE AuxiliaryOutput.Panel_ID = @Panel_ID "
                    MyCommand.CommandText = UpdateString
                    MyCommand.ExecuteNonQuery()

                End Using

                MyConnection.Close()
            End Using

            'Request panel type
            PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Panel_Type, 769, 0, 8, DoorN, MemoryLocation, Panel_ID, Site_ID)

            'Get Device Serial Numbers
            PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Get_Serial_Numbers, 4624, 0, 8, DoorN, MemoryLocation, Panel_ID, Site_ID)

            'Get Unique Codes
            PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Get_Unique_Code, 160, 0, 4, DoorN, MemoryLocation, Panel_ID, Site_ID)

            'Get number of card events saved in the panel
            PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Get_Total_Transaction_Count, 1712, 0, 2, DoorN, MemoryLocation, Panel_ID, Site_ID)

            ' This range sits inside the 3-or-below branch, so only types 1 and below also handle
            ' IOCB boards.
            If ACUType <= 1 Then


                UpdateString = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN IOCB ON IOCB.ID = DeviceStatus.Device_ID WHERE IOCB.Panel_ID = @Panel_ID "
                Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                    Using MyCommand As DbCommand = DAL.Common.GetNewCommand(UpdateString, MyConnection)
                        MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                        MyConnection.Open()

                        MyCommand.ExecuteNonQuery()

                        MyConnection.Close()
                    End Using
                End Using


                'Get IOCB name for each board
                PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Get_Point_Names, 9632, 0, 64, DoorN, MemoryLocation, Panel_ID, Site_ID)

                'Get IOCB description for each board
                PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Get_Point_Description, 6848, 0, 8, DoorN, MemoryLocation, Panel_ID, Site_ID)

            End If

        ElseIf ACUType = 4 Or ACUType = 5 Then

            ' Floors are marked through the same bank and ECU joins that UpdateFloorStatus uses.
            UpdateString = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Floor ON Floor.ID = DeviceStatus.Device_ID INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID " & "WHERE ECU.Panel_ID = @Panel_ID"
            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                Using MyCommand As DbCommand = DAL.Common.GetNewCommand(UpdateString, MyConnection)
                    MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                    MyConnection.Open()

                    MyCommand.ExecuteNonQuery()

                    MyConnection.Close()
                End Using
            End Using
            'Get UPS Status SIO
            PackagesComm.CreatePackage(6, 918, 0, 5, DoorN, MemoryLocation, Panel_ID, Site_ID)

        ElseIf ACUType = 10 OrElse ACUType = 12 Then


            UpdateString = "UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID WHERE Door.Panel_ID = @Panel_ID "

            Using MyConnection As DbConnection = DAL.Common.GetNewConnection
                Using MyCommand As DbCommand = DAL.Common.GetNewCommand(UpdateString, MyConnection)
                    MyCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                    MyConnection.Open()

                    MyCommand.ExecuteNonQuery()

                    MyConnection.Close()
                End Using
            End Using

            'Get Device Status K2, E3000
            PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Panel_Type, 769, 0, 8, DoorN, MemoryLocation, Panel_ID, Site_ID)

        End If

        ' Every handled type except the 4-and-5 range's opcode 6 request ends by queuing the door
        ' status request, including types 4 and 5. Types not listed above queue nothing.
        If ACUType <= 5 OrElse ACUType = 10 OrElse ACUType = 12 Then
            'Get Door status
            PackagesComm.CreatePackage(JallaTra.Enums.OptCodes.Get_Door_Status, 512, 2, 32, DoorN, MemoryLocation, Panel_ID, Site_ID)

        End If


    End Sub

    ''' <summary>
    ''' Builds an UPDATE that sets only the columns whose arguments were passed. A value of -1 means
    ''' "leave this column", and NullTimedUnlock clears TimedUnlock. Each fragment ends in a comma
    ''' that is trimmed before the WHERE clause. At least one column has to be chosen, or the
    ''' statement has no assignments.
    ''' </summary>
    Public Shared Sub UpdateDeviceStatus(Device_ID As Guid, _
                               Optional Status As Integer = -1, _
                         Optional TroubleStatus As Integer = -1, _
                    Optional AmaredStatus As Integer = -1, _
                     Optional ArmedStatusReason As Integer = -1, _
                     Optional NullTimedUnlock As Boolean = False)
        Using NewConn As DbConnection = DAL.Common.GetNewConnection
            Using UpdateDeviceStatusCMD As DbCommand = DAL.Common.GetNewCommand()
                ' The command is created empty. Its connection is set here, and its text is set
                ' only after the fragments are joined.
                UpdateDeviceStatusCMD.Connection = NewConn

                Dim UpdateString As String = "UPDATE DeviceStatus SET  "

                If Status <> -1 Then
                    UpdateDeviceStatusCMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, Status))
                    UpdateString &= " Status = @Status,"
                End If

                If TroubleStatus <> -1 Then
                    UpdateDeviceStatusCMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@TroubleStatus", DbDataType.Int, 4, TroubleStatus))
                    UpdateString &= " TroubleStatus = @TroubleStatus,"
                End If

                ' Setting ArmedStatus also stamps ArmedStatusUpdateOn with the current UTC time.
                If AmaredStatus <> -1 Then
                    UpdateDeviceStatusCMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatus", DbDataType.Int, 4, AmaredStatus))
                    UpdateDeviceStatusCMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, Date.UtcNow))
                    UpdateString &= " ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn,"
                End If

                If ArmedStatusReason <> -1 Then
                    UpdateDeviceStatusCMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@ArmedStatusReason", DbDataType.Int, 4, ArmedStatusReason))
                    UpdateString &= " ArmedStatusReason = @ArmedStatusReason,"
                End If

                If NullTimedUnlock Then
                    UpdateString &= " TimedUnlock = NULL,"
                End If

                ' This removes the last comma. Example: Status 3 with ArmedStatus 1 gives "SET
                ' Status = @Status, ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn =
                ' @ArmedStatusUpdateOn WHERE Device_ID = @Device_ID".
                UpdateString = UpdateString.Remove(UpdateString.Length - 1, 1)

                UpdateString &= " WHERE Device_ID = @Device_ID "

                UpdateDeviceStatusCMD.CommandText = UpdateString

                UpdateDeviceStatusCMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))

                NewConn.Open()
                UpdateDeviceStatusCMD.ExecuteNonQuery()
                NewConn.Close()

            End Using
        End Using

    End Sub
End Class
