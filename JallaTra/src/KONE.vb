' Builds and parses binary messages exchanged over a TCP socket with a floor-access controller,
' and logs what it reports into the database. Each outgoing message is a 9-byte header from
' KoneHeader, a 20-byte sub-header from KoneSubHeader1 and a payload. The total length is written
' into header bytes 1–4 only after the whole array is assembled. Receive reads one buffer from a
' connection, walks it message by message using each header's length field, and turns closed-DOP
' and closed-COP events into Alarm rows via panel and floor lookups and InsertTransaction.
' IsConnected reopens the socket when needed and sends HeartBeat first, while Disconnect sends a
' status request and then always closes. The shared msgNum sequence counter and the per-connection
' IsReceiving and HasHeartBeat flags are the only state that survives between calls.
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Every member is Shared, so one msgNum counter serves all connections; the per-connection socket
''' and flags live on the connection object that callers pass in.
''' </summary>
Friend Class KONE
    ''' <summary>
    ''' Last sequence number handed out; it starts at 0, so the first sub-header built after startup
    ''' carries 1.
    ''' </summary>
    Private Shared msgNum As Integer = 0
    ''' <summary>
    ''' Pre-increments and returns the new value. KoneSubHeader1 calls it once per message it
    ''' builds, so a message that is built but never sent still uses up a number.
    ''' </summary>
    Private Shared Function GetNextMsgNumber() As Integer
        msgNum += 1
        If msgNum > Integer.MaxValue Then
            msgNum = 1
        End If
        Return msgNum
    End Function

