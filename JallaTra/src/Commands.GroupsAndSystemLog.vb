Imports System.Data.Common

Partial Friend Class Commands

    ''' <summary>
    ''' Builds one 64-position slice of the access-group table for up to 8 groups, interleaved
    ''' position by position: one byte from each of the 8 group rows per character position. XTurn
    ''' picks the slice: XTurn 0 covers positions 1-64, XTurn 2 covers 129-192.
    ''' </summary>
    Friend Shared Sub CreateGroupPackage(ByVal UpldGroupArray() As String, ByRef SendPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, XTurn As Integer)

        Dim AuxArray(7) As String

        For n = 0 To 7
            ' CInt("000") is 0, so each row starts as 512 NUL characters and a group that is not
            ' supplied sends zeros.
            AuxArray(n) = New String(ChrW(CInt("000")), 512)
        Next

        SendPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0
        Dim x As Integer
        Dim y As Integer

        y = 0
        ' UpldGroupArray must already be assigned on this thread. Only its first 8 entries are
        ' copied.
        x = UBound(UpldGroupArray)
        For i = 0 To x
            If y = 8 Then Exit For
            y = y + 1
            AuxArray(y - 1) = UpldGroupArray(i)
        Next

        Dim j As Integer
        Dim Value As Integer

        ' READERDIAG_ENTRY (64) is used here only as the slice width. Without stuffing, a slice is
        ' 64 × 8 = 512 bytes.
        For i = 1 + (XTurn * READERDIAG_ENTRY) To READERDIAG_ENTRY + (XTurn * READERDIAG_ENTRY)
            j = 0
            Do
                Value = AscB(CType(Mid(AuxArray(j), i, 1), Char))
                ' Rows past the last supplied group are sent as 0 whatever the row holds.
                If j > x Then Value = 0
                Select Case Value
                    Case 0
                        SendPkg = SendPkg & ChrW(0)
                        PkgChkSum = PkgChkSum + 0
                    Case 1 To 254
                        SendPkg = SendPkg & ChrW(Value)
                        PkgChkSum = PkgChkSum + Value
                        ' A 16 byte is sent twice, and the extra copy counts toward both the
                        ' length and the checksum. Example: bytes 16, 5 give length 3 and checksum
                        ' 37.
                        If Value = 16 Then
                            SendPkg = SendPkg & ChrW(Value)  'stuff
                            PkgChkSum = PkgChkSum + Value
                            PKgLen = PKgLen + 1
                        End If
                    ' Values outside 1-254 go out as 255.
                    Case Else
                        SendPkg = SendPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                End Select
                PKgLen = PKgLen + 1
                j = j + 1
            Loop While j <= 7
        Next
    End Sub

    ''' <summary>
    ''' Builds an elevator group package from 40 rows, so UpldGroupArray needs at least 40 entries.
    ''' It starts at position GroupIndex + 1 and stops once the package reaches 820 bytes.
    ''' GroupIndex returns the last position sent so the next call resumes after it, or -1 when
    ''' position 512 has been reached.
    ''' </summary>
    Friend Shared Sub CreateElevGroupPackage(ByVal UpldGroupArray() As String, ByRef SPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long,
                                     ByRef GroupIndex As Integer, Optional ByRef ElevType As Integer = 0)

        Dim StartGrIdx As Integer = GroupIndex + 1
        Dim Value As Integer
        Dim i As Integer

        SPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0

        For i = StartGrIdx To 512
            For j = 0 To 39
                Value = AscB(CType(Mid(UpldGroupArray(j), i, 1), Char))
                Select Case Value
                    Case 0
                        SPkg = SPkg & ChrW(0)
                        PkgChkSum = PkgChkSum + 0
                    Case 1 To 254
                        SPkg = SPkg & ChrW(Value)
                        PkgChkSum = PkgChkSum + Value
                        If Value = 16 Then
                            SPkg = SPkg & ChrW(Value)  'stuff
                            PkgChkSum = PkgChkSum + Value
                            PKgLen = PKgLen + 1
                        End If
                    Case Else
                        SPkg = SPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                End Select
                PKgLen = PKgLen + 1
            Next
            ' Each position adds at least 40 bytes, so without stuffing 21 positions fit: 20 × 40
            ' = 800 is under 820, and 21 × 40 = 840 stops. From GroupIndex 0 this sends positions
            ' 1-21 and returns 21.
            If PKgLen >= (768 + 52) Then

                GroupIndex = i
                Exit For
            End If
        Next

        ' After a full For loop i is 513. A stop exactly on position 512 also counts as finished.
        If i >= 512 Then
            GroupIndex = -1
        End If

    End Sub

    Friend Shared Function LoadGroup(ByVal Panel_ID As System.Guid, ByVal elevator As Boolean, ByRef UpldGroupArray() As String) As Boolean
        Dim command As DbCommand, adapter As DbDataAdapter = DAL.Common.GetNewDataAdapter()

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

        ' Fill opens and closes the connection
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

    ''' <summary>
    ''' Writes a SystemTransaction row under a fixed principal ID, with the machine name as both
    ''' object and workstation. Failures go only to the error log and are not rethrown.
    ''' </summary>
    Friend Shared Sub WriteSystemLog(ByVal Site_ID As Guid, ByVal SysTransType As Integer, ByVal Description As String)
        Dim command As DbCommand
        Try
            If Description = Nothing Then Description = ""
            Dim SQLText As String
            ' With an empty Site_ID, the Site_ID column is left out of the INSERT. The @Site_ID
            ' parameter below is added under the same test, so the two must change together.
            If Site_ID = Guid.Empty Then
                SQLText = "INSERT INTO SystemTransaction (ID, TransactionDate,  Type, ObjectType, ObjectString, ValvivioPrincipal_ID,  Workstation,  DescriptionFormat) " _
                & "VALUES (NEWID(), @DateTime, @SysTransType, 'Comms', @MachineName, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @Description )"
            Else
                SQLText = "INSERT INTO SystemTransaction (ID,  Site_ID,  TransactionDate,  Type, ObjectType, ObjectString, ValvivioPrincipal_ID,  Workstation,  DescriptionFormat) VALUES (NEWID(), @Site_ID, @DateTime, @SysTransType, 'Comms', @MachineName, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @Description )"
            End If

            command = GetNewCommand(SQLText, GetNewConnection)
            If Site_ID <> Guid.Empty Then command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            ' Stored as UTC text formatted yyyy-MM-dd HH:mm:ss.
            command.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
            command.Parameters.Add(CreateParameterWithValue("@SysTransType", DbDataType.Int, 4, SysTransType))
            command.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, Environment.MachineName))
            command.Parameters.Add(CreateParameterWithValue("@Description", DbDataType.NVarChar, -1, Description))

            command.Connection.Open()
            command.ExecuteNonQuery()
            command.Connection.Close()

        Catch ex As Exception
            LogError("Failed to write system Log" & Environment.NewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no panel matches or the poll fails. With several rows, the last one
    ''' wins.
    ''' </summary>
    Friend Shared Function GetReaderJumperSettings(ByVal Panel_ID As System.Guid, Optional ByVal PollPanelTypeStatus As DisasterRecovery.PanelPoll = Nothing)
        If PollPanelTypeStatus Is Nothing Then PollPanelTypeStatus = AddressOf Commands.PollPanelType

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

    ''' <summary>
    ''' PollPanelTypeStatus over this library's port, for the callers that pass no link of their own.
    ''' </summary>
    Friend Shared Function PollPanelType(ByVal SerialNumber As String, ByVal Package As String, ByVal Location As Long, ByVal Amount As Long, ByVal Bank As Integer, ByVal Connection As Integer, ByRef Answer As String) As Boolean
        Return Status.PollPanelTypeStatus(SerialNumber, Package, Location, Amount, Bank, Answer)
    End Function

End Class