#Region "System Messages"
    ''' <summary>
    ''' Builds a standalone 17-byte heartbeat with no sub-header: byte 0 is the flag byte, 1–4 the
    ''' length, 5–6 the message type, 7–8 the interval value and 9–16 a tick timestamp. IsConnected
    ''' sends it first on every new socket.
    ''' </summary>
    Friend Shared Function HeartBeat() As Byte()
        Try
            Dim ApplicationID As Integer = &H81 '1000 0001
            ' 17 = 1 flag byte + 4 length + 2 type + 2 interval + 8 timestamp; ReturnCommand is
            ' sized from this value.
            Dim MessageLength = 17

            Dim MessageType = 32770 ' &H8002 Heartbeat message.
            Dim ReconnectTime = 32770 ' &H8002 Time between heartbeats sent
            Dim BytePointer As Integer = 0
            Dim ReturnCommand(MessageLength - 1) As Byte
            ReturnCommand(0) = Convert.ToByte(ApplicationID)
            ' MessageLength is inferred as Integer, so GetBytes yields four bytes and fills
            ' offsets 1–4 with 17 in the machine's byte order.
            For Each b As Byte In BitConverter.GetBytes(MessageLength)
                BytePointer += 1
                ReturnCommand(BytePointer) = b
            Next
            BytePointer = 4
            ' MessageType is also an Integer, so this loop writes four bytes to 5–8. The next loop
            ' then overwrites 7–8 with ReconnectTime, and the timestamp later overwrites 9–10.
            ' Each field therefore keeps only its low two bytes, which is enough because 32770
            ' fits in 16 bits.
            For Each b As Byte In BitConverter.GetBytes(MessageType)
                BytePointer += 1
                ReturnCommand(BytePointer) = b
            Next
            BytePointer = 6
            For Each b As Byte In BitConverter.GetBytes(ReconnectTime)
                BytePointer += 1
                ReturnCommand(BytePointer) = b
            Next
            BytePointer = 8
            ' The 8-byte tick count lands on 9–16 and ends exactly at the last index of the array.
            For Each b As Byte In BitConverter.GetBytes(SinceJanuary1601Stamp)
                BytePointer += 1
                ReturnCommand(BytePointer) = b
            Next
            Return ReturnCommand
        Catch ex As Exception
            If SharedValues.Debug Then ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
        End Try
        ' Reached only after a caught exception. A caller that sends this result, such as
        ' IsConnected, then sends an empty array.
        Return {}
    End Function

    ''' <summary>
    ''' Asks the peer for status and then tears the socket down. The request is 9 + 20 + 2 = 31
    ''' bytes, and the socket is closed on every path, including the early return and any exception.
    ''' </summary>
    Friend Shared Sub Disconnect(ByVal koneConnection As KONEConnection)
        Try
            ' The Return still runs the Finally block, so CloseSocket runs even when nothing is
            ' sent. When the socket looks connected, IsConnected may replace a stale socket before
            ' the request goes out.
            If Not koneConnection.Sock.Connected OrElse Not KONE.IsConnected(koneConnection) Then Return
            Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)

            ' Send Status Request
            Dim SubHeader As Byte() = KoneSubHeader1(Enums.ApplicationMessageType.STATUS_REQUEST)
            ' Appends the sub-header after the header by growing the array and copying into its
            ' tail. Every builder below uses the same grow-then-copy pattern.
            Array.Resize(Msg, Msg.Length + SubHeader.Length)
            SubHeader.CopyTo(Msg, Msg.Length - SubHeader.Length)

            Dim MessageType As UInt16 = Enums.ApplicationMessageType.STATUS_REQUEST

            ' The payload is only the 2-byte STATUS_REQUEST code, repeated after the sub-header,
            ' which already carries the same code in its first two bytes.
            Dim MsgData As Byte() = New Byte(1) {}
            Dim p As Integer = 0
            For Each b As Byte In BitConverter.GetBytes(MessageType)
                MsgData(p) = b
                p += 1
            Next
            Array.Resize(Msg, Msg.Length + MsgData.Length)
            MsgData.CopyTo(Msg, Msg.Length - MsgData.Length)

            ' insert message length
            p = 1
            ' The length is patched last because only now is the final size known; KoneHeader left
            ' bytes 1–4 as zeros.
            For Each b As Byte In BitConverter.GetBytes(Msg.Length)
                Msg(p) = b
                p += 1
            Next
            koneConnection.Sock.Send(Msg)
            ' Blocks the calling thread for two seconds after sending, before the Finally block
            ' closes the socket.
            Thread.Sleep(2000)
        Catch ex As Exception
            If SharedValues.Debug Then ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
        Finally
            CloseSocket(koneConnection)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one buffer from the connection and processes every complete message in it. Only
    ''' heartbeat, disconnect and the two closed-event subtypes of access-control messages have
    ''' effects; every other type is skipped by its length. Errors are logged only in debug mode.
    ''' </summary>
    Friend Shared Sub Receive(ByRef KONEConn As KONEConnection)

        ' Prevents overlapping reads on the same connection. This exit sits outside Try, so it
        ' leaves the flag set by the running call untouched.
        If KONEConn.IsReceiving Then Exit Sub

        Try
            KONEConn.IsReceiving = True
            ' Declared once per call, outside the message loop. When a later message in the same
            ' buffer finds no matching panel or floor, these keep the values found for an earlier
            ' message.
            Dim SiteIDNew As Guid
            Dim PanelIDNew As Guid
            Dim FloorIDNew As Guid

            ' Returning inside Try still reaches Finally, which clears IsReceiving again.
            If Not IsConnected(KONEConn) Then Return

            ' VB array bounds are inclusive, so the buffer holds ReceiveBufferSize + 1 bytes.
            ' Receive blocks up to the socket's ReceiveTimeout (1000 ms when IsConnected created
            ' the socket), and a timeout raises an exception that the Catch below absorbs.
            Dim rxData As Byte() = New Byte(KONEConn.Sock.ReceiveBufferSize) {}
            Dim rxDataLength = KONEConn.Sock.Receive(rxData)
            ' Trims the array to the bytes actually read. A zero-byte read leaves it empty, and
            ' the loop does not run.
            Array.Resize(rxData, rxDataLength)

            ' Each pass decodes the message at the front of rxData and then drops MessageLength
            ' bytes, so the next message always starts at index 0.
            While rxData.Length > 0
                ' Every message carries at least the 9 byte header
                If rxData.Length < 9 Then Exit While
                Dim MsByteFirst = CType(rxData(0), Enums.MessageOrder)
                ' For big-endian senders the length, application id and type fields are reversed
                ' in place so BitConverter reads them in the machine's order. Later fields are
                ' reversed one by one inside each case, just before they are read.
                If MsByteFirst = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                    Array.Reverse(rxData, 1, 4)
                    Array.Reverse(rxData, 5, 2)
                    Array.Reverse(rxData, 7, 2)
                End If

                ' Messages consist mainly of 2 parts. Header and subHeader
                ' The same header is used for each message, single or multi
                Dim MessageLength As Integer = BitConverter.ToUInt32(rxData, 1)
                ' A length below the header size would never move the buffer forward, so the loop
                ' stops. A length larger than the bytes left makes Skip return an empty array,
                ' which also ends the loop.
                If MessageLength < 9 Then Exit While
                Dim ApplicationID As Enums.ApplicationID = BitConverter.ToUInt16(rxData, 5)
                Dim MessageType As Enums.MessageType = BitConverter.ToUInt16(rxData, 7)
                ' Base date for tick values read from messages. AddTicks adds 100-nanosecond units
                ' to it, mirroring how SinceJanuary1601Stamp produces them.
                Dim SinceJan1601Time As New Date(1601, 1, 1)

                Select Case MessageType
                    Case Is = Enums.MessageType.MSG_UNDEFINED
                    Case Is = Enums.MessageType.MSG_DESTINATION_CALL
                        '   Sub-Header
                        Dim Subtype As Enums.ApplicationMessageType = BitConverter.ToUInt16(rxData, 9)
                        Select Case Subtype
                            Case Is = Enums.ApplicationMessageType.DOP_GLOBAL_DEFAULT_MASK
                            Case Is = Enums.ApplicationMessageType.COP_GLOBAL_DEFAULT_MASK
                            Case Is = Enums.ApplicationMessageType.DOP_DEFAULT_MASK
                            Case Is = Enums.ApplicationMessageType.OPEN_DOP
                            Case Is = Enums.ApplicationMessageType.COP_DEFAULT_MASK
                            Case Is = Enums.ApplicationMessageType.OPEN_COP
                            Case Is = Enums.ApplicationMessageType.DOP_CLOSED
                            Case Is = Enums.ApplicationMessageType.COP_CLOSED
                            Case Is = Enums.ApplicationMessageType.DOP_MESSAGE
                            Case Else
                        End Select
                    Case Is = Enums.MessageType.MSG_PARAMETER_STORAGE
                    Case Is = Enums.MessageType.MSG_HEARTBEAT
                        If MsByteFirst = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                            ' The 8-byte heartbeat timestamp follows the header directly, because
                            ' heartbeats carry no sub-header.
                            Array.Reverse(rxData, 9, 8)
                        End If
                        Dim DefinitelyNotNeeded As Long = BitConverter.ToUInt64(rxData, 9)
                        ' Marks that the peer is sending heartbeats. CloseSocket clears this flag
                        ' again, so it reflects the current socket only.
                        If Not KONEConn.HasHeartBeat Then KONEConn.HasHeartBeat = True
                    Case Is = Enums.MessageType.MSG_ACCESS_CONTROL
                        If MsByteFirst = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                            ' Sub-Header
                            Array.Reverse(rxData, 9, 2) 'change the order of 2 bytes subType
                            ' Sub-header fields sit at 9–10 event code, 11–12 the two flag bytes,
                            ' 13–16 sequence, 17–20 client time and 21–28 server time. These are
                            ' the KoneSubHeader1 offsets shifted by the 9-byte header, and the
                            ' payload starts at 29.
                            Array.Reverse(rxData, 13, 4) 'change the order of 4 bytes sequence
                            Array.Reverse(rxData, 17, 4) 'change the order of 4 bytes time stamp when whole message was sent (conc dist)
                            Array.Reverse(rxData, 21, 8) ' time stamp when alarm occures (Floor released)
                        End If

                        Dim Subtype As Enums.ApplicationMessageType = BitConverter.ToUInt16(rxData, 9)
                        Dim FloorNameNew As String = String.Empty
                        ' Every Alarm row written by this handler gets status "C".
                        Dim AlarmStatus As String = "C"
                        Select Case Subtype
                            Case Is = Enums.ApplicationMessageType.DISCONNECT
                                If MsByteFirst = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    Array.Reverse(rxData, 29, 2) 'Change the order of 2 bytes Event Code
                                End If
                                Dim i As UInt16 = BitConverter.ToUInt16(rxData, 29)
                                ' CloseSocket also clears HasHeartBeat. Messages after this one
                                ' that are already in rxData are still parsed.
                                CloseSocket(KONEConn)
                            Case Is = Enums.ApplicationMessageType.DOP_CLOSED
                                ' Payload offsets for this subtype: 29 kiosk, 30–31 event code, 32
                                ' global flag, 33–34 destination floor, 36 reader usage, 37–52
                                ' credential id, 53–60 event time. Byte 35 is not read.
                                If MsByteFirst = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    'Sub-header
                                    Array.Reverse(rxData, 30, 2) 'change the order of 2 bytes event code
                                    Array.Reverse(rxData, 33, 2) 'change the order of 2 bytes destination floor number
                                    Array.Reverse(rxData, 37, 16) 'change the order of 16 bytes credential group ID
                                    Array.Reverse(rxData, 53, 8) 'change the order of 8 bytes date
                                End If
                                Dim KioskDest As Integer = rxData(29) 'Kiosk Dest
                                Dim Event_Code As UInt16 = BitConverter.ToUInt16(rxData, 30) 'Event Code
                                Dim [Global] As Integer = rxData(32) 'Global
                                Dim Dest_Floor As UInt16 = BitConverter.ToUInt16(rxData, 33) 'Destination Floor
                                Dim Reader_Usage_Direction As Integer = rxData(36) ' Reader Usage
                                ' Guid(Byte()) reads the 16 bytes in .NET's mixed-endian Guid
                                ' layout, the same layout Guid.ToByteArray writes in the outgoing
                                ' builders.
                                Dim Cred_ID As Guid = New Guid((From Raw_Data In rxData Skip 37 Take 16).ToArray) 'Credential ID
                                ' The unsigned value is converted to Long. A value above
                                ' Long.MaxValue raises OverflowException, which abandons the rest
                                ' of the buffer through the outer Catch.
                                Dim Int_Date As Long = BitConverter.ToUInt64(rxData, 53) 'Date
                                Dim Transaction_Time As Date = SinceJan1601Time.AddTicks(Int_Date) 'Transaction Time
                                ' A global flag of 1 records nothing. A flag of 2 gives TransType
                                ' 2 below, and any other value gives 200.
                                If [Global] = 1 Then Exit Select
                                Using con As Common.DbConnection = DAL.Common.GetNewConnection
                                    ' Takes the first non-deleted Type 13 panel whose ECU row
                                    ' matches these parameters. SiteIDNew and PanelIDNew change
                                    ' only when a row comes back.
                                    Using com As Common.DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Panel.ID AS Panel_ID, Panel.Site_ID, Panel.Number " &
                                                                                             "FROM Panel WITH (NOLOCK) " &
                                                                                             "INNER JOIN ECU WITH (NOLOCK) ON ECU.Panel_ID = Panel.ID " &
                                                                                             "WHERE ECU.Kiosk = @Kiosk " &
                                                                                             "AND ECU.Floor_Number = @Floor_Number " &
                                                                                             "AND Panel.Type = 13 " &
                                                                                             "AND Panel.Deleted = 0 ", con)
                                        com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Kiosk", DbDataType.Int, 4, KioskDest))
                                        com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DbDataType.Int, 4, Event_Code))
                                        con.Open()
                                        Using r = com.ExecuteReader
                                            If r.HasRows Then
                                                r.Read()
                                                SiteIDNew = r.Item("Site_ID")
                                                PanelIDNew = r.Item("Panel_ID")
                                                Dim flrnum = CType(r.Item("Number"), Integer)
                                            End If
                                        End Using
                                        con.Close()
                                    End Using
                                End Using
                                ' Nothing for a Guid is Guid.Empty, so the floor lookup is skipped
                                ' when no panel is known. FloorIDNew then keeps its earlier value,
                                ' while FloorNameNew stays empty.
                                If PanelIDNew <> Nothing Then GetFloorInfo(FloorIDNew, FloorNameNew, PanelIDNew, Dest_Floor)
                                ' For example, global flag 2 gives TransType 2 and flag 0 gives
                                ' 200. DeviceType is 14 in this branch and in the COP branch.
                                InsertTransaction(Cred_ID, SiteIDNew, PanelIDNew, Dest_Floor, FloorNameNew, FloorIDNew, If([Global] = 2, 2, 200), 14, Transaction_Time, AlarmStatus)
                            ' Payload offsets for this subtype: 29 kiosk, 30 reader type, 31 event
                            ' code (a single byte, so it is never reversed), 32–33 destination
                            ' floor, 35–50 credential id, 51 reader usage direction. Byte 34 is
                            ' not read.
                            Case Is = Enums.ApplicationMessageType.COP_CLOSED
                                If MsByteFirst = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    Array.Reverse(rxData, 32, 2) 'change the order of 2 bytes destination floor
                                    Array.Reverse(rxData, 35, 16) 'change the order of 16 bytes credential group ID
                                End If
                                Dim KioskDest As Integer = rxData(29) 'Kiosk Dest
                                Dim ReaderType As Integer = rxData(30)
                                Dim EventCode As UInt16 = rxData(31) 'Event ID
                                Dim Dest_Floor As UInt16 = BitConverter.ToUInt16(rxData, 32) 'Destination Floor
                                Dim Cred_ID As Guid = New Guid((From Raw_Data In rxData Skip 35 Take 16).ToArray) 'Credential ID
                                Dim ReaderUsageDirection As Integer = rxData(51) 'Reader Usage Direction
                                ' The time is taken from the sub-header's server timestamp at
                                ' 21–28, which was already reversed above for big-endian senders.
                                Dim Int_Date As Long = BitConverter.ToUInt64(rxData, 21) 'Date
                                Dim Transaction_Time As Date = SinceJan1601Time.AddTicks(Int_Date) 'Transaction Time
                                ' Event code 1 records nothing. Code 2 gives TransType 2, and any
                                ' other value gives 200.
                                If EventCode = 1 Then Exit Select
                                Using con As Common.DbConnection = DAL.Common.GetNewConnection
                                    ' Matches on kiosk alone. The Bank join only requires the ECU
                                    ' to belong to an existing bank.
                                    Using com As Common.DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 Panel.ID AS Panel_ID, Panel.Site_ID, Panel.Number " &
                                                                                             "FROM Panel WITH (NOLOCK) " &
                                                                                             "INNER JOIN ECU WITH (NOLOCK) ON ECU.Panel_ID = Panel.ID " &
                                                                                             "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = ECU.Bank_ID " &
                                                                                             "WHERE ECU.Kiosk = @Kiosk " &
                                                                                             "AND Panel.Deleted = 0 ", con)
                                        com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Kiosk", DbDataType.Int, 4, KioskDest))
                                        con.Open()
                                        Using r = com.ExecuteReader
                                            If r.HasRows Then
                                                r.Read()
                                                SiteIDNew = r.Item("Site_ID")
                                                PanelIDNew = r.Item("Panel_ID")
                                                Dim flrnum = CType(r.Item("Number"), Integer)
                                            End If
                                        End Using
                                        con.Close()
                                    End Using
                                End Using
                                If PanelIDNew <> Nothing Then GetFloorInfo(FloorIDNew, FloorNameNew, PanelIDNew, Dest_Floor)
                                InsertTransaction(Cred_ID, SiteIDNew, PanelIDNew, Dest_Floor, FloorNameNew, FloorIDNew, If(EventCode = 2, 2, 200), 14, Transaction_Time, AlarmStatus)
                            Case Is = Enums.ApplicationMessageType.STATUS_RESPONSE
                                If MsByteFirst = Enums.MessageOrder.BYTE_ORDER_BIG_ENDIAN Then
                                    Array.Reverse(rxData, 29, 2) 'change the order of 2 bytes Event Code
                                End If
                                Dim Int_Date As Long = BitConverter.ToUInt64(rxData, 21) 'Date
                                Dim Transaction_Time As Date = SinceJan1601Time.AddTicks(Int_Date) 'Transaction Time
                                Dim i As UInt16 = BitConverter.ToUInt16(rxData, 29)
                        End Select
                    Case Is = Enums.MessageType.MSG_KMP
                    Case Is = Enums.MessageType.MSG_EMC_TCP
                    Case Is = Enums.MessageType.MSG_VERSION_NEGOATION
                    Case Is = Enums.MessageType.MSG_EMC_TEST_TOOL
                End Select
                rxData = rxData.Skip(MessageLength).ToArray
            End While
        Catch ex As Exception
            If SharedValues.Debug Then ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
        Finally
            ' Cleared on every exit path, including the early return and any exception, so the
            ' next call can read again.
            KONEConn.IsReceiving = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds OPEN_DOP for SubType 1 panels and OPEN_COP otherwise. It lists every floor that
    ''' sp_GetKONEAccess returns for the credential at this panel, each as a 4-byte mask with its
    ''' front and rear permission bits.
    ''' </summary>
    Friend Shared Function Open_DOPCOP(ByVal Cred_ID As Guid, ByVal p As Panel) As Byte()

        Dim DataPointer As Integer = 0
        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)

        Dim subType As Byte() = KoneSubHeader1(If(p.SubType = 1, Enums.ApplicationMessageType.OPEN_DOP, Enums.ApplicationMessageType.OPEN_COP))
        Array.Resize(Msg, Msg.Length + subType.Length)
        subType.CopyTo(Msg, Msg.Length - subType.Length)

        ' Fixed part of the payload, with masks appended later. DOP takes 23 bytes: kiosk, 2-byte
        ' floor, 2 reserved, 16 credential, 2 count. COP takes 22 bytes: kiosk, address type, 2
        ' reserved, 16 credential, 2 count.
        Dim MsgData As Byte() = New Byte(If(p.SubType = 1, 22, 21)) {}

        Dim Reserved As UShort = 10000
        ' A single-element array that each row reuses for its mask.
        Dim Mask(0) As UInt32

        Select Case p.SubType
            Case Is = 1
                ' Length = 1+1+2+4(22) TO BE CHECKED
                Dim KioskDest As UInt16 = p.Kiosk
                Dim Dest_Floor As UInt16 = p.Floor_Number
                ' Convert.ToByte raises OverflowException when Kiosk exceeds 255. Nothing here
                ' catches it, so it reaches the caller.
                MsgData(DataPointer) = Convert.ToByte(KioskDest)
                For Each b As Byte In BitConverter.GetBytes(Dest_Floor)
                    DataPointer += 1
                    MsgData(DataPointer) = b
                Next
            Case Is = 2
                ' Length = 1+1+1+4(21) TO BE CHECKED
                Dim Kiosk As UInt16 = p.Kiosk
                MsgData(DataPointer) = Convert.ToByte(Kiosk)
                ' Kiosk Address Type
                Dim Kioskaddrtype As UInt16 = 1
                DataPointer += 1
                MsgData(DataPointer) = Convert.ToByte(Kioskaddrtype)
        End Select

        ' Reserved = 16 bit
        For Each b As Byte In BitConverter.GetBytes(Reserved)
            ' DataPointer is incremented before each write, so these bytes land right after the
            ' last byte of the Select branch: offsets 3–4 for DOP and 2–3 for COP. The credential
            ' then takes 5–20 or 4–19.
            DataPointer += 1
            MsgData(DataPointer) = b
        Next
        ' Credential Group ID
        For Each b As Byte In Cred_ID.ToByteArray
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        Dim dt As New DataTable
        Using com As Common.DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            com.CommandType = CommandType.StoredProcedure
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, p.Site_ID))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DbDataType.UniqueIdentifier, 16, Cred_ID))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, p.ID))
            ' The rows drive both the count and the masks. The procedure must return the columns
            ' Number, DF and DR, which the loop below reads.
            DAL.Common.FillDataTable(com, dt)
        End Using

        ' Number of Destinations
        Dim DestinationCount As UInt16 = dt.Rows.Count
        ' UInt16 conversion throws when more than 65535 rows come back. The count fills the last
        ' two fixed bytes (21–22 for DOP, 20–21 for COP).
        For Each b As Byte In BitConverter.GetBytes(DestinationCount)
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        Dim pollString As String = String.Empty,
            printString As String = $"Credential {pollString}{Environment.NewLine}{Environment.NewLine}{If(p.SubType = 1, $"DOP {p.Kiosk}   Floor {p.Floor_Number} ", $"COP {p.Kiosk} ")}:{Environment.NewLine}{Environment.NewLine}"
        For Each row In dt.Rows
            Dim strLine As String = $"Floor {row("Number")}{Environment.NewLine}"
            ' Each mask holds the floor number in its low bits, plus 0x1000000 for front and
            ' 0x2000000 for rear. For example, floor 5 with both flags gives 0x03000005, written
            ' as 05 00 00 03 in little-endian order.
            Mask(0) = row("Number")

            If row("DF") Then
                Mask(0) = Mask(0) Or &H1000000
            End If
            strLine &= $"Destination Front: {If(row("DF"), "True", "False")} "

            If row("DR") Then
                Mask(0) = Mask(0) Or &H2000000
            End If
            strLine &= $"  Destination Rear: {If(row("DR"), "True", "False")} "
            printString &= $"{strLine}{Environment.NewLine}"

            ' Masks
            Array.Resize(MsgData, MsgData.Length + 4)
            ' MsgData grows by 4 just before each mask, so the array always ends exactly at the
            ' last mask. For example, a DOP with 3 rows has a 23 + 12 = 35-byte payload and a
            ' 64-byte message.
            For Each ba As Byte In BitConverter.GetBytes(Mask(0))
                DataPointer += 1
                MsgData(DataPointer) = ba
            Next
        Next

        '   Append message to Header!
        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, Msg.Length - MsgData.Length)
        ' Resets the pointer to header byte 1 so the four length bytes overwrite the zero
        ' placeholder.
        DataPointer = 1

        'insert message length
        For Each intByte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = intByte
            DataPointer += 1
        Next
        Return Msg
    End Function

    ''' <summary>
    ''' Uses the same layout as the DOP branch of Open_DOPCOP, but sets front and rear bits only on
    ''' the row whose Number equals destinationFloor. Every other permitted floor is listed with its
    ''' number alone. For example, rows 3 and 5 with destinationFloor 5 and DF set give masks
    ''' 0x00000003 and 0x01000005.
    ''' </summary>
    Friend Shared Function Open_DOP_Destination(ByVal Cred_ID As Guid, ByVal p As Panel, ByVal destinationFloor As Byte) As Byte()
        ' THIS SHOULD ONLY BE USED ON DOP
        If p.SubType <> 1 Then Throw New Exception("Open_DOP_Destination: DOP Only")

        Dim DataPointer As Integer = 0
        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)

        Dim subType As Byte() = KoneSubHeader1(Enums.ApplicationMessageType.OPEN_DOP)
        Array.Resize(Msg, Msg.Length + subType.Length)
        subType.CopyTo(Msg, Msg.Length - subType.Length)

        ' 23 fixed bytes, filled exactly: 0 kiosk, 1–2 floor, 3–4 reserved, 5–20 credential, 21–22
        ' count.
        Dim MsgData As Byte() = New Byte(22) {}

        Dim Reserved As UShort = 10000
        Dim Mask As UInt32() = {0}

        ' Length = 1+1+2+4(22) TO BE CHECKED
        Dim KioskDest As UInt16 = p.Kiosk
        Dim Dest_Floor As UInt16 = p.Floor_Number
        MsgData(DataPointer) = Convert.ToByte(KioskDest)
        For Each b As Byte In BitConverter.GetBytes(Dest_Floor)
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        ' Reserved = 16 bit
        For Each b As Byte In BitConverter.GetBytes(Reserved)
            DataPointer += 1
            MsgData(DataPointer) = b
        Next
        ' Credential Group ID
        For Each b As Byte In Cred_ID.ToByteArray
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        Dim dt As New DataTable
        Using com As Common.DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            com.CommandType = CommandType.StoredProcedure
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, p.Site_ID))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DbDataType.UniqueIdentifier, 16, Cred_ID))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, p.ID))
            DAL.Common.FillDataTable(com, dt)
        End Using

        ' Number of Destinations
        Dim DestinationCount As UInt16 = dt.Rows.Count
        For Each b As Byte In BitConverter.GetBytes(DestinationCount)
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        Dim pollString As String = String.Empty
        For Each row In dt.Rows
            ' The mask is reset to the bare floor number for every row, so flags from a previous
            ' row never carry over.
            Mask(0) = row("Number")
            If row("Number") = destinationFloor Then
                If row("DF") Then
                    Mask(0) = Mask(0) Or &H1000000
                End If
                If row("DR") Then
                    Mask(0) = Mask(0) Or &H2000000
                End If
            End If

            ' Masks
            Array.Resize(MsgData, MsgData.Length + 4)
            For Each ba As Byte In BitConverter.GetBytes(Mask(0))
                DataPointer += 1
                MsgData(DataPointer) = ba
            Next
        Next

        '   Append message to Header!
        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, Msg.Length - MsgData.Length)
        DataPointer = 1

        'insert message length
        For Each intByte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = intByte
            DataPointer += 1
        Next
        Return Msg
    End Function

    ''' <summary>
    ''' Builds a DOP_MESSAGE with a 5-byte payload: kiosk byte, 2-byte floor, and a pair count fixed
    ''' at 1. The whole message is 9 + 20 + 5 = 34 bytes.
    ''' </summary>
    Friend Shared Function Dop_Message(ByVal p As Panel) As Byte()

        Dim DataPointer As Integer = 0
        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)

        Dim subType As Byte() = KoneSubHeader1(Enums.ApplicationMessageType.DOP_MESSAGE)
        Array.Resize(Msg, Msg.Length + subType.Length)
        subType.CopyTo(Msg, Msg.Length - subType.Length)
        Dim MsgData As Byte() = New Byte(4) {}

        Dim KioskDest As UInt16 = p.Kiosk
        Dim Dest_Floor As UInt16 = p.Floor_Number

        MsgData(DataPointer) = Convert.ToByte(KioskDest)
        For Each b As Byte In BitConverter.GetBytes(Dest_Floor)
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        ' Number of Pairs
        For Each b As Byte In BitConverter.GetBytes(CType(1, UInt16))
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        '   Append message to Header!
        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, Msg.Length - MsgData.Length)
        DataPointer = 1

        'insert message length
        For Each intByte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = intByte
            DataPointer += 1
        Next
        Return Msg
    End Function

    ''' <summary>
    ''' Builds OPEN_DOP_CALL_TYPE with the same leading fields as Open_DOP_Destination, except that
    ''' Reserved is 1000 and the destination count is one byte. Every permitted floor carries its
    ''' own front and rear bits.
    ''' </summary>
    Friend Shared Function Open_DOP_CallType(ByVal Cred_ID As Guid, ByVal p As Panel) As Byte()

        Dim DataPointer As Integer = 0
        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)

        Dim subType As Byte() = KoneSubHeader1(Enums.ApplicationMessageType.OPEN_DOP_CALL_TYPE)
        Array.Resize(Msg, Msg.Length + subType.Length)
        subType.CopyTo(Msg, Msg.Length - subType.Length)
        Dim MsgData As Byte() = New Byte(22) {}

        Dim Reserved As UInt16 = 1000
        Dim Mask As UInt32() = {0}

        ' Length = 1+1+2+4(22) TO BE CHECKED
        Dim KioskDest As UInt16 = p.Kiosk
        Dim Dest_Floor As UInt16 = p.Floor_Number
        MsgData(DataPointer) = Convert.ToByte(KioskDest) ' TO BE CHECKED
        For Each b As Byte In BitConverter.GetBytes(Dest_Floor)
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        ' Reserved = 16 bit
        For Each b As Byte In BitConverter.GetBytes(Reserved)
            DataPointer += 1
            MsgData(DataPointer) = b
        Next
        ' Credential Group ID
        For Each b As Byte In Cred_ID.ToByteArray
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        ' Number of Destinations

        Dim dt As New DataTable
        Using com As Common.DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            com.CommandType = CommandType.StoredProcedure
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, p.Site_ID))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DbDataType.UniqueIdentifier, 16, Cred_ID))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, p.ID))
            DAL.Common.FillDataTable(com, dt)
        End Using

        Dim DestinationCount As UInt16 = dt.Rows.Count
        DataPointer += 1
        ' The count occupies offset 21 only, so masks start at 22. MsgData started at 23 bytes and
        ' grows by 4 per row, so its final byte stays zero. More than 255 rows makes
        ' Convert.ToByte raise OverflowException.
        MsgData(DataPointer) = Convert.ToByte(DestinationCount)


        For Each row In dt.Rows
            Mask(0) = row("Number")
            If row("DF") Then
                Mask(0) = Mask(0) Or &H1000000
            End If
            If row("DR") Then
                Mask(0) = Mask(0) Or &H2000000
            End If

            ' Masks
            Array.Resize(MsgData, MsgData.Length + 4)
            For Each ba As Byte In BitConverter.GetBytes(Mask(0))
                DataPointer += 1
                MsgData(DataPointer) = ba
            Next
        Next

        '   Append message to Header!
        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, Msg.Length - MsgData.Length)
        DataPointer = 1

        'insert message length
        For Each intByte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = intByte
            DataPointer += 1
        Next

        Return Msg
    End Function

    ''' <summary>
    ''' Builds a site-wide default mask: DOP_GLOBAL_DEFAULT_MASK when MaskType is Source, and
    ''' COP_GLOBAL_DEFAULT_MASK otherwise. It reserves one 4-byte slot per floor, up to the largest
    ''' bank size found on the site.
    ''' </summary>
    Friend Shared Function Global_Mask(ByVal Site_ID As Guid, ByVal MaskType As Enums.MaskType, ByVal state As Enums.State) As Byte()
        Dim DataPointer As Integer = 0
        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)

        ' Send Global Mask
        Dim subType As Byte() = KoneSubHeader1(If(MaskType = Enums.MaskType.Source, Enums.ApplicationMessageType.DOP_GLOBAL_DEFAULT_MASK, Enums.ApplicationMessageType.COP_GLOBAL_DEFAULT_MASK))
        Array.Resize(Msg, Msg.Length + subType.Length)
        subType.CopyTo(Msg, Msg.Length - subType.Length)

        Dim maxfloors = GetSiteBankMaxFloorsUsed(Site_ID)

        ' Sized for maxfloors slots plus 4 fixed bytes. For example, maxfloors 40 gives 164 bytes
        ' and a message of 9 + 20 + 164 = 193 bytes.
        Dim MsgData As Byte() = New Byte(maxfloors * 4 + 3) {}

        Dim Control As UInt16
        ' Control byte is 1 for Disconnected and 2 for Connected. Any other state leaves it 0.
        ' Byte 1 always stays zero.
        If state = Enums.State.Disconnected Then Control = Control Or &H1
        If state = Enums.State.Connected Then Control = Control Or &H2
        MsgData(0) = Convert.ToByte(Control)

        ' Offsets 2–3 receive the floor count (a UInt16, so two bytes), and masks start at 4.
        DataPointer = 2

        Dim dt As New DataTable
        Using com As Common.DbCommand = DAL.Common.GetNewCommand("SELECT Floor_Number, [Type], [State], Source_Front, Source_Rear, Destination_Front, Destination_Rear " &
                                                                 "FROM KONEGLobalMask " &
                                                                 "WHERE Site_ID = @Site_ID " &
                                                                 "AND [Type] = @Type " &
                                                                 "AND [State] = @State " &
                                                                 "ORDER BY Floor_Number")
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@State", DbDataType.Int, 4, state))
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, MaskType))

            DAL.Common.FillDataTable(com, dt)
        End Using

        ' Number of Floors
        For Each byteData As Byte In BitConverter.GetBytes(maxfloors)
            MsgData(DataPointer) = byteData
            DataPointer += 1
        Next

        Dim printString As String = $"Global {If(state = Enums.State.Connected, "Connected", "Disconnected")} Mask: {Environment.NewLine}{Environment.NewLine}"
        For Each row In dt.Rows
            ' Rows are ordered by floor number, so once one floor exceeds maxfloors every later
            ' row does too. Masks are packed in row order from offset 4, not placed by floor
            ' number, and slots after the last row stay zero.
            If row("Floor_Number") > maxfloors Then Exit For
            Dim strLine As String = $"Floor {row("Floor_Number")}{Environment.NewLine}"
            ' Mask bits are 0x1 destination front and 0x2 destination rear. Source masks also use
            ' 0x8 source front and 0x10 source rear. For example, destination front plus source
            ' rear gives 0x11.
            Dim Mask As Integer = 0

            If row("Destination_Front") Then
                Mask = Mask Or &H1
            End If
            strLine &= $"Destination Front: {If(row("Destination_Front"), "True", "False")} "

            If row("Destination_Rear") Then
                Mask = Mask Or &H2
            End If
            strLine &= $"  Destination Rear: {If(row("Destination_Rear"), "True", "False")} "

            '--- Source
            If MaskType = Enums.MaskType.Source Then

                If row("Source_Front") Then
                    Mask = Mask Or &H8
                End If
                strLine &= $"  Source Front: {If(row("Source_Front"), "True", "False")} "

                If row("Source_Rear") Then
                    Mask = Mask Or &H10
                End If
                strLine &= $"  Source Rear: {If(row("Source_Rear"), "True", "False")} "
            End If
            printString &= $"{strLine}{Environment.NewLine}"

            '   Masks
            For Each b As Byte In BitConverter.GetBytes(Mask)
                MsgData(DataPointer) = b
                DataPointer += 1
            Next
        Next

        '   Append message to Header!
        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, Msg.Length - MsgData.Length)
        DataPointer = 1

        'insert message length
        For Each intByte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = intByte
            DataPointer += 1
        Next
        Return Msg
    End Function

    ''' <summary>
    ''' Builds a per-panel default mask: DOP_DEFAULT_MASK for SubType 1 and COP_DEFAULT_MASK
    ''' otherwise. Connected state reads sp_GetKONEConnectedMask, and any other state reads the
    ''' panel's KONEMask rows ordered by floor.
    ''' </summary>
    Friend Shared Function Specific_Mask(ByVal p As Panel, ByVal state As Enums.State) As Byte()

        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_ACCESS_CONTROL, Enums.MessageType.MSG_ACCESS_CONTROL)
        ' Send Specific Mask
        Dim SubHeader As Byte() = KoneSubHeader1(If(p.SubType = 1, Enums.ApplicationMessageType.DOP_DEFAULT_MASK, Enums.ApplicationMessageType.COP_DEFAULT_MASK))
        Array.Resize(Msg, Msg.Length + SubHeader.Length)
        SubHeader.CopyTo(Msg, Msg.Length - SubHeader.Length)

        Dim dt As New DataTable
        Using com As Common.DbCommand = DAL.Common.GetNewCommand
            ' The shared @Panel_ID parameter is added first. Each branch then sets its own command
            ' text, and the procedure branch also sets the command type.
            com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, p.ID))

            If state = Enums.State.Connected Then
                com.CommandType = CommandType.StoredProcedure
                com.CommandText = "sp_GetKONEConnectedMask"
                DAL.Common.FillDataTable(com, dt)
            Else
                com.CommandText = "SELECT Floor_Number, [State], Destination_Front, Destination_Rear " &
                                "FROM KONEMask " &
                                "WHERE Panel_ID = @Panel_ID " &
                                "ORDER BY Floor_Number"
                DAL.Common.FillDataTable(com, dt)
            End If
        End Using

        Dim FloorCount As UInt16 = dt.Rows.Count
        ' DOP layout: 0 control, 1 zero, 2 kiosk, 3–4 floor, 5–6 count, masks from 7. COP layout:
        ' 0 control, 1 zero, 2 kiosk, 3 address type 1, 4–5 count, masks from 6. Each size is one
        ' byte more than is written, so a zero byte follows the masks. For example, a DOP with 3
        ' floors gives 20 bytes.
        Dim MsgData As Byte() = New Byte(If(p.SubType = 1, 8 + (FloorCount * 4) - 1, 7 + (FloorCount * 4) - 1)) {}
        Dim Control As UInt16 = 0
        If state = Enums.State.Disconnected Then Control = Control Or &H1
        If state = Enums.State.Connected Then Control = Control Or &H2
        MsgData(0) = Convert.ToByte(Control)

        ' Offset 3 is where the DOP floor number goes; the COP branch moves the pointer to 4.
        Dim DataPointer As Integer = 3
        If p.SubType = 1 Then
            Dim KioskDest As UInt16 = p.Kiosk
            MsgData(2) = Convert.ToByte(KioskDest)
            For Each b As Byte In BitConverter.GetBytes(CType(p.Floor_Number, UInt16))
                MsgData(DataPointer) = b
                DataPointer += 1
            Next
        Else
            Dim KioskDest As UInt16 = p.Kiosk
            MsgData(2) = Convert.ToByte(KioskDest)
            Dim Kioskaddrtype As UInt16 = 1
            MsgData(3) = Convert.ToByte(Kioskaddrtype)
            DataPointer = 4
        End If

        ' Number of Floors
        For Each b As Byte In BitConverter.GetBytes(FloorCount)
            MsgData(DataPointer) = b
            DataPointer += 1
        Next

        Dim printString As String = $"Specific {If(state = Enums.State.Connected, "Connected", "Disconnected")} mask {If(p.SubType = 1, $"DOP {p.Kiosk}   Floor {p.Floor_Number} ", $"COP {p.Kiosk} ")}:{Environment.NewLine}{Environment.NewLine}"

        For Each row In dt.Rows
            ' Whichever floor column the result carries is compared with the row count, and a
            ' larger floor ends the loop. For example, floors 1, 2 and 5 give a count of 3, so
            ' floor 5 stops it and only two masks are written.
            If dt.Columns.Contains("Floor_Number") Then
                If row("Floor_Number") > FloorCount Then Exit For
            End If
            If dt.Columns.Contains("Number") Then
                If row("Number") > FloorCount Then Exit For
            End If
            Dim strLine As String = $"Floor {If(row.Table.Columns.Contains("Number"), row("Number"), row("Floor_Number"))}{Environment.NewLine}"
            Dim Mask As Integer = 0

            ' For connected data, Status = 1 selects the On-mode columns and any other Status
            ' selects the Off-mode ones. Both set 0x1 for front and 0x2 for rear.
            If state = Enums.State.Connected Then
                If row("Status") = 1 Then
                    If row("DestinationFrontOnMode") Then
                        Mask = Mask Or &H1
                    End If
                    strLine &= $"Destination Front: {If(row("DestinationFrontOnMode"), "True", "False")} "

                    If row("DestinationRearOnMode") Then
                        Mask = Mask Or &H2
                    End If
                    strLine &= $"  Destination Rear: {If(row("DestinationRearOnMode"), "True", "False")} "
                Else
                    If row("DestinationFrontOffMode") Then
                        Mask = Mask Or &H1
                    End If
                    strLine &= $"Destination Front: {If(row("DestinationFrontOffMode"), "True", "False")} "

                    If row("DestinationRearOffMode") Then
                        Mask = Mask Or &H2
                    End If
                    strLine &= $"  Destination Rear: {If(row("DestinationRearOffMode"), "True", "False")} "
                End If
            Else
                If row("Destination_Front") Then
                    Mask = Mask Or &H1
                End If
                strLine &= $"Destination Front: {If(row("Destination_Front"), "True", "False")} "

                If row("Destination_Rear") Then
                    Mask = Mask Or &H2
                End If
                strLine &= $"  Destination Rear: {If(row("Destination_Rear"), "True", "False")} "
            End If

            printString &= $"{strLine}{Environment.NewLine}"

            '   Masks
            For Each b As Byte In BitConverter.GetBytes(Mask)
                MsgData(DataPointer) = b
                DataPointer += 1
            Next
        Next

        '   Append message to Header!
        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, Msg.Length - MsgData.Length)
        DataPointer = 1

        '   Insert message length
        For Each b As Byte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = b
            DataPointer += 1
        Next
        Return Msg
    End Function

    ''' <summary>
    ''' Builds a destination-call request under a different application id and message type from the
    ''' access-control builders. It asks for travel from the panel's floor to destinationFloor, on
    ''' destinationSide, for passenger_id.
    ''' </summary>
    Friend Shared Function DESTINATION_CALL(ByVal passenger_id As Guid, ByVal p As Panel, ByVal destinationFloor As UInt16, ByVal destinationSide As UInt16) As Byte()
        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_DESTINATION_CALL, Enums.MessageType.MSG_DESTINATION_CALL)

        ' SubHeader
        Dim SubHeader As Byte() = KoneSubHeader1(Enums.ApplicationMessageType.DESTINATION_CALL)
        Array.Resize(Msg, Msg.Length + SubHeader.Length)
        SubHeader.CopyTo(Msg, Msg.Length - SubHeader.Length)

        ' Send 
        Dim DataPointer As Integer = 0
        ' 27-byte payload, filled exactly: 0–1 kiosk (two bytes here, one byte elsewhere), 2–3
        ' source floor 0, 4 address type 1, 5–20 passenger id, 21 from floor, 22 group 0xFF, 23 to
        ' floor, 24 side, 25 value 1, 26 reserved 0xFF. The message totals 56 bytes.
        Dim MsgData As Byte() = New Byte(26) {}
        Dim kioskdest As UInt16 = p.Kiosk
        Dim srcfloor As UInt16 = 0
        Dim kioskaddrtype As UInt16 = 1
        Dim fromfloor As UInt16 = p.Floor_Number
        Dim passgroup As UInt16 = &HFF
        Dim tofloor As UInt16 = destinationFloor
        Dim destside As UInt16 = destinationSide
        Dim virtualcons As UInt16 = 1
        Dim reserved As UInt16 = &HFF

        For Each b As Byte In BitConverter.GetBytes(kioskdest)
            MsgData(DataPointer) = b
            DataPointer += 1
        Next

        For Each b As Byte In BitConverter.GetBytes(srcfloor)
            MsgData(DataPointer) = b
            DataPointer += 1
        Next

        MsgData(DataPointer) = Convert.ToByte(kioskaddrtype)
        DataPointer += 1

        For Each b As Byte In passenger_id.ToByteArray
            MsgData(DataPointer) = b
            DataPointer += 1
        Next

        ' Convert.ToByte raises OverflowException for a floor or side value above 255. This method
        ' has no Catch, so the exception reaches the caller.
        MsgData(DataPointer) = Convert.ToByte(fromfloor)
        DataPointer += 1

        MsgData(DataPointer) = Convert.ToByte(passgroup)
        DataPointer += 1

        MsgData(DataPointer) = Convert.ToByte(tofloor)
        DataPointer += 1

        MsgData(DataPointer) = Convert.ToByte(destside)
        DataPointer += 1

        MsgData(DataPointer) = Convert.ToByte(virtualcons)
        DataPointer += 1

        MsgData(DataPointer) = Convert.ToByte(reserved)
        DataPointer += 1

        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, (Msg.Length - MsgData.Length))

        'insert message length
        DataPointer = 1

        For Each b As Byte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = b
            DataPointer += 1
        Next
        Return Msg
    End Function

    ''' <summary>
    ''' Builds a TRANSPORTATION_MESSAGE with a 35-byte payload. Because the pointer is incremented
    ''' first, offset 0 stays zero, the passenger id fills 1–16 and offsets 17–34 stay zero. The
    ''' message totals 64 bytes.
    ''' </summary>
    Friend Shared Function Tansportation_Message(ByVal passenger_id As Guid, ByVal p As Panel) As Byte()
        Dim Msg As Byte() = KoneHeader(Enums.ApplicationID.APP_DESTINATION_CALL, Enums.MessageType.MSG_DESTINATION_CALL)

        ' SubHeader
        Dim SubHeader As Byte() = KoneSubHeader1(Enums.ApplicationMessageType.TRANSPORTATION_MESSAGE)
        Array.Resize(Msg, Msg.Length + SubHeader.Length)
        SubHeader.CopyTo(Msg, Msg.Length - SubHeader.Length)

        ' Send 
        Dim DataPointer As Integer = 0
        Dim MsgData As Byte() = New Byte(34) {}

        For Each b As Byte In passenger_id.ToByteArray
            DataPointer += 1
            MsgData(DataPointer) = b
        Next

        Array.Resize(Msg, Msg.Length + MsgData.Length)
        MsgData.CopyTo(Msg, (Msg.Length - MsgData.Length))

        'insert message length
        DataPointer = 1

        For Each b As Byte In BitConverter.GetBytes(Msg.Length)
            Msg(DataPointer) = b
            DataPointer += 1
        Next
        Return Msg
    End Function

    ''' <summary>
    ''' Checks the socket and reconnects it when needed, then returns whether it is connected. A
    ''' socket that the peer has closed, or that points at another address or port, is closed first.
    ''' A fresh socket is then opened and greeted with a heartbeat. The call can block for the
    ''' connect attempt plus a one-second pause on failure.
    ''' </summary>
    Friend Shared Function IsConnected(ByRef koneConnection As KONEConnection) As Boolean
        Try
            ' CloseSocket is called only when the socket still reports Connected, which keeps it
            ' from running on a socket that is already down.
            If Not IsConnectionAlive(koneConnection.Sock) Then
                If koneConnection.Sock.Connected Then CloseSocket(koneConnection)
            End If
            ' A socket connected anywhere other than the configured endpoint is dropped, so a
            ' changed Host or Port forces a reconnect. Host is compared as text against the remote
            ' IP address string.
            If koneConnection.Sock.Connected AndAlso TypeOf koneConnection.Sock.RemoteEndPoint Is Net.IPEndPoint Then
                If CType(koneConnection.Sock.RemoteEndPoint, Net.IPEndPoint).Address.ToString <> koneConnection.Host OrElse CType(koneConnection.Sock.RemoteEndPoint, Net.IPEndPoint).Port <> koneConnection.Port Then
                    CloseSocket(koneConnection)
                End If
            End If
            If Not koneConnection.Sock.Connected Then
                CloseSocket(koneConnection)
                ' Every reconnect builds a new Socket with a 1 s receive timeout and a 5 s send
                ' timeout. Receive relies on the receive timeout so that a read cannot block
                ' indefinitely.
                koneConnection.Sock = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp) With {.ReceiveTimeout = 1000, .SendTimeout = 5000}
                Try
                    koneConnection.Sock.Connect(koneConnection.Host, koneConnection.Port)
                Catch ex As Exception
                    ' A failed connect is only logged at info level. The Connected check that
                    ' follows decides the outcome.
                    ErrorManagement.LogInfo(ex.Message)
                End Try
                If koneConnection.Sock.Connected Then
                    ErrorManagement.LogInfo($"Connection Made To Network Port : {koneConnection.Host}:{koneConnection.Port}")
                    ' A heartbeat is the first message sent on each new connection.
                    koneConnection.Sock.Send(KONE.HeartBeat)
                End If
            End If
        Catch ex As Net.Sockets.SocketException
            ' Socket errors just close the connection. The Finally block still logs and waits.
            CloseSocket(koneConnection)
        Catch ex As Exception
            If SharedValues.Debug Then ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
        Finally
            ' The one-second sleep on failure spaces out repeated connection attempts by callers
            ' that retry in a loop.
            If Not koneConnection.Sock.Connected Then
                ErrorManagement.LogError($"Failed to open Network Port : {koneConnection.Host}:{koneConnection.Port}")
                Thread.Sleep(1000)
            End If
        End Try
        Return koneConnection.Sock.Connected
    End Function

    ''' <summary>
    ''' Shutdown and Disconnect are tried separately, so a throw from the first still lets the
    ''' second run, and both ignore errors on an already closed socket. HasHeartBeat is cleared so
    ''' that a new heartbeat must arrive after reconnecting.
    ''' </summary>
    Private Shared Sub CloseSocket(ByRef koneConnection As KONEConnection)
        Try
            koneConnection.Sock.Shutdown(Net.Sockets.SocketShutdown.Both)
        Catch ex As Exception

        End Try
        Try
            koneConnection.Sock.Disconnect(True)
        Catch ex As Exception

        End Try
        koneConnection.HasHeartBeat = False
    End Sub

    ''' <summary>
    ''' Poll with a 1-microsecond wait is true when data is pending or the connection has closed or
    ''' reset. Requiring Available = 0 leaves only the closed case, which is reported as not alive.
    ''' A SocketException also counts as not alive.
    ''' </summary>
    Private Shared Function IsConnectionAlive(ByVal socket As Socket) As Boolean
        Try
            Return Not (socket.Poll(1, SelectMode.SelectRead) AndAlso (socket.Available = 0))
        Catch ex As SocketException
            Return False
        End Try
    End Function
#End Region

#Region "Header Builders"
    ''' <summary>
    ''' Builds the 9-byte header: 0 flag byte, 1–4 length placeholder, 5–6 application id, 7–8
    ''' message type. Every builder patches bytes 1–4 once the full message is assembled.
    ''' </summary>
    Private Shared Function KoneHeader(ByVal ApplicationID As Enums.ApplicationID, ByVal MessageType As Enums.MessageType) As Byte()

        Dim FirstByte As Integer = &H81 '1000 0001
        ' Left at its default of 0, so the length field starts zeroed.
        Dim MessageLength As Integer
        Dim BytePointer As Integer = 0

        ' Reserve and Message Length will be inserted during the send
        Dim ReturnCommand(8) As Byte
        ReturnCommand(0) = Convert.ToByte(FirstByte)
        For Each b As Byte In BitConverter.GetBytes(MessageLength)
            BytePointer += 1
            ReturnCommand(BytePointer) = b
        Next
        BytePointer = 4
        ' Convert.ToUInt16 throws if an enum value falls outside 0–65535.
        For Each b As Byte In BitConverter.GetBytes(Convert.ToUInt16(ApplicationID))
            BytePointer += 1
            ReturnCommand(BytePointer) = b
        Next
        BytePointer = 6
        For Each b As Byte In BitConverter.GetBytes(Convert.ToUInt16(MessageType))
            BytePointer += 1
            ReturnCommand(BytePointer) = b
        Next

        Return ReturnCommand
    End Function

    ''' <summary>
    ''' Builds the 20-byte sub-header: 0–1 event code (the subtype passed in), 2 and 3 both 1, 4–7
    ''' the next sequence number, 8–11 client time 0, 12–19 server time in ticks. Receive reads
    ''' incoming sub-headers at these offsets plus 9.
    ''' </summary>
    Private Shared Function KoneSubHeader1(ByVal MessageType As Integer) As Byte()

        Dim ReturnBytes As Byte() = New Byte(19) {}
        Dim Pointer As Integer = 0

        ' CType to UShort throws when MessageType lies outside 0–65535.
        Dim EventCode = CType(MessageType, UShort)
        Dim IsEvent As Integer = 1
        Dim IsAct As Integer = 1

        Dim SequenceNumber As Integer = GetNextMsgNumber()
        Dim ClientTimeStamp As Integer = 0
        Dim ServerTimeStamp As Long = SinceJanuary1601Stamp()


        '   Event Type [2 bytes]
        '   Event Occurrence Counter [4 bytes]
        '   Event Date and Time [8 bytes]

        '   Sub-Header
        For Each b As Byte In BitConverter.GetBytes(EventCode)
            ReturnBytes(Pointer) = b
            Pointer += 1
        Next
        ' IsEvent = True
        ReturnBytes(2) = Convert.ToByte(IsEvent)
        'IsAct = True
        ReturnBytes(3) = Convert.ToByte(IsAct)

        'Event Occurence Counter (sequance number used)
        Pointer = 4
        For Each b As Byte In BitConverter.GetBytes(SequenceNumber)
            ReturnBytes(Pointer) = b
            Pointer += 1
        Next

        Pointer = 8

        'Event Date and Time (concentrator date and time when event happened)

        For Each b As Byte In BitConverter.GetBytes(ClientTimeStamp)
            ReturnBytes(Pointer) = b
            Pointer += 1
        Next

        Pointer = 12


        For Each b As Byte In BitConverter.GetBytes(ServerTimeStamp)
            ReturnBytes(Pointer) = b
            Pointer += 1
        Next

        Return ReturnBytes
    End Function

    ''' <summary>
    ''' Converts the base date to local time and subtracts it from local Now, so both operands share
    ''' one clock and the result is in 100-nanosecond ticks. HeartBeat and KoneSubHeader1 write it
    ''' as 8 bytes.
    ''' </summary>
    Private Shared Function SinceJanuary1601Stamp() As Long
        Dim Jan1601 = DateTime.SpecifyKind(New DateTime(1601, 1, 1), DateTimeKind.Utc).ToLocalTime
        Return Now.Subtract(Jan1601).Ticks()
    End Function

#End Region

#Region "Database"

    ''' <summary>
    ''' INSERT ... SELECT writes one Alarm row per person linked to the credential through
    ''' PersonCredentials. No row is written when the credential has no linked person, or when
    ''' Credential_ID is empty and so sent as NULL.
    ''' </summary>
    Private Shared Sub InsertTransaction(ByVal Credential_ID As Guid, ByVal Site_ID As Guid, ByVal Panel_ID As Guid, ByVal Dest_Floor As Integer, ByVal Floor_Name As String, ByVal Floor_ID As Guid, ByVal TransType As Integer, ByVal DeviceType As Integer, ByVal DT As Date, ByVal alarmstatus As String)
        Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using com As Common.DbCommand = DAL.Common.GetNewCommand("INSERT INTO Alarm (ID, Credential_Number, GivenName, Surname, Type, [DateTime], Status, DateTimeDone, Site_ID, Panel_ID, TransType, AccessType_ID, Credential_ID, Person_ID, Location, DeviceType, Device_Number) " &
                                                                     "SELECT NewID(), Credential.Number, Person.GivenName, Person.Surname, 2, @DateTime, @Status, @DateTime, @Site_ID, @Panel_ID, @TransType,  @AccessType_ID, @Credential_ID, Person.ID, @Location, @DeviceType, @Device_Number " &
                                                                     "FROM Credential WITH (NOLOCK) " &
                                                                     "INNER JOIN PersonCredentials PC WITH (NOLOCK) ON PC.Credential_ID = Credential.ID " &
                                                                     "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PC.Person_ID " &
                                                                     "WHERE Credential.ID = @Credential_ID ", con)
                ' Stored as UTC text to whole seconds. ToUniversalTime treats an unspecified-kind
                ' date, such as one built with AddTicks in Receive, as local.
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(DT.ToUniversalTime(), "yyyy-MM-dd HH:mm:ss")))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Status", DbDataType.NVarChar, 1, alarmstatus))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, TransType))
                ' An empty Guid, or an empty floor name below, is stored as NULL rather than as a
                ' zero value.
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@AccessType_ID", DbDataType.UniqueIdentifier, 16, If(Floor_ID <> Guid.Empty, Floor_ID, DBNull.Value)))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, If(Credential_ID <> Guid.Empty, Credential_ID, DBNull.Value)))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Dest_Floor))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DbDataType.NVarChar, 60, If(Floor_Name = String.Empty, DBNull.Value, Floor_Name)))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@DeviceType", DbDataType.Int, 4, DeviceType))
                con.Open()
                com.ExecuteNonQuery()
                con.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fills Floor_ID and Floor_Name from the first floor with this number in a bank served by the
    ''' panel's non-deleted ECU. When no row matches, or Panel_ID is empty, both ByRef arguments
    ''' keep the values the caller passed.
    ''' </summary>
    Private Shared Sub GetFloorInfo(ByRef Floor_ID As Guid, ByRef Floor_Name As String, ByVal Panel_ID As Guid, ByVal Dest_Floor As Integer)
        If Panel_ID = Nothing Then
            Return
        End If
        Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using com As Common.DbCommand = DAL.Common.GetNewCommand("SELECT [Floor].ID, [Floor].Name " &
                                                                     "FROM [Floor] WITH (NOLOCK) " &
                                                                     "INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = [Floor].ID " &
                                                                     "INNER JOIN Bank WITH (NOLOCK) ON Bank.ID = BankFloors.Bank_ID " &
                                                                     "INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = Bank.ID " &
                                                                     "WHERE ECU.Panel_ID = @Panel_ID " &
                                                                     "AND [Floor].Number = @Floor_Number " &
                                                                     "AND ECU.Deleted = 0 ", con)
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Floor_Number", DbDataType.Int, 4, Dest_Floor))
                con.Open()
                Using r = com.ExecuteReader
                    If r.HasRows Then
                        r.Read()
                        Floor_ID = r.Item("ID")
                        Floor_Name = r.Item("Name")
                    End If
                End Using
                con.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Parses each pair of hex characters into one byte: "1A2B" becomes {26, 43}. An odd-length
    ''' string throws on the last Substring.
    ''' </summary>
    Private Shared Function StringToByteArray(ByVal hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length).Where(Function(x As Integer) x Mod 2 = 0).Select(Function(x) Convert.ToByte(hex.Substring(x, 2), 16)).ToArray
    End Function

    ''' <summary>
    ''' Returns the site owning the most non-deleted Type 13 panels on the given communication
    ''' server, or Guid.Empty when there are none. Returning inside the Using blocks still disposes
    ''' the reader, command and connection.
    ''' </summary>
    Friend Shared Function GetSite_ID(ByVal ID As Guid) As Guid
        Dim query As String = "SELECT TOP 1 Panel.Site_ID, COUNT(Panel.Site_ID) AS TotalCount " &
                              "FROM Panel " &
                              "INNER JOIN CommunicationServers ON CommunicationServers.ID = Panel.CommsLocation " &
                              "WHERE Panel.Type = 13 " &
                              "AND Panel.Deleted = 0  " &
                              "AND CommunicationServers.ID = @ID " &
                              "GROUP BY Panel.Site_ID " &
                              "ORDER BY TotalCount DESC"

        Using con As Common.DbConnection = DAL.Common.GetNewConnection
            Using com As Common.DbCommand = DAL.Common.GetNewCommand(query, con)
                com.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                con.Open()
                Using r = com.ExecuteReader
                    If r.HasRows Then
                        r.Read()
                        Return CType(r.Item("Site_ID"), Guid)
                    End If
                End Using
                con.Close()
            End Using
        End Using
        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Builds one Panel per row for non-deleted network panels (CommsType 1, Type 13) on this comms
    ''' server whose site is neither deleted nor suspended. Any exception is swallowed, and the
    ''' panels read before it are still returned.
    ''' </summary>
    Friend Shared Function GetAllKONEPanels(ByRef CommsObj As Comms) As List(Of Panel)
        Dim Panels As New List(Of Panel)
        Try
            Dim Query As String = "SELECT Panel.ID, " &
                                  "Panel.Type, " &
                                  "ECU.SubType, " &
                                  "Panel.SerialNumber, " &
                                  "Panel.Password, " &
                                  "Panel.OldPassword, " &
                                  "Panel.CommsBaudRate, " &
                                  "Panel.CommsType, " &
                                  "Panel.CommsPort, " &
                                  "Panel.CommsIPAddress, " &
                                  "DeviceStatus.Status, " &
                                  "DeviceStatus.CommsErrorCount, " &
                                  "Panel.Name, " &
                                  "Panel.RegionalTimeZone, " &
                                  "Panel.ExtendedMemory, " &
                                  "Panel.FirmwareVersion, " &
                                  "ECU.Kiosk, " &
                                  "ECU.Floor_Number, " &
                                  "Site.ID AS Site_ID, " &
                                  "Site.CustomID, " &
                                  "Site.Name AS Site_Name, " &
                                  "Panel.Number " &
                                  "FROM Panel WITH (NOLOCK) " &
                                  "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " &
                                  "INNER JOIN CommunicationServers WITH (NOLOCK) ON CommunicationServers.ID = Panel.CommsLocation " &
                                  "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                  "INNER JOIN ECU ON ECU.Panel_ID = Panel.ID " &
                                  "WHERE Panel.Deleted = 0 " &
                                  "AND Panel.CommsType = 1 " &
                                  "AND Site.PollingSuspended = 0 " &
                                  "AND Site.Deleted = 0 " &
                                  "AND Panel.Type = 13 " &
                                  "AND Panel.CommsLocation = @ID "
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using com As Common.DbCommand = DAL.Common.GetNewCommand(Query, con)
                    com.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                    con.Open()
                    Using r = com.ExecuteReader
                        If r.HasRows Then
                            While r.Read
                                ' TransactionLength depends on CommsObj.In17ByteMode: 29 when it
                                ' is set, 33 otherwise.
                                Dim p As New Panel(CommsObj) With {.TransactionLength = If(CommsObj.In17ByteMode, 29, 33)}
                                p.ID = r.Item("ID")
                                p.Name = r.Item("Name")
                                p.Site_ID = r.Item("Site_ID")
                                If Not IsDBNull(r.Item("CustomID")) Then p.SiteCustomID = CType(r.Item("CustomID"), String)
                                p.SiteName = CType(r.Item("Site_Name"), String)
                                p.TimeZone = CType(r.Item("RegionalTimeZone"), String)
                                p.Type = CType(r.Item("Type"), Integer)
                                p.SubType = CType(r.Item("SubType"), Integer)
                                p.Serial = CType(r.Item("SerialNumber"), String)
                                p.Status = CType(r.Item("Status"), Integer)
                                p.Password = CType(r.Item("Password"), String)
                                p.ExtendedMemory = CType(r.Item("ExtendedMemory"), Boolean)
                                p.Number = CType(r.Item("Number"), Integer)
                                If Not IsDBNull(r.Item("FirmwareVersion")) AndAlso IsNumeric(r.Item("FirmwareVersion")) Then
                                    p.FirmwareVersion = CType(r.Item("FirmwareVersion"), Decimal)
                                Else
                                    p.FirmwareVersion = 0
                                End If
                                ' With no old password on record, OldPass falls back to the
                                ' current Password.
                                If Not IsDBNull(r.Item("OldPassword")) Then
                                    p.OldPass = CType(r.Item("OldPassword"), String)
                                Else
                                    p.OldPass = CType(r.Item("Password"), String)
                                End If
                                If Not IsDBNull(r.Item("CommsErrorCount")) Then
                                    p.ErrorCount = CType(r.Item("CommsErrorCount"), Integer)
                                Else
                                    p.ErrorCount = 0
                                End If
                                If Not IsDBNull(r.Item("CommsBaudRate")) Then
                                    ' Only baud codes 0 and 1 are mapped. Any other value leaves
                                    ' PortSpeed at its Panel default.
                                    Select Case r.Item("CommsBaudRate")
                                        Case 0
                                            p.PortSpeed = 0
                                        Case 1
                                            p.PortSpeed = 1
                                    End Select
                                Else
                                    p.PortSpeed = 0
                                End If
                                p.ConnectionType = Enums.ConnectionType.Network
                                p.Port = CType(r.Item("CommsPort"), Integer)
                                If Not IsDBNull(r.Item("CommsIPAddress")) Then
                                    p.IP = CType(r.Item("CommsIPAddress"), String)
                                Else
                                    p.IP = String.Empty
                                End If
                                ' Kiosk is read for SubType 1 and 2, and Floor_Number only for
                                ' SubType 1. The message builders write these as the kiosk and
                                ' floor fields.
                                Select Case p.SubType
                                    'DOP Kiosk floor
                                    Case 1
                                        p.Kiosk = CType(r.Item("Kiosk"), Integer)
                                        p.Floor_Number = CType(r.Item("Floor_Number"), Integer)
                                        'COP kiosk
                                    Case 2
                                        p.Kiosk = CType(r.Item("Kiosk"), Integer)
                                End Select
                                Panels.Add(p)
                            End While
                        End If
                    End Using
                    con.Close()
                End Using

            End Using
        Catch ex As Exception

        End Try
        Return Panels
    End Function

    ''' <summary>
    ''' Counts floors per non-deleted bank on the site that has an ECU on a non-deleted Type 13
    ''' panel, and returns the largest count. For example, banks with 12 and 20 floors give 20.
    ''' Global_Mask uses this to size its mask slots.
    ''' </summary>
    Private Shared Function GetSiteBankMaxFloorsUsed(ByRef Site_ID As Guid) As UInt16
        If Site_ID <> Guid.Empty Then
            Using con As Common.DbConnection = DAL.Common.GetNewConnection
                Using com As Common.DbCommand = DAL.Common.GetNewCommand("SELECT MAX(TotalFloors) MaxBanks " &
                                                                         "FROM ( " &
                                                                         "SELECT Bank.ID, " &
                                                                         "COUNT(BankFloors.Floor_ID) AS TotalFloors " &
                                                                         "FROM Bank WITH (NOLOCK) " &
                                                                         "INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Bank_ID = Bank.ID " &
                                                                         "INNER JOIN " &
                                                                         "(SELECT ECU.Bank_ID " &
                                                                         "FROM ECU WITH (NOLOCK) " &
                                                                         "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ECU.Panel_ID " &
                                                                         "WHERE Panel.Deleted = 0 " &
                                                                         "AND Panel.Type = 13 " &
                                                                         "AND Panel.Site_ID = @Site_ID " &
                                                                         "GROUP BY ECU.Bank_ID) AS KONEBanks ON KONEBanks.Bank_ID = Bank.ID " &
                                                                         "WHERE Bank.Site_ID = @Site_ID " &
                                                                         "AND Bank.Deleted = 0 " &
                                                                         "GROUP BY Bank.ID) AS BankFloorCount", con)
                    com.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    con.Open()
                    Using r = com.ExecuteReader
                        If r.HasRows Then
                            r.Read()
                            Return CType(r.Item("MaxBanks"), UInt16)
                        End If
                    End Using
                    con.Close()
                End Using
            End Using
        End If
        ' Fallback returned when Site_ID is empty or the query yields no row.
        Return 40 ' kone safety measures
    End Function

#End Region

End Class
