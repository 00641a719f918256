Imports System.Data.Common
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading
Imports GalriVex.DAL
Imports GalriVex.DAL.Common
Imports GalriVex.Enums

#If REVERSE_NETWORKING Then
Partial Class Service1
#Else
Partial Class ValvivioBrivoNo
#End If
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Works through up to five queued ServerPackage rows for one comms master panel, or the
    ''' panels it masters, at one site. Each row runs in the same order: unlock the panel, run
    ''' the requested action, record the outcome, lock the panel again. Any runtime error jumps
    ''' to L18 and ends the whole call, so rows after the failing one wait for the next call.
    ''' </summary>
    Public Sub ProcessPackage(Master_ID As Guid, Site_ID As Guid, Optional IP As String = Nothing)
        ' With On Error GoTo, every failure in this method lands at L18 instead of reaching
        ' the caller. That covers database errors, bad GUID or number text, and missing time
        ' zones. Nothing after the failing statement runs for the current row or for any later
        ' row in this call.
        On Error GoTo L18

        ' Go and lookup what the action is that we have to perform

        Dim ComPort As Integer
        Dim Status As Integer
        Dim ByteOffset As Integer
        Dim BankOffset As Long
        Dim ArraySizeFloor As Integer
        Dim HolidayType As Integer
        Dim StartHour As Integer
        Dim StopHour As Integer
        Dim StartMinute As Integer
        Dim StopMinute As Integer
        Dim CurrentHour As Integer
        Dim CurrentMinute As Integer
        Dim PanelTime As DateTime
        Dim ModelType As Integer
        Dim SQL As String
        Dim ActionID As Long
        Dim SiteID As Guid
        Dim PanelID As Guid
        Dim DateCreated As DateTime
        Dim ID As Guid
        Dim Package As String
        Dim FirstInPackage As String
        Dim SerialNumber As String = Nothing
        Dim Password As String = Nothing
        Dim ExtendedMemory As Boolean = False
        Dim OldPassword As String = Nothing
        Dim Location As String
        Dim Bank As Long
        Dim TotalNumber As Long
        Dim Answer As String
        Dim PanelType As String = Nothing
        Dim Temp As String
        Dim BytePackage As String
        Dim FirmwareVersion As Decimal = Decimal.Zero
        Dim DLLResponse As Integer
        Dim i As Integer
        Dim DayNumber As Integer
        Dim Attempts As Integer
        Dim BitIndex As Integer
        Dim FirstScan As Boolean
        Dim ArraySize As Integer
        Dim CardIndex As Integer
        Dim PacketExpected As Integer
        Dim PollInputStatusEx As Integer
        Dim GroupIndex As Integer
        Dim k As Integer
        Dim TimeZoneCount As Integer
        Dim TimeZoneRecord As String
        Dim n As Integer
        Dim Hours As Integer
        Dim Minutes As Integer
        Dim IsHoliday As Boolean
        Dim PanelTimeZone As String = Nothing
        Dim ErrorNumber As Long
        Dim ErrorDescription As String
        Dim CardHigh As String
        Dim CardLow As String
        Dim LoadElevGroups As Boolean
        ' noSerial is set only by action 49 and is cleared at the start of each row. Once set,
        ' it keeps that failed row from being requeued.
        Dim noSerial As Boolean = False
        Dim SendFailed As Boolean
        Dim GlobalMessageMap As String
        Dim HexByte1 As String
        Dim HexByte2 As String
        Dim HexByte6 As String
        Dim HexByte7 As String
        Dim HexByte8 As String
        Dim HexByte9 As String
        Dim ReaderInfo As String

        Location = Nothing
        SQL = Nothing
        SerialNumber = Nothing

        ' Only the panel filter differs: GalriVex's master panel and the panels it masters, or Comms'
        ' panels (see below). With neither, SQL stays Nothing.
        Dim PanelFilter As String = Nothing
        If (Not Master_ID.Equals(Guid.Empty) And Not Site_ID.Equals(Guid.Empty)) Then
            PanelFilter = "AND Panel.Site_ID = @Site_ID " &
                  "AND Panel.CommsLocation = @ID " &
                  "AND (Panel.ID = @Master_ID OR Panel.CommsMasterPanel_ID = @Master_ID) " &
                  "AND Panel.CommsType = 2  "
        ElseIf Master_ID.Equals(Guid.Empty) Then
            ' Comms passes no master panel: its panels at the IP address the thread serves
            ' (CommsType 1) or, with no address, on the serial port (CommsType 0), of the site
            ' given or, with no site, of every site.
            PanelFilter = If(Site_ID.Equals(Guid.Empty), "", "AND Panel.Site_ID = @Site_ID ") &
                  "AND Panel.CommsLocation = @ID " &
                  If(IP Is Nothing, "AND Panel.CommsType = 0 ", "AND Panel.CommsType = 1 AND Panel.CommsIPAddress = @IP ")
        End If
        If PanelFilter IsNot Nothing Then
            ' READPAST skips rows locked by another session, so parallel workers do not wait
            ' on each other. Rows come in priority order, then by age. Panels whose
            ' DeviceStatus is 3 are served only for action 62, the disaster recovery path.
            SQL = "SELECT Top 5 ServerPackage.* " &
                  "FROM ServerPackage WITH (READPAST) " &
                  "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID " &
                  "INNER JOIN DeviceStatus WITH (NOLOCK) ON Device_ID = Panel.ID " &
                  "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                  "WHERE Site.PollingSuspended = 0 " &
                  "AND Panel.Deleted = 0 " &
                  "AND (ServerPackage.Status = 1 OR ServerPackage.Status = 30) " &
                  PanelFilter &
                  "AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) " &
                  "AND (DeviceStatus.Status = 0 OR (DeviceStatus.Status = 3 AND ServerPackage.RequestedAction = 62)) " &
                  "ORDER BY ServerPackage.[Priority], ServerPackage.DateCreated "
        End If

        ' Kept for the whole call because the bulk lock path updates row statuses in it while
        ' the loop is still running.
        Dim PackageTable As New DataTable

        Using cmdGetPackages As DbCommand = GetNewCommand(SQL, GetNewConnection())
            cmdGetPackages.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
            cmdGetPackages.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            cmdGetPackages.Parameters.Add(CreateParameterWithValue("@Master_ID", DbDataType.UniqueIdentifier, 16, Master_ID))
            cmdGetPackages.Parameters.Add(CreateParameterWithValue("@IP", DbDataType.NVarChar, -1, If(IP, "")))

            adapter.SelectCommand = cmdGetPackages
            adapter.Fill(PackageTable)
        End Using

        For Each PackageRow As DataRow In PackageTable.Rows

            If (PackageRow("Status") <> 1 AndAlso PackageRow("Status") <> SETPANEL_FACILITYCODES) Then
                Continue For
            End If

            Answer = Nothing
            noSerial = False

            ID = PackageRow("ID")
            ActionID = PackageRow("RequestedAction")
            SiteID = PackageRow("Site_ID")
            PanelID = PackageRow("Panel_ID")

            SQL = "SELECT CommsType, " &
                  "Password, " &
                  "SerialNumber, " &
                  "CommsPort, " &
                  "OldPassword, " &
                  "Type, " &
                  "CommsIPAddress, " &
                  "CommsBaudRate, " &
                  "RegionalTimeZone, " &
                  "ExtendedMemory, " &
                  "FirmwareVersion " &
                  "FROM Panel WITH (NOLOCK) " &
                  "WHERE ID = @Panel_ID " &
                  "AND Deleted = 0 "

            command = GetNewCommand(SQL, GetNewConnection())
            command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PackageRow("Panel_ID")))

            adapter.SelectCommand = command

            Dim recordSet As New DataTable
            adapter.Fill(recordSet)

            Dim row As DataRow = recordSet.Rows(0)

            If row IsNot Nothing Then
                If Not IsDBNull(row.Item("ExtendedMemory")) Then
                    ExtendedMemory = row("ExtendedMemory")
                Else
                    ExtendedMemory = False
                End If

                If Not IsDBNull(row.Item("SerialNumber")) Then
                    SerialNumber = row("SerialNumber")
                Else
                    SerialNumber = ""
                End If

                If Not IsDBNull(row.Item("Password")) Then
                    Password = row("Password")
                Else
                    Password = "VALVIVIO"
                End If

                If Not IsDBNull(row.Item("OldPassword")) Then
                    OldPassword = row("OldPassword")
                Else
                    OldPassword = "VALVIVIO"
                End If

                If Not IsDBNull(row.Item("Type")) Then
                    PanelType = row("Type")
                Else
                    PanelType = ""
                End If

                If Not IsDBNull(row.Item("RegionalTimeZone")) Then
                    PanelTimeZone = row("RegionalTimeZone")
                Else
                    PanelTimeZone = ""
                End If

                If Not IsDBNull(row.Item("FirmwareVersion")) AndAlso IsNumeric(row("FirmwareVersion")) Then
                    FirmwareVersion = row("FirmwareVersion")
                Else
                    FirmwareVersion = 0
                End If
            Else
                PanelID = Guid.Empty
            End If

            If Not IsDBNull(PackageRow.Item("Package")) Then
                Package = PackageRow("Package")
            Else
                Package = ""
            End If

            If Not IsDBNull(PackageRow.Item("Answer")) Then
                Answer = PackageRow("Answer")
            Else
                Answer = ""
            End If

            ' Stored in UTC and converted to local time so the one-minute freshness checks can
            ' compare it with Now.
            DateCreated = ConvertDateFromUTCDate(DirectCast(PackageRow("DateCreated"), DateTime))

            ' MemoryLocation, MemoryBank and MemoryAmount are the address, bank and byte count
            ' for most actions. Action 49 reuses MemoryLocation as a credential ID and
            ' MemoryBank as its retry counter.
            Location = If(IsDBNull(PackageRow.Item("MemoryLocation")), Nothing, PackageRow("MemoryLocation"))
            Bank = If(IsDBNull(PackageRow.Item("MemoryBank")), 0, PackageRow("MemoryBank"))
            TotalNumber = If(IsDBNull(PackageRow.Item("MemoryAmount")), 0, PackageRow("MemoryAmount"))

            If Not PanelID.Equals(Guid.Empty) Then
                Call UnlockUnit(SerialNumber, Password, Status)
                If (Status <> -1) And (Password <> OldPassword) Then
                    Call UnlockUnit(SerialNumber, OldPassword, Status)
                End If
                If (Status <> -1) Then
                    Call UnlockUnit(SerialNumber, "VALVIVIO", Status)
                End If
                If (Status <> -1) Then
                    Status = 0
                End If
            End If

            ' Every action starts as a failure. Only a branch that sets DLLResponse to -1 or
            ' the MemoryViewer response makes it count as done.
            DLLResponse = 0
            If (Status <> 0) Then

                Select Case ActionID
                    Case GETCARD_COUNT
                        ' The count is read from SerialNumber after TriggerCardCount returns.
                        ' Its bytes are reversed into hex text, so &H10 then &H27 give "2710".
                        ' Extended-memory panels give two 3-byte counts, and others two 2-byte
                        ' counts, joined with a comma.
                        Call TriggerCardCount(SerialNumber, Password, DLLResponse)
                        Answer = ""
                        If DLLResponse = -1 Then
                            If (ExtendedMemory = True) Then
                                Answer = HexToDec(Hex(AscB(Mid(SerialNumber, 3, 1))).PadLeft(2, "0"c) & Hex(AscB(Mid(SerialNumber, 2, 1))).PadLeft(2, "0"c) & Hex(AscB(Mid(SerialNumber, 1, 1))).PadLeft(2, "0"c)) & "," & HexToDec(Hex(AscB(Mid(SerialNumber, 6, 1))).PadLeft(2, "0"c) & Hex(AscB(Mid(SerialNumber, 5, 1))).PadLeft(2, "0"c) & Hex(AscB(Mid(SerialNumber, 4, 1))).PadLeft(2, "0"c))
                            Else
                                Answer = HexToDec(Hex(AscB(Mid(SerialNumber, 2, 1))).PadLeft(2, "0"c) & Hex(AscB(Mid(SerialNumber, 1, 1))).PadLeft(2, "0"c)) & "," & HexToDec(Hex(AscB(Mid(SerialNumber, 4, 1))).PadLeft(2, "0"c) & Hex(AscB(Mid(SerialNumber, 3, 1))).PadLeft(2, "0"c))
                            End If
                            Call UpdatePanelCardCount(PanelID, Answer)
                        End If

                    Case SETPANEL_UPLOADCHANGEDCARDS
                        Select Case Package
                            Case "D", "U", "N"
                                Dim Del As Boolean = False
                                If (Package = "D") Then
                                    Del = True
                                End If
                                ' "D" deletes and "U" or "N" updates the cards built into
                                ' UpldCardArray. When no array can be built, Location is taken
                                ' as the credential ID and checked below.
                                If (CreateUpdateCardArray(SiteID, Del, SerialNumber, PanelTimeZone, ExtendedMemory, PanelType, Location)) Then
                                    ArraySize = UBound(UpldCardArray)

                                    If PanelType = "1000" OrElse PanelType = "2000" OrElse PanelType = "4" OrElse PanelType = "5" Then
                                        PollInputStatusEx = -1
                                    Else
                                        PollInputStatusEx = 0
                                    End If

                                    Call UnlockUnit(SerialNumber, Password, DLLResponse)
                                    If (DLLResponse <> -1) And (Password <> OldPassword) Then
                                        Call UnlockUnit(SerialNumber, OldPassword, DLLResponse)
                                    End If
                                    If (DLLResponse <> -1) Then
                                        Call UnlockUnit(SerialNumber, "VALVIVIO", DLLResponse)
                                    End If

                                    If (DLLResponse = -1) Then
                                        CardIndex = 0

                                        ' ArraySize is the last index, so the loop runs
                                        ' through it inclusively. Nothing here advances
                                        ' CardIndex: the package builders receive it and must
                                        ' move it past ArraySize. An empty package on a pass
                                        ' sends nothing, and the first failed send ends the
                                        ' loop.
                                        Do While CardIndex <= ArraySize

                                            Package = Nothing
                                            ByteOffset = Nothing
                                            BankOffset = Nothing
                                            PacketExpected = Nothing
                                            DLLResponse = 0

                                            If (Del = True) Then
                                                JallaTra.Credential.CreateDelCardPackage(UpldCardArray, CardIndex, Package, ByteOffset, BankOffset, PacketExpected)
                                            Else
                                                JallaTra.Credential.CreateUpdateCardPackage(UpldCardArray, CardIndex, Package, ByteOffset, BankOffset, PacketExpected, False, In17ByteMode)
                                            End If

                                            If Len(Package) > 0 Then
                                                JallaTra.Credential.MakeCardPackage(Del, Package, ByteOffset, BankOffset, PacketExpected, SerialNumber, False)
                                                Call SendPackage(ComPort, DLLResponse, Package)

                                                If DLLResponse <> -1 Then
                                                    Exit Do
                                                End If
                                            End If

                                        Loop

                                        Call LockUnit(SerialNumber, DLLResponse)
                                    End If

                                Else

                                    ' Location must hold a GUID here. Other text makes New
                                    ' Guid throw, and the handler marks the row Failed.
                                    If (Not String.IsNullOrWhiteSpace(Location)) Then
                                        Using connection As DbConnection = GetNewConnection(), command As DbCommand = GetNewCommand("SELECT Deleted FROM Credential WHERE ID = @ID", connection)
                                            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, New Guid(Location)))

                                            connection.Open()
                                            Using reader As DbDataReader = command.ExecuteReader
                                                If reader.HasRows Then
                                                    reader.Read()
                                                    ' CInt of a true bit column is -1 in VB, so a
                                                    ' credential that is deleted in the database counts
                                                    ' as success and its row is closed.
                                                    DLLResponse = CInt(reader("Deleted"))
                                                End If
                                            End Using
                                            connection.Close()
                                        End Using
                                    End If

                                    If (DLLResponse = -1) Then
                                        EventLog1.WriteEntry("Credential is deleted in database. " & Now)
                                    Else
                                        noSerial = True

                                        ' MemoryBank counts deferrals. Values 0 to 5 are
                                        ' bumped and the row is left queued, giving six
                                        ' deferrals. At 6 the row falls through and is marked
                                        ' Failed because noSerial is set.
                                        If Bank <= 5 Then
                                            Using connection As DbConnection = GetNewConnection(), command As DbCommand = GetNewCommand("UPDATE ServerPackage SET MemoryBank = @TryCount WHERE ID = @Package_ID", connection)
                                                command.Parameters.Add(CreateParameterWithValue("@Package_ID", DbDataType.UniqueIdentifier, 16, ID))
                                                command.Parameters.Add(CreateParameterWithValue("@TryCount", DbDataType.Int, 4, Bank + 1))

                                                connection.Open()
                                                command.ExecuteNonQuery()
                                                connection.Close()
                                            End Using

                                            Call LockUnit(SerialNumber, DLLResponse)
                                            ' Continue For skips the outcome update and the
                                            ' LockUnit at the end, so the panel is locked here
                                            ' first.
                                            Continue For
                                        End If
                                    End If
                                End If

                        End Select

                    Case SETPANEL_UPLOADALLCARDS
                        ' Update all Cards

                        Call UpdateServerPackageStatus(ID, PackageStatus.Processing)

                        ' Full card upload. The first builder call passes -1 before the real
                        ' indexes, and a failed send locks the panel and stops. If no card
                        ' array can be built, the panel's cards are cleared with the
                        ' delete-all package in two passes, -1 then index 0.
                        If CreateUpdateCardArray(SiteID, False, SerialNumber, PanelTimeZone, ExtendedMemory, PanelType, Nothing) Then

                            FirstScan = False
                            ArraySize = UBound(UpldCardArray)
                            CardIndex = 0

                            If PanelType = "1000" OrElse PanelType = "2000" OrElse PanelType = "4" OrElse PanelType = "5" Then
                                PollInputStatusEx = -1
                            Else
                                PollInputStatusEx = 0
                            End If

                            Call UnlockUnit(SerialNumber, Password, DLLResponse)

                            If (DLLResponse <> -1) And (Password <> OldPassword) Then
                                Call UnlockUnit(SerialNumber, OldPassword, DLLResponse)
                            End If
                            If (DLLResponse <> -1) Then
                                Call UnlockUnit(SerialNumber, "VALVIVIO", DLLResponse)
                            End If

                            If (DLLResponse = -1) Then
                                Do While (CardIndex <= ArraySize)

                                    Package = Nothing
                                    ByteOffset = Nothing
                                    BankOffset = Nothing
                                    PacketExpected = Nothing

                                    If (FirstScan) Then
                                        JallaTra.Credential.CreateUpdateCardPackage(UpldCardArray, CardIndex, Package, ByteOffset, BankOffset, PacketExpected, True, In17ByteMode)
                                    Else
                                        JallaTra.Credential.CreateUpdateCardPackage(UpldCardArray, -1, Package, ByteOffset, BankOffset, PacketExpected, True, In17ByteMode)
                                        FirstScan = True
                                    End If

                                    If Len(Package) > 0 Then
                                        JallaTra.Credential.MakeCardPackage(0, Package, ByteOffset, BankOffset, PacketExpected, SerialNumber, True)
                                        Call SendPackage(ComPort, DLLResponse, Package)

                                        If DLLResponse <> -1 Then
                                            Call LockUnit(SerialNumber, DLLResponse)
                                            Exit Do
                                        End If

                                    End If
                                Loop

                                Call LockUnit(SerialNumber, DLLResponse)

                            Else
                                DLLResponse = 0
                            End If

                            FirstScan = False
                        Else
                            CardIndex = 0

                            If PanelType = "1000" OrElse PanelType = "2000" OrElse PanelType = "4" OrElse PanelType = "5" Then
                                PollInputStatusEx = -1
                            Else
                                PollInputStatusEx = 0
                            End If

                            Call UnlockUnit(SerialNumber, Password, DLLResponse)
                            If (DLLResponse <> -1) And (Password <> OldPassword) Then
                                Call UnlockUnit(SerialNumber, OldPassword, DLLResponse)
                            End If
                            If (DLLResponse <> -1) Then
                                Call UnlockUnit(SerialNumber, "VALVIVIO", DLLResponse)
                            End If

                            If DLLResponse = -1 Then
                                i = 1

                                Do
                                    Package = Nothing
                                    ByteOffset = Nothing
                                    BankOffset = Nothing
                                    PacketExpected = Nothing

                                    If i = 1 Then
                                        JallaTra.Credential.CreateDeleteAllCardPackage(-1, Package, ByteOffset, BankOffset, PacketExpected)
                                    Else
                                        JallaTra.Credential.CreateDeleteAllCardPackage(CardIndex, Package, ByteOffset, BankOffset, PacketExpected)
                                    End If

                                    If Len(Package) > 0 Then
                                        JallaTra.Credential.MakeCardPackage(0, Package, ByteOffset, BankOffset, PacketExpected, SerialNumber, True)
                                        Call SendPackage(ComPort, DLLResponse, Package)

                                        If DLLResponse <> -1 Then
                                            Call LockUnit(SerialNumber, DLLResponse)
                                            Exit Do
                                        End If
                                    End If

                                    i = i + 1
                                Loop While i <= 2

                                Call LockUnit(SerialNumber, DLLResponse)
                            Else
                                DLLResponse = 0
                            End If

                            FirstScan = False
                        End If

                    Case SETPANEL_GROUPUPDATE
                        Call UpdateServerPackageStatus(ID, PackageStatus.Processing)

                        ' Elevator panels (1000, 2000, 4, 5) get floor groups. ArraySizeFloor
                        ' is 1 for 1000 and 4 and 0 for 2000 and 5, and other types get
                        ' standard access groups.
                        If PanelType = "1000" OrElse PanelType = "4" Then
                            PollInputStatusEx = -1
                            ArraySizeFloor = 1
                        ElseIf PanelType = "2000" OrElse PanelType = "5" Then
                            PollInputStatusEx = -1
                            ArraySizeFloor = 0
                        Else
                            PollInputStatusEx = 0
                        End If

                        Call UnlockUnit(SerialNumber, Password, DLLResponse)
                        If (DLLResponse <> -1) And (Password <> OldPassword) Then
                            Call UnlockUnit(SerialNumber, OldPassword, DLLResponse)
                        End If
                        If (DLLResponse <> -1) Then
                            Call UnlockUnit(SerialNumber, "VALVIVIO", DLLResponse)
                        End If

                        If (DLLResponse = -1) Then
                            SendFailed = False

                            If (PollInputStatusEx = -1) Then
                                LoadElevGroups = True

                                If Not (JallaTra.Commands.LoadGroup(PanelID, LoadElevGroups, UpldGroupArray)) Then
                                    ReDim UpldGroupArray(0)
                                    Exit Select
                                End If
                                If (UBound(UpldGroupArray) = 0) Then
                                    Exit Select
                                End If

                                GroupIndex = 0
                                Location = CStr(gcCOM_DATAPENDING)

                                ' The loop ends only when CreateElevGroupPackage makes
                                ' GroupIndex negative, or when a block has failed four times.
                                ' Each block's address is gcCOM_DATAPENDING plus GroupIndex *
                                ' SETPANEL_TZ.
                                Do While GroupIndex >= 0

                                    If SendFailed Then
                                        DLLResponse = 0
                                        Exit Do
                                    End If
                                    SendFailed = False

                                    Package = Nothing
                                    ByteOffset = Nothing
                                    BankOffset = Nothing

                                    Call JallaTra.Commands.CreateElevGroupPackage(UpldGroupArray, Package, ByteOffset, BankOffset, GroupIndex, ArraySizeFloor)
                                    Call MakeGroupPackage(SerialNumber, Package, ByteOffset, BankOffset, CLng(Location))
                                    Attempts = 0
                                    DLLResponse = 0
                                    ' A send is retried up to four times. -1 or the
                                    ' MemoryViewer response ends the loop, and each other
                                    ' reply cancels the pending package. After the fourth
                                    ' failure SendFailed stops the outer loop on its next
                                    ' pass. The same pattern is used for every bank 2 upload
                                    ' below.
                                    Do While DLLResponse = 0 And Attempts < 4
                                        DLLResponse = 0
                                        Call Senddata(Package, DLLResponse)
                                        DLLResponse = CInt(CheckAck())
                                        Attempts += 1
                                        If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                            Call CancelPackage()
                                            DLLResponse = 0
                                            If (Attempts = 4) Then
                                                SendFailed = True
                                                Exit Do
                                            End If
                                        End If
                                    Loop
                                    Location = CStr(gcCOM_DATAPENDING + GroupIndex * SETPANEL_TZ)
                                Loop
                            Else
                                LoadElevGroups = False

                                If (Not JallaTra.Commands.LoadGroup(PanelID, LoadElevGroups, UpldGroupArray)) Then
                                    ReDim UpldGroupArray(0)
                                End If

                                If (UBound(UpldGroupArray) = 0) Then
                                    Exit Select
                                End If

                                SendFailed = False
                                ' Eight standard group blocks, 512 bytes apart from
                                ' gcCOM_DATAPENDING.
                                For k = 0 To 7
                                    If SendFailed Then
                                        DLLResponse = 0
                                        Exit For
                                    End If
                                    SendFailed = False

                                    Call JallaTra.Commands.CreateGroupPackage(UpldGroupArray, Package, ByteOffset, BankOffset, k)
                                    Call MakeGroupPackage(SerialNumber, Package, ByteOffset, BankOffset, gcCOM_DATAPENDING + k * 512)

                                    Attempts = 0
                                    DLLResponse = 0
                                    Do While DLLResponse = 0 And Attempts < 4
                                        DLLResponse = 0
                                        Call Senddata(Package, DLLResponse)
                                        DLLResponse = CInt(CheckAck())
                                        Attempts += 1
                                        If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                            Call CancelPackage()
                                            DLLResponse = 0
                                            If (Attempts = 4) Then
                                                SendFailed = True
                                                Exit Do
                                            End If
                                        End If
                                    Loop
                                Next
                            End If
                        Else
                            DLLResponse = 0
                        End If

                    Case SETPANEL_TZ, SETPANEL_ELVTZ, SETPANEL_TZALL, SETPANEL_ELVTZALL, SETPANEL_TZALLDELETE, SETPANEL_ELVTZALLDELETE
                        ' Time Zones
                        Call UpdateServerPackageStatus(ID, PackageStatus.Processing)

                        IsHoliday = False
                        Dim Version As String = String.Empty
                        Call PollEpromStatus(SerialNumber, Package, 65513, 4, 0, 0, Version)
                        ' Panels reporting version 9.47 or later, or any panel when IsCYVORIA is
                        ' set, also get holidays with date ranges. Older panels only get
                        ' single-day holidays with no end date. A non-numeric version reply
                        ' counts as old unless IsCYVORIA.
                        If IsNumeric(Version) AndAlso (CDec(Version) >= 9.47 OrElse IsCYVORIA) Then
                            SQL = "SELECT SiteHolidays.HolidayType, Holiday.* " &
                                  "FROM SiteHolidays " &
                                  "INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                  "WHERE SiteHolidays.Site_ID = @Site_ID " &
                                  "AND ((Holiday.HolidayDate = @CurrentDate AND Holiday.RecurrenceMode = 0) OR " &
                                  "(DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CurrentDate) " &
                                  "AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CurrentDate) " &
                                  "AND Holiday.RecurrenceMode = 1) OR (Holiday.HolidayDate IS NULL) OR " &
                                  "(@CurrentDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate " &
                                  "AND Holiday.RecurrenceMode = 0) OR " &
                                  "(DATEPART(MONTH, @CurrentDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) AND " &
                                  "DATEPART(DAY, @CurrentDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) "
                        Else
                            SQL = "SELECT SiteHolidays.HolidayType, Holiday.* " &
                                  "FROM SiteHolidays " &
                                  "INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                  "WHERE SiteHolidays.Site_ID = @Site_ID " &
                                  "AND ((Holiday.HolidayDate = @CurrentDate AND Holiday.RecurrenceMode = 0 AND Holiday.HolidayEndDate IS NULL) OR " &
                                  "(DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CurrentDate) " &
                                  "AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CurrentDate) " &
                                  "AND Holiday.RecurrenceMode = 1 AND Holiday.HolidayEndDate IS NULL) OR (Holiday.HolidayDate IS NULL)) "
                        End If

                        Dim CommsTime As DateTime = Now
                        Dim CommsDate As DateTime = CommsTime.Date

                        Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand(SQL, SQLConnection)
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, SiteID))

                            ' CommsTime and CommsDate are moved into the panel's zone so the
                            ' holiday date and the day-of-week choice below follow the panel's
                            ' local day. PanelTimeZone must be a Windows time zone ID.
                            ' FindSystemTimeZoneById throws for an unknown ID, and that error
                            ' ends in the handler.
                            If PanelTimeZone <> "" AndAlso PanelTimeZone <> TimeZoneInfo.Local.Id Then
                                Dim routerTimespan As TimeSpan = Nothing
                                Dim timeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(PanelTimeZone)

                                If timeZone IsNot Nothing Then
                                    Dim currentTime As DateTime = TimeZoneInfo.ConvertTime(Now, timeZone)
                                    routerTimespan = currentTime.Subtract(Now)

                                    CommsTime = Now.Add(routerTimespan)
                                    CommsDate = Format(CommsTime.Date, "yyyy-MM-dd")
                                End If

                                SQLCommand.Parameters.Add(CreateParameterWithValue("@CurrentDate", DbDataType.DateTime, 8, Format(Now.Add(routerTimespan).Date, "yyyy-MM-dd")))
                            Else
                                SQLCommand.Parameters.Add(CreateParameterWithValue("@CurrentDate", DbDataType.DateTime, 8, Format(Now.Date, "yyyy-MM-dd")))
                            End If

                            SQLConnection.Open()

                            Using reader As DbDataReader = SQLCommand.ExecuteReader()
                                If reader.HasRows Then
                                    While reader.Read()
                                        ' Rows with a HolidayDate come back only because the
                                        ' SQL date conditions matched today, so the first such
                                        ' row decides HolidayType. Rows without a HolidayDate
                                        ' are the weekday-of-month rules, checked below.
                                        If Not IsDBNull(reader("HolidayDate")) Then
                                            HolidayType = CInt(reader("HolidayType"))
                                            IsHoliday = True
                                            Exit While
                                        End If

                                        If reader("RecurrenceMode") = 2 Then
                                            ' The rule is placed in the current year, or next
                                            ' year once the current month is past
                                            ' RecurrenceMonth. RecurrenceDay is compared with
                                            ' DayOfWeek, where Sunday is 0.
                                            Dim HolidayDate As New DateTime(If(Now.Month > reader("RecurrenceMonth"), Now.Year + 1, Now.Year), CInt(reader("RecurrenceMonth")), 1)

                                            If HolidayDate.DayOfWeek <> reader("RecurrenceDay") Then
                                                Do While HolidayDate.DayOfWeek <> reader("RecurrenceDay")
                                                    HolidayDate = HolidayDate.AddDays(1)
                                                Loop
                                            End If

                                            ' Steps from the first matching weekday to the
                                            ' wanted week. For example, if day 1 is a Friday and
                                            ' the rule is the second Monday, day 1 moves to day
                                            ' 4, and +7 gives day 11.
                                            HolidayDate = HolidayDate.AddDays(7 * (reader("RecurrenceWeek") - 1))

                                            ' Week 5 means the last such weekday. If the first
                                            ' Monday is day 4, then 4 + 28 runs into the next
                                            ' month, so one week is taken back and it lands on
                                            ' day 25.
                                            If reader("RecurrenceWeek") = 5 AndAlso HolidayDate.Month <> reader("RecurrenceMonth") Then
                                                HolidayDate = HolidayDate.AddDays(-7)
                                            End If

                                            ' Compared with CommsDate, which is the date in the
                                            ' panel's zone, not the server's.
                                            If HolidayDate = CommsDate Then
                                                HolidayType = CInt(reader("HolidayType"))
                                                IsHoliday = True
                                                Exit While
                                            End If
                                        End If
                                    End While
                                End If
                            End Using

                            SQLConnection.Close()
                        End Using

                        ' The LEFT JOIN keeps zones that have no schedule. Their null columns
                        ' become zero bytes in the record, so every site zone still takes a
                        ' slot in zone-number order.
                        SQL = "SELECT Schedule.*, SiteTimeZones.TimeZoneNumber FROM [TimeZone] INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID LEFT JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID WHERE SiteTimeZones.Site_ID = @Site_ID AND [TimeZone].Type = 0 ORDER BY SiteTimeZones.TimeZoneNumber"
                        command = GetNewCommand(SQL, GetNewConnection())
                        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, SiteID))
                        adapter.SelectCommand = command
                        Dim TimeZoneTable As New DataTable
                        adapter.Fill(TimeZoneTable)

                        SendFailed = False
                        TimeZoneCount = 0
                        Location = CStr(gcCOM_DATAPENDING)

                        For Each TimeZoneRow As DataRow In TimeZoneTable.Rows
                            If SendFailed Then
                                DLLResponse = 0
                                Exit For
                            End If
                            SendFailed = False

                            TimeZoneCount = TimeZoneCount + 1
                            TimeZoneRecord = Nothing

                            If Not IsDBNull(TimeZoneRow("MondayStart")) Then
                                ' Packs each decimal field into two-digit-per-byte form by
                                ' adding 6 for every ten. For example, 17 h becomes 17 + 1*6 =
                                ' 23 = &H17, and 45 min becomes 45 + 4*6 = 69 = &H45. Null
                                ' times become two zero bytes.
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("MondayStart"))) + (Val(DatePart("h", TimeZoneRow("MondayStart"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("MondayStart"))) + (Val(DatePart("n", TimeZoneRow("MondayStart"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("MondayStop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("MondayStop"))) + (Val(DatePart("h", TimeZoneRow("MondayStop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("MondayStop"))) + (Val(DatePart("n", TimeZoneRow("MondayStop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("TuesdayStart")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("TuesdayStart"))) + (Val(DatePart("h", TimeZoneRow("TuesdayStart"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("TuesdayStart"))) + (Val(DatePart("n", TimeZoneRow("TuesdayStart"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("TuesdayStop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("TuesdayStop"))) + (Val(DatePart("h", TimeZoneRow("TuesdayStop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("TuesdayStop"))) + (Val(DatePart("n", TimeZoneRow("TuesdayStop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("WednesdayStart")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("WednesdayStart"))) + (Val(DatePart("h", TimeZoneRow("WednesdayStart"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("WednesdayStart"))) + (Val(DatePart("n", TimeZoneRow("WednesdayStart"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("WednesdayStop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("WednesdayStop"))) + (Val(DatePart("h", TimeZoneRow("WednesdayStop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("WednesdayStop"))) + (Val(DatePart("n", TimeZoneRow("WednesdayStop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("ThursdayStart")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("ThursdayStart"))) + (Val(DatePart("h", TimeZoneRow("ThursdayStart"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("ThursdayStart"))) + (Val(DatePart("n", TimeZoneRow("ThursdayStart"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("ThursdayStop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("ThursdayStop"))) + (Val(DatePart("h", TimeZoneRow("ThursdayStop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("ThursdayStop"))) + (Val(DatePart("n", TimeZoneRow("ThursdayStop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("FridayStart")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("FridayStart"))) + (Val(DatePart("h", TimeZoneRow("FridayStart"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("FridayStart"))) + (Val(DatePart("n", TimeZoneRow("FridayStart"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("FridayStop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("FridayStop"))) + (Val(DatePart("h", TimeZoneRow("FridayStop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("FridayStop"))) + (Val(DatePart("n", TimeZoneRow("FridayStop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("SaturdayStart")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("SaturdayStart"))) + (Val(DatePart("h", TimeZoneRow("SaturdayStart"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("SaturdayStart"))) + (Val(DatePart("n", TimeZoneRow("SaturdayStart"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("SaturdayStop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("SaturdayStop"))) + (Val(DatePart("h", TimeZoneRow("SaturdayStop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("SaturdayStop"))) + (Val(DatePart("n", TimeZoneRow("SaturdayStop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("SundayStart")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("SundayStart"))) + (Val(DatePart("h", TimeZoneRow("SundayStart"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("SundayStart"))) + (Val(DatePart("n", TimeZoneRow("SundayStart"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("SundayStop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("SundayStop"))) + (Val(DatePart("h", TimeZoneRow("SundayStop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("SundayStop"))) + (Val(DatePart("n", TimeZoneRow("SundayStop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("Holiday1Start")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("Holiday1Start"))) + (Val(DatePart("h", TimeZoneRow("Holiday1Start"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("Holiday1Start"))) + (Val(DatePart("n", TimeZoneRow("Holiday1Start"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("Holiday1Stop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("Holiday1Stop"))) + (Val(DatePart("h", TimeZoneRow("Holiday1Stop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("Holiday1Stop"))) + (Val(DatePart("n", TimeZoneRow("Holiday1Stop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("Holiday2Start")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("Holiday2Start"))) + (Val(DatePart("h", TimeZoneRow("Holiday2Start"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("Holiday2Start"))) + (Val(DatePart("n", TimeZoneRow("Holiday2Start"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("Holiday2Stop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("Holiday2Stop"))) + (Val(DatePart("h", TimeZoneRow("Holiday2Stop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("Holiday2Stop"))) + (Val(DatePart("n", TimeZoneRow("Holiday2Stop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("Holiday3Start")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("Holiday3Start"))) + (Val(DatePart("h", TimeZoneRow("Holiday3Start"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("Holiday3Start"))) + (Val(DatePart("n", TimeZoneRow("Holiday3Start"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If
                            If Not IsDBNull(TimeZoneRow("Holiday3Stop")) Then
                                Hours = CInt(Val(DatePart("h", TimeZoneRow("Holiday3Stop"))) + (Val(DatePart("h", TimeZoneRow("Holiday3Stop"))) \ 10) * 6)
                                Minutes = CInt(Val(DatePart("n", TimeZoneRow("Holiday3Stop"))) + (Val(DatePart("n", TimeZoneRow("Holiday3Stop"))) \ 10) * 6)
                                TimeZoneRecord = TimeZoneRecord & ChrW(Hours) & ChrW(Minutes)
                            Else
                                TimeZoneRecord &= vbNullChar & vbNullChar
                            End If

                            ' Each record is 40 characters of times (7 days and 3 holidays,
                            ' start and stop, hour and minute), then the zone number and a
                            ' null, so 42 in all. The zone number must be 0 to 65535 for ChrW,
                            ' and the upload path treats each character as one byte.
                            TimeZoneRecord = TimeZoneRecord & ChrW(CInt(TimeZoneRow("TimeZoneNumber"))) & vbNullChar
                            Package &= TimeZoneRecord

                            ' 672 characters is exactly 16 records of 42. A block is uploaded
                            ' as soon as it fills. On success Location moves on by 672 and
                            ' Package is cleared for the next block.
                            If Len(Package) = 672 Then
                                CreateUploadPackage(SerialNumber, Package, CLng(Location), 2)
                                Attempts = 0
                                DLLResponse = 0
                                Do While DLLResponse = 0 And Attempts < 4
                                    DLLResponse = 0
                                    Call Senddata(Package, DLLResponse)
                                    DLLResponse = CInt(CheckAck())
                                    Attempts += 1
                                    If DLLResponse = -1 Or DLLResponse = MemoryViewer Then
                                        Location = CStr(CDbl(Location) + 672)
                                    Else
                                        Call CancelPackage()
                                        DLLResponse = 0
                                        If Attempts = 4 Then
                                            SendFailed = True
                                            Exit Do
                                        End If
                                    End If
                                Loop
                                Package = Nothing
                            End If

                            ' Once a block ends at 18944, the next one starts at 19456. The
                            ' 512 bytes in between are never written by this loop. The same
                            ' skip is applied after the final partial block.
                            If CDbl(Location) = 18944 Then
                                Location = CStr(CDbl(Location) + 512)
                            End If
                        Next

                        If Not SendFailed Then
                            ' The last partial block is padded with nulls to 672 characters
                            ' and uploaded the same way. For example, 5 leftover records (210
                            ' characters) are padded with 462 nulls, and 16 - 210/42 = 11
                            ' empty records are counted.
                            If Len(Package) > 0 Then
                                TimeZoneCount = CInt(TimeZoneCount + (16 - Len(Package) / 42))
                                Package &= StrDup(672 - Len(Package), vbNullChar)
                                CreateUploadPackage(SerialNumber, Package, CLng(Location), 2)
                                Attempts = 0
                                DLLResponse = 0
                                Do While DLLResponse = 0 And Attempts < 4
                                    DLLResponse = 0
                                    Call Senddata(Package, DLLResponse)
                                    DLLResponse = CInt(CheckAck())
                                    Attempts += 1
                                    If DLLResponse = -1 Or DLLResponse = MemoryViewer Then
                                        Location = CStr(CDbl(Location) + 672)
                                    Else
                                        Call CancelPackage()
                                        DLLResponse = 0
                                        If Attempts = 4 Then
                                            SendFailed = True
                                            Exit Do
                                        End If
                                    End If
                                Loop
                                Package = Nothing
                            End If

                            If CDbl(Location) = 18944 Then
                                Location = CStr(CDbl(Location) + 512)
                            End If

                            If (ActionID = 56 Or ActionID = 57 Or ActionID = 74 Or ActionID = 75) AndAlso CDbl(Location) < 30208 Then
                                For n = 1 To CInt(Int((30208 - CDbl(Location)) / 672))
                                    Package = New String(ChrW(0), 672)
                                    TimeZoneCount = TimeZoneCount + 16
                                    CreateUploadPackage(SerialNumber, Package, CLng(Location), 2)
                                    Attempts = 0
                                    DLLResponse = 0
                                    ' Here a block that fails four times does not stop the
                                    ' loop. Location only moves on an acknowledgement, so the
                                    ' next pass writes its zero block at the same address.
                                    Do While DLLResponse = 0 And Attempts < 4
                                        DLLResponse = 0
                                        Call Senddata(Package, DLLResponse)
                                        DLLResponse = CInt(CheckAck())
                                        Attempts += 1
                                        If DLLResponse = -1 Or DLLResponse = MemoryViewer Then
                                            Location = CStr(CDbl(Location) + 672)
                                        Else
                                            Call CancelPackage()
                                            DLLResponse = 0
                                        End If
                                    Loop
                                    Package = Nothing
                                Next

                                ' Writes whatever is left below 30208 in one shorter zero
                                ' block. For example, Location 29872 gives 336 nulls.
                                If CDbl(Location) < 30208 Then
                                    Package = New String(ChrW(0), CInt(30208 - CDbl(Location)))
                                    TimeZoneCount = 512
                                    CreateUploadPackage(SerialNumber, Package, CLng(Location), 2)
                                    Attempts = 0
                                    DLLResponse = 0
                                    Do While DLLResponse = 0 And Attempts < 4
                                        DLLResponse = 0
                                        Call Senddata(Package, DLLResponse)
                                        DLLResponse = CInt(CheckAck())
                                        Attempts += 1
                                        If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                            Call CancelPackage()
                                            DLLResponse = 0
                                        End If
                                    Loop
                                    Package = Nothing
                                End If
                            End If

                            ' Character bitmaps of "0" and "1", one per zone number counted
                            ' from 1. They are packed into bytes before upload.
                            Package = New String("0"c, 256)
                            FirstInPackage = New String("0"c, 256)

                            ' The IsDefaultOffSchedule filter is on the left-joined table, so
                            ' zones without a schedule drop out here and their bits in both
                            ' bitmaps stay 0.
                            SQL = "SELECT Schedule.*, SiteTimeZones.TimeZoneNumber FROM [TimeZone] INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID LEFT JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID WHERE SiteTimeZones.Site_ID = @Site_ID AND Schedule.IsDefaultOffSchedule = 0 AND [TimeZone].Type = 0 ORDER BY Schedule.TimeZone_ID"
                            command = GetNewCommand(SQL, GetNewConnection())
                            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, SiteID))
                            adapter.SelectCommand = command
                            Dim ScheduleTable As New DataTable
                            adapter.Fill(ScheduleTable)

                            For Each ScheduleRow As DataRow In ScheduleTable.Rows
                                ' The panel's hour and minute are used for the active-window
                                ' test, so zones switch on the panel's clock. They are read
                                ' from the panel's converted time.
                                If PanelTimeZone <> "" AndAlso PanelTimeZone <> TimeZoneInfo.Local.Id Then
                                    Dim PanelZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(PanelTimeZone)
                                    If PanelZone IsNot Nothing Then
                                        Dim PanelNow As DateTime = TimeZoneInfo.ConvertTime(Now, PanelZone)
                                        Dim PanelOffset As TimeSpan = Nothing
                                        PanelOffset = PanelNow.Subtract(Now)
                                        CurrentHour = PanelNow.Hour
                                        CurrentMinute = PanelNow.Minute
                                    End If
                                Else
                                    CurrentHour = Hour(Now)
                                    CurrentMinute = Minute(Now)
                                End If

                                If IsHoliday Then
                                    Select Case HolidayType
                                        Case 0
                                            If Not IsDBNull(ScheduleRow("Holiday1Start")) Then
                                                StartHour = DatePart("h", ScheduleRow("Holiday1Start"))
                                                StartMinute = DatePart("n", ScheduleRow("Holiday1Start"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("Holiday1Stop")) Then
                                                StopHour = DatePart("h", ScheduleRow("Holiday1Stop"))
                                                StopMinute = DatePart("n", ScheduleRow("Holiday1Stop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case 1
                                            If Not IsDBNull(ScheduleRow("Holiday2Start")) Then
                                                StartHour = DatePart("h", ScheduleRow("Holiday2Start"))
                                                StartMinute = DatePart("n", ScheduleRow("Holiday2Start"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("Holiday2Stop")) Then
                                                StopHour = DatePart("h", ScheduleRow("Holiday2Stop"))
                                                StopMinute = DatePart("n", ScheduleRow("Holiday2Stop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case 2
                                            If Not IsDBNull(ScheduleRow("Holiday3Start")) Then
                                                StartHour = DatePart("h", ScheduleRow("Holiday3Start"))
                                                StartMinute = DatePart("n", ScheduleRow("Holiday3Start"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("Holiday3Stop")) Then
                                                StopHour = DatePart("h", ScheduleRow("Holiday3Stop"))
                                                StopMinute = DatePart("n", ScheduleRow("Holiday3Stop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                    End Select
                                Else
                                    ' The weekday comes from CommsDate, the panel's date. A
                                    ' holiday replaces the weekday schedule with the Holiday1,
                                    ' Holiday2 or Holiday3 columns, chosen by HolidayType 0, 1
                                    ' or 2.
                                    Select Case CommsDate.DayOfWeek
                                        Case DayOfWeek.Sunday
                                            If Not IsDBNull(ScheduleRow("SundayStart")) Then
                                                StartHour = DatePart("h", ScheduleRow("SundayStart"))
                                                StartMinute = DatePart("n", ScheduleRow("SundayStart"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("SundayStop")) Then
                                                StopHour = DatePart("h", ScheduleRow("SundayStop"))
                                                StopMinute = DatePart("n", ScheduleRow("SundayStop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case DayOfWeek.Monday
                                            If Not IsDBNull(ScheduleRow("MondayStart")) Then
                                                StartHour = DatePart("h", ScheduleRow("MondayStart"))
                                                StartMinute = DatePart("n", ScheduleRow("MondayStart"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("MondayStop")) Then
                                                StopHour = DatePart("h", ScheduleRow("MondayStop"))
                                                StopMinute = DatePart("n", ScheduleRow("MondayStop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case DayOfWeek.Tuesday
                                            If Not IsDBNull(ScheduleRow("TuesdayStart")) Then
                                                StartHour = DatePart("h", ScheduleRow("TuesdayStart"))
                                                StartMinute = DatePart("n", ScheduleRow("TuesdayStart"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("TuesdayStop")) Then
                                                StopHour = DatePart("h", ScheduleRow("TuesdayStop"))
                                                StopMinute = DatePart("n", ScheduleRow("TuesdayStop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case DayOfWeek.Wednesday
                                            If Not IsDBNull(ScheduleRow("WednesdayStart")) Then
                                                StartHour = DatePart("h", ScheduleRow("WednesdayStart"))
                                                StartMinute = DatePart("n", ScheduleRow("WednesdayStart"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("WednesdayStop")) Then
                                                StopHour = DatePart("h", ScheduleRow("WednesdayStop"))
                                                StopMinute = DatePart("n", ScheduleRow("WednesdayStop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case DayOfWeek.Thursday
                                            If Not IsDBNull(ScheduleRow("ThursdayStart")) Then
                                                StartHour = DatePart("h", ScheduleRow("ThursdayStart"))
                                                StartMinute = DatePart("n", ScheduleRow("ThursdayStart"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("ThursdayStop")) Then
                                                StopHour = DatePart("h", ScheduleRow("ThursdayStop"))
                                                StopMinute = DatePart("n", ScheduleRow("ThursdayStop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case DayOfWeek.Friday
                                            If Not IsDBNull(ScheduleRow("FridayStart")) Then
                                                StartHour = DatePart("h", ScheduleRow("FridayStart"))
                                                StartMinute = DatePart("n", ScheduleRow("FridayStart"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("FridayStop")) Then
                                                StopHour = DatePart("h", ScheduleRow("FridayStop"))
                                                StopMinute = DatePart("n", ScheduleRow("FridayStop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                        Case DayOfWeek.Saturday
                                            If Not IsDBNull(ScheduleRow("SaturdayStart")) Then
                                                StartHour = DatePart("h", ScheduleRow("SaturdayStart"))
                                                StartMinute = DatePart("n", ScheduleRow("SaturdayStart"))
                                            Else
                                                StartHour = 0
                                                StartMinute = 0
                                            End If
                                            If Not IsDBNull(ScheduleRow("SaturdayStop")) Then
                                                StopHour = DatePart("h", ScheduleRow("SaturdayStop"))
                                                StopMinute = DatePart("n", ScheduleRow("SaturdayStop"))
                                            Else
                                                StopHour = 0
                                                StopMinute = 0
                                            End If
                                    End Select
                                End If

                                ' A start and stop of 00:00 to 00:00 is read as "no window
                                ' today", so the zone's bit stays 0. A schedule deliberately
                                ' set to midnight to midnight is treated the same way.
                                If Not (StartHour = 0 And StartMinute = 0 And StopHour = 0 And StopMinute = 0) Then
                                    ' A start later than the stop is an overnight window. It
                                    ' is active from the start onward or before the stop. For
                                    ' example, 22:00 to 06:00 is active at 23:30 and at 05:00
                                    ' but not at 12:00.
                                    If StartHour > StopHour Or StartHour = StopHour And StartMinute > StopMinute Then
                                        If CurrentHour > StartHour Or CurrentHour = StartHour And CurrentMinute >= StartMinute Then
                                            Mid(Package, CInt(ScheduleRow("TimeZoneNumber")), 1) = "1"
                                            SQL = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND Reader.Panel_ID = @Panel_ID "
                                            command = GetNewCommand(SQL, GetNewConnection())
                                            command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                            command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, ScheduleRow("TimeZone_ID")))
                                            adapter.SelectCommand = command
                                            Dim FoundTable As New DataTable
                                            adapter.Fill(FoundTable)
                                            ' A zone with a first-person-in reader on this panel
                                            ' does not count as active. Its bit moves from
                                            ' Package to FirstInPackage instead. COUNT always
                                            ' returns one row, so Rows(0) exists.
                                            If FoundTable.Rows(0)("FoundCount") > 0 Then
                                                Mid(Package, CInt(ScheduleRow("TimeZoneNumber")), 1) = "0"
                                                Mid(FirstInPackage, CInt(ScheduleRow("TimeZoneNumber")), 1) = "1"
                                            End If
                                            FoundTable.Clear()
                                        ElseIf CurrentHour < StopHour Or CurrentHour = StopHour And CurrentMinute < StopMinute Then
                                            Mid(Package, CInt(ScheduleRow("TimeZoneNumber")), 1) = "1"
                                            SQL = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND Reader.Panel_ID = @Panel_ID "
                                            command = GetNewCommand(SQL, GetNewConnection())
                                            command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                            command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, ScheduleRow("TimeZone_ID")))
                                            adapter.SelectCommand = command
                                            Dim FoundTable As New DataTable
                                            adapter.Fill(FoundTable)
                                            If FoundTable.Rows(0)("FoundCount") > 0 Then
                                                Mid(Package, CInt(ScheduleRow("TimeZoneNumber")), 1) = "0"
                                                Mid(FirstInPackage, CInt(ScheduleRow("TimeZoneNumber")), 1) = "1"
                                            End If
                                            FoundTable.Clear()
                                        End If
                                    ElseIf (CurrentHour > StartHour Or CurrentHour = StartHour And CurrentMinute >= StartMinute) AndAlso (CurrentHour < StopHour Or CurrentHour = StopHour And CurrentMinute < StopMinute) Then
                                        Mid(Package, CInt(ScheduleRow("TimeZoneNumber")), 1) = "1"
                                        SQL = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND Reader.Panel_ID = @Panel_ID "
                                        command = GetNewCommand(SQL, GetNewConnection())
                                        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                        command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, ScheduleRow("TimeZone_ID")))
                                        adapter.SelectCommand = command
                                        Dim FoundTable As New DataTable
                                        adapter.Fill(FoundTable)
                                        If FoundTable.Rows(0)("FoundCount") > 0 Then
                                            Mid(Package, CInt(ScheduleRow("TimeZoneNumber")), 1) = "0"
                                            Mid(FirstInPackage, CInt(ScheduleRow("TimeZoneNumber")), 1) = "1"
                                        End If
                                        FoundTable.Clear()
                                    End If
                                End If
                            Next

                            ' Actions 40, 46, 74 and 75 skip the active-zone bitmap at 512.
                            ' Actions 56 and 57 send it. The first-person-in bitmap at 768,
                            ' the reader table at 1024, the holiday byte and the global
                            ' message map are sent for all six actions.
                            If Not (ActionID = 40 Or ActionID = 46 Or ActionID = 74 Or ActionID = 75) Then
                                BytePackage = Nothing
                                For k = 1 To SETPANEL_ASSIGNOUTPUTREADERKEYPAD
                                    Temp = Mid(Package, 1, 8)
                                    DLLResponse = 0
                                    For BitIndex = 1 To 8
                                        ' Character 1 of each group of eight becomes bit 0.
                                        ' For example, "10000001" gives 1 + 128 = 129.
                                        ' SETPANEL_ASSIGNOUTPUTREADERKEYPAD sets how many
                                        ' bytes are built, and each pass consumes the next
                                        ' eight characters.
                                        If CDbl(Mid(Temp, BitIndex, 1)) = 1 Then
                                            DLLResponse = CInt(DLLResponse Or CLng(2 ^ (BitIndex - 1)))
                                        End If
                                    Next
                                    BytePackage &= ChrW(DLLResponse)
                                    Package = Mid(Package, 9)
                                Next
                                Package = BytePackage
                                CreateUploadPackage(SerialNumber, Package, 512, 2)
                                Attempts = 0
                                DLLResponse = 0
                                Do While DLLResponse = 0 And Attempts < 4
                                    DLLResponse = 0
                                    Call Senddata(Package, DLLResponse)
                                    DLLResponse = CInt(CheckAck())
                                    Attempts += 1
                                    If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                        Call CancelPackage()
                                        DLLResponse = 0
                                    End If
                                Loop
                                Package = Nothing
                            End If

                            BytePackage = Nothing
                            For k = 1 To SETPANEL_ASSIGNOUTPUTREADERKEYPAD
                                Temp = Mid(FirstInPackage, 1, 8)
                                DLLResponse = 0
                                For BitIndex = 1 To 8
                                    If CDbl(Mid(Temp, BitIndex, 1)) = 1 Then
                                        DLLResponse = CInt(DLLResponse Or CLng(2 ^ (BitIndex - 1)))
                                    End If
                                Next
                                BytePackage &= ChrW(DLLResponse)
                                FirstInPackage = Mid(FirstInPackage, 9)
                            Next
                            FirstInPackage = BytePackage
                            CreateUploadPackage(SerialNumber, FirstInPackage, 768, 2)
                            Attempts = 0
                            DLLResponse = 0
                            Do While DLLResponse = 0 And Attempts < 4
                                DLLResponse = 0
                                Call Senddata(FirstInPackage, DLLResponse)
                                DLLResponse = CInt(CheckAck())
                                Attempts += 1
                                If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                    Call CancelPackage()
                                    DLLResponse = 0
                                End If
                            Loop
                            FirstInPackage = Nothing

                            SQL = "SELECT SiteTimeZones.TimeZoneNumber, SiteTimeZones.TimeZone_ID FROM SiteTimeZones INNER JOIN Panel ON Panel.Site_ID = SiteTimeZones.Site_ID INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID WHERE SiteTimeZones.Site_ID = @Site_ID AND Panel.ID = @Panel_ID AND [TimeZone].Type = 0 ORDER BY SiteTimeZones.TimeZoneNumber"
                            command = GetNewCommand(SQL, GetNewConnection())
                            command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, SiteID))
                            adapter.SelectCommand = command
                            Dim NumberTable As New DataTable
                            adapter.Fill(NumberTable)
                            ' One byte per zone number, at position TimeZoneNumber counted
                            ' from 1, uploaded at 1024. A zone with no first-person-in reader
                            ' on this panel keeps a zero byte.
                            Package = New String(ChrW(0), 255)

                            For Each NumberRow As DataRow In NumberTable.Rows
                                Dim ReaderSQL As String = "SELECT Reader.Number FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = FirstPersonIn.TimeZone_ID INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID WHERE Reader.Panel_ID = @Panel_ID AND SiteTimeZones.Site_ID = @Site_ID AND SiteTimeZones.TimeZone_ID = @TimeZone_ID AND [TimeZone].Type = 0 ORDER BY SiteTimeZones.TimeZoneNumber, Reader.Number "
                                TimeZoneRecord = Nothing
                                command = GetNewCommand(ReaderSQL, GetNewConnection())
                                command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, SiteID))
                                command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, NumberRow("TimeZone_ID")))
                                adapter.SelectCommand = command
                                Dim ReaderTable As New DataTable
                                adapter.Fill(ReaderTable)
                                ' Reader 1 sets the last of the eight characters and reader 8
                                ' the first. For example, readers 1 and 3 give "00000101".
                                ' Reader numbers outside 1 to 8 are ignored.
                                TimeZoneRecord = "00000000"

                                For Each ReaderRow As DataRow In ReaderTable.Rows
                                    Select Case ReaderRow("Number")
                                        Case 1
                                            Mid(TimeZoneRecord, 8, 1) = "1"
                                        Case 2
                                            Mid(TimeZoneRecord, 7, 1) = "1"
                                        Case 3
                                            Mid(TimeZoneRecord, 6, 1) = "1"
                                        Case 4
                                            Mid(TimeZoneRecord, 5, 1) = "1"
                                        Case 5
                                            Mid(TimeZoneRecord, 4, 1) = "1"
                                        Case 6
                                            Mid(TimeZoneRecord, 3, 1) = "1"
                                        Case 7
                                            Mid(TimeZoneRecord, 2, 1) = "1"
                                        Case 8
                                            Mid(TimeZoneRecord, 1, 1) = "1"
                                    End Select
                                Next

                                If CInt(NumberRow("TimeZoneNumber")) <= Len(Package) Then
                                    Mid(Package, CInt(NumberRow("TimeZoneNumber")), 1) = ChrW(CInt(calcbin2den(TimeZoneRecord)))
                                End If
                                ReaderTable = Nothing
                            Next

                            NumberTable = Nothing
                            CreateUploadPackage(SerialNumber, Package, 1024, 2)
                            Attempts = 0
                            DLLResponse = 0
                            Do While DLLResponse = 0 And Attempts < 4
                                DLLResponse = 0
                                Call Senddata(Package, DLLResponse)
                                DLLResponse = CInt(CheckAck())
                                Attempts += 1
                                If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                    Call CancelPackage()
                                    DLLResponse = 0
                                End If
                            Loop
                            Package = Nothing

                            If IsHoliday Then
                                ' Writes 1 to 3 for HolidayType 0 to 2, or 0 when today is not
                                ' a holiday, to address 101. The hardware report for action 88
                                ' reads the same byte and flags a holiday only when it is
                                ' exactly 1, which is holiday type 0.
                                Package = ChrW(HolidayType + 1)
                            Else
                                Package = ChrW(CInt("0"))
                            End If
                            CreateUploadPackage(SerialNumber, Package, 101, 0)
                            Call SendPackage(ComPort, DLLResponse, Package)
                            If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                Call CancelPackage()
                            End If

                            ' Every zone starts with the global message bit set. A zone is
                            ' cleared only when its GlobalMessage column is False. Zone
                            ' numbers must lie within 1 to 256 for the Mid assignment.
                            GlobalMessageMap = New String("1"c, 256)
                            Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber, [TimeZone].GlobalMessage FROM [TimeZone] INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID WHERE SiteTimeZones.Site_ID = @Site_ID AND [TimeZone].Type = 0 ORDER BY SiteTimeZones.TimeZoneNumber ", SQLConnection)
                                SQLCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, SiteID))
                                SQLConnection.Open()
                                Using reader As DbDataReader = SQLCommand.ExecuteReader()
                                    If reader.HasRows Then
                                        While reader.Read()
                                            If reader("GlobalMessage") = False Then
                                                Mid(GlobalMessageMap, CInt(reader("TimeZoneNumber")), 1) = "0"
                                            End If
                                        End While
                                    End If
                                End Using
                                SQLConnection.Close()
                            End Using

                            Package = ""
                            For i = 1 To 256 Step 8
                                ' 256 characters in steps of 8 give 32 bytes for address 2384.
                                ' Each group of eight is reversed before conversion.
                                Package &= ChrW(CInt(calcbin2den(StrReverse(Mid(GlobalMessageMap, i, 8)))))
                            Next
                            CreateUploadPackage(SerialNumber, Package, 2384, 0)
                            Call SendPackage(ComPort, DLLResponse, Package)
                            If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                                Call CancelPackage()
                            End If
                        End If

                    Case SETPANEL_TZAI, SETPANEL_TZAO, SETPANEL_TZDOORS, SETPANEL_TZSI, SETPANEL_TZREADERS, SETPANEL_ELVTZFLOORS
                        CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                        Call SendPackage(ComPort, DLLResponse, Package)

                    Case 0 To 4, 7, 10 To 15, 18, 22 To 33, 24, 23, 60
                        Dim OriginalPackage As String = Package
                        ' For action 7 at address 512, a package longer than MemoryAmount is
                        ' taken as a "0"/"1" character bitmap and packed into 32 bytes (i = 1,
                        ' 9, ... 249). The unpacked text is kept in OriginalPackage.
                        If ActionID = 7 AndAlso Location = "512" AndAlso Package.Length > TotalNumber Then
                            Dim ReversedPackage As String = String.Empty
                            For i = 1 To 256 Step 8
                                ReversedPackage &= ChrW(CInt(calcbin2den(StrReverse(Mid(Package, i, 8)))))
                            Next
                            Package = ReversedPackage
                        End If

                        If CDbl(PanelType) = 4 Or CDbl(PanelType) = 5 Then
                            Select Case ActionID
                                Case 0 To 4
                                    ' Lock and unlock commands more than a minute old, or
                                    ' dated ahead, are dropped. DLLResponse stays 0, so the
                                    ' row is marked Failed. For types 4 and 5 this applies
                                    ' only to actions 0 to 4, and action 7 goes through Case
                                    ' Else unchecked.
                                    If DateCreated > Now.AddMinutes(-1) AndAlso DateCreated < Now.AddMinutes(1) Then
                                        CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                                        Call SendPackage(ComPort, DLLResponse, Package)
                                        If DLLResponse = -1 Or DLLResponse = MemoryViewer Then
                                            ' A successful send queues one more package for this
                                            ' panel through CreatePackage.
                                            CreatePackage(7, 769, 0, 2, Nothing, "b`", PanelID, SiteID)

                                            ' Floor addresses run two bytes apart from 1536. For
                                            ' example, 1536 is floor 1 and 1614 is floor 40. The
                                            ' timed unlock end is stored only for action 1.
                                            If DLLResponse <> 0 AndAlso ActionID = 1 AndAlso CDbl(Location) >= 1536 AndAlso CDbl(Location) <= 1614 Then
                                                Dim FloorNumber As Integer = CInt((CDbl(Location) - 1536) / 2 + 1)
                                                ' The unlock length is the first two package bytes,
                                                ' low byte first, read as hex text with the second
                                                ' byte in front. For example, &H2C then &H01 give
                                                ' "12C". The result is then added to UTC now.
                                                Dim UnlockMinutes As Integer = Convert.ToInt32(HexToDecimal(Hex(AscB(Mid(OriginalPackage, 2, 1))) & ZPad(Hex(AscB(Mid(OriginalPackage, 1, 1))), 2)))
                                                Dim UnlockTime As DateTime = DateTime.UtcNow.AddMinutes(UnlockMinutes)
                                                Dim UpdateSQL As String = "UPDATE DeviceStatus SET TimedUnlock = @UnlockTime WHERE Device_ID = (SELECT ID FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Floor_Number)"
                                                Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand(UpdateSQL, SQLConnection)
                                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@UnlockTime", DbDataType.DateTime, 8, UnlockTime))
                                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Floor_Number", DbDataType.Int, 4, FloorNumber))
                                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                                    SQLConnection.Open()
                                                    SQLCommand.ExecuteNonQuery()
                                                    SQLConnection.Close()
                                                End Using
                                            End If
                                        End If
                                    End If
                                Case Else
                                    CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                                    Call SendPackage(ComPort, DLLResponse, Package)
                            End Select
                        Else
                            Select Case ActionID
                                Case 0 To 4, 7
                                    ' For other panel types, action 7 is also subject to the
                                    ' one-minute freshness check.
                                    If DateCreated > Now.AddMinutes(-1) AndAlso DateCreated < Now.AddMinutes(1) Then
                                        ' Bulk path for plain lock or unlock (actions 0 and 1)
                                        ' on door addresses 769 to 776. It is taken only for
                                        ' panels that are not type 3, not IsCYVORIA, and report
                                        ' FirmwareVersion 9.5 or higher. A non-numeric
                                        ' firmware value was forced to 0 earlier, so those
                                        ' panels always take the single-package path below.
                                        If CDbl(PanelType) <> 3 AndAlso Not IsCYVORIA AndAlso (ActionID = 0 OrElse ActionID = 1) AndAlso CDbl(Location) >= 769 AndAlso CDbl(Location) <= 776 AndAlso FirmwareVersion >= 9.5 Then
                                            Dim CommandTable As New DataTable
                                            Dim DoorMask As Byte
                                            Dim UnlockMask As Byte

                                            ' Picks the earliest still-queued command per door
                                            ' (partitioned by AccessType_ID) created in the last
                                            ' minute, for this panel and at these addresses. The
                                            ' current row is still Status 1, so it is among them
                                            ' and gets marked along with the rest.
                                            Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("SELECT Door.Number, Command.RequestedAction, Command.ID FROM ( SELECT ROW_NUMBER() OVER(PARTITION BY AccessType_ID ORDER BY DateCreated) AS RowNum, * FROM ServerPackage WITH (READPAST) WHERE (RequestedAction = 0 OR RequestedAction = 1)  AND MemoryLocation BETWEEN 769 AND 776  AND DateCreated > DATEADD(MINUTE, -1, GETUTCDATE()) AND Panel_ID = @PanelID AND [Status] = 1 ) AS Command INNER JOIN Door On Door.ID = Command.AccessType_ID WHERE RowNum = 1 ORDER BY DateCreated ", SQLConnection)
                                                SQLCommand.Parameters.Add(CreateParameterWithValue("@PanelID", DbDataType.UniqueIdentifier, 16, PanelID))
                                                SQLConnection.Open()
                                                Using reader As DbDataReader = SQLCommand.ExecuteReader()
                                                    CommandTable.Load(reader)
                                                End Using
                                            End Using

                                            DoorMask = 0
                                            UnlockMask = 0
                                            For Each CommandRow As DataRow In CommandTable.Rows
                                                ' Door numbers map to bit Number-1. For example,
                                                ' door 1 locked and door 3 unlocked give DoorMask 5
                                                ' and UnlockMask 4. Door numbers must be 1 to 8: 2 ^
                                                ' 8 does not fit CByte, and the overflow goes to the
                                                ' error handler.
                                                DoorMask = CByte(DoorMask Or 2 ^ (CommandRow("Number") - 1))
                                                If CommandRow("RequestedAction") = 1 Then
                                                    UnlockMask = CByte(UnlockMask Or 2 ^ (CommandRow("Number") - 1))
                                                End If
                                            Next

                                            DLLResponse = BulkLockUnlock(SerialNumber, DoorMask, UnlockMask)
                                            If DLLResponse = -1 Then
                                                ' Every command folded into the bulk call is marked
                                                ' Successful both in the database and in the
                                                ' in-memory table. The top-of-loop check then skips
                                                ' the rows still waiting in this batch. If the bulk
                                                ' call fails, none are marked and each is tried on
                                                ' its own.
                                                For Each CommandRow As DataRow In CommandTable.Rows
                                                    Dim MatchingRow As DataRow = PackageTable.Select(String.Format("ID='{0}'", CommandRow("ID"))).FirstOrDefault()
                                                    If MatchingRow IsNot Nothing Then
                                                        MatchingRow("Status") = SETPANEL_DOORTIMER2
                                                    End If
                                                    UpdateServerPackageStatus(CType(CommandRow("ID"), Guid), PackageStatus.Successful)
                                                Next
                                            End If
                                        Else
                                            CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                                            Call SendPackage(ComPort, DLLResponse, Package)

                                            ' Door addresses run two bytes apart from 1776. For
                                            ' example, 1776 is door 1 and 1790 is door 8. The
                                            ' same unlock-minutes decoding is used as for
                                            ' floors.
                                            If DLLResponse <> 0 AndAlso ActionID = 1 AndAlso CDbl(Location) >= 1776 AndAlso CDbl(Location) <= 1790 Then
                                                Dim DoorNumber As Integer = CInt((CDbl(Location) - 1776) / 2 + 1)
                                                Dim UnlockMinutes As Integer = Convert.ToInt32(HexToDecimal(Hex(AscB(Mid(OriginalPackage, 2, 1))) & ZPad(Hex(AscB(Mid(OriginalPackage, 1, 1))), 2)))
                                                Dim UnlockTime As DateTime = DateTime.UtcNow.AddMinutes(UnlockMinutes)
                                                Dim UpdateSQL As String = "UPDATE DeviceStatus SET TimedUnlock = @UnlockTime WHERE Device_ID = (SELECT ID FROM Door WHERE Number = @Door_Number AND Panel_ID = @Panel_ID)"
                                                Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand(UpdateSQL, SQLConnection)
                                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@UnlockTime", DbDataType.DateTime, 8, UnlockTime))
                                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Door_Number", DbDataType.Int, 4, DoorNumber))
                                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                                    SQLConnection.Open()
                                                    SQLCommand.ExecuteNonQuery()
                                                    SQLConnection.Close()
                                                End Using
                                            End If
                                        End If
                                    Else
                                        DLLResponse = 0
                                    End If
                                Case Else
                                    CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                                    Call SendPackage(ComPort, DLLResponse, Package)
                            End Select
                        End If

                    Case SETPANEL_DOORTIMER1, SETPANEL_DOORTIMER2, SETPANEL_DOORTIMER3, SETPANEL_DOORTIMER4, SETPANEL_DOORTIMER5
                        CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                        Call SendPackage(ComPort, DLLResponse, Package)

                    Case SETPANEL_NEWPASSWORD
                        CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                        Call SendPackage(ComPort, DLLResponse, Package)
                        ' A successful write to 1288 is followed by the same source text
                        ' written to 1280. It is reread from the row so the second write does
                        ' not depend on what the first upload left in Package.
                        If DLLResponse = -1 And CDbl(Location) = 1288 Then
                            If Not IsDBNull(PackageRow.Item("Package")) Then
                                Package = PackageRow("Package")
                            Else
                                Package = ""
                            End If
                            CreateUploadPackage(SerialNumber, Package, 1280, CInt(Bank))
                            Call SendPackage(ComPort, DLLResponse, Package)
                        End If

                    Case DOOR_STATUS
                        DLLResponse = PollDoorStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer)
                        UpdateDoorStatus(PanelID, Answer)

                    Case READERACCESS_STATUS
                        Answer = Nothing
                        DLLResponse = PollreaderaccessStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer)
                        UpdateReaderMode(PanelID, Answer)

                    Case AUXOUTPUT_STATUS
                        ' Address 918 is floor status. Any other address polls aux outputs
                        ' there and also at 1716, and the two answers are joined. Only the
                        ' second poll's result decides the outcome.
                        If CDbl(Location) = 918 Then
                            DLLResponse = PollAuxOutputStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)
                            UpdateFloorStatus(PanelID, Answer)
                        Else
                            Dim AuxAnswer As String = Nothing
                            DLLResponse = PollAuxOutputStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)
                            DLLResponse = PollAuxOutputStatus(SerialNumber, Package, 1716, TotalNumber, CInt(Bank), ComPort, AuxAnswer, PanelType)
                            Answer &= AuxAnswer
                            UpdateAuxOutputStatus(PanelID, Answer)
                        End If

                    Case IOCBOUTPUT_STATUS
                        DLLResponse = PollIOCBOutputStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)
                        UpdateIOCBStatus(PanelID, Answer, 0, Nothing)

                    Case AI_STATUS
                        DLLResponse = PollAIStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)
                        UpdateInputStatus(PanelID, Answer)

                    Case IOCBINPUT_STATUS
                        Dim SIPackage As String = Nothing
                        Dim SIAnswer As String = Nothing
                        ' The SI status from 9552 is passed along with the IOCB inputs. Only
                        ' the IOCB input poll decides the outcome.
                        DLLResponse = PollSIStatus(SerialNumber, SIPackage, 9552, 64, 0, ComPort, SIAnswer, PanelType, False)
                        DLLResponse = PollIOCBInputStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)
                        UpdateIOCBStatus(PanelID, Answer, 1, SIAnswer)

                    Case SI_STATUS
                        DLLResponse = PollSIStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType, False)

                    Case TZ_STATUS
                        DLLResponse = PollTZStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)
                        UpdateTZStatus(PanelID, Answer)

                    Case RESETAP_STATUS
                        DLLResponse = ResetAnitPass(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)

                    Case PULSE_IOCBOUTPUT
                        ' Pulse and floor commands have only a lower age bound: anything older
                        ' than a minute is failed.
                        If DateCreated > Now.AddMinutes(-1) Then
                            DLLResponse = PulseIOCBOutput(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType)
                        Else
                            DLLResponse = 0
                        End If

                    Case ELV_FLOOR_SECURE
                        If DateCreated > Now.AddMinutes(-1) Then
                            DLLResponse = ElevatorFloorControl(SerialNumber, Package, TotalNumber, True)
                        Else
                            DLLResponse = 0
                        End If

                    Case ELV_FLOOR_UNSECURE
                        If DateCreated > Now.AddMinutes(-1) Then
                            DLLResponse = ElevatorFloorControl(SerialNumber, Package, TotalNumber, False)
                        Else
                            DLLResponse = 0
                        End If

                    Case TOGGLE_TZON
                        DLLResponse = ToggleTZ(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType, True)

                    Case TOGGLE_TZOFF
                        DLLResponse = ToggleTZ(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer, PanelType, False)

                    Case TOGGLE_LDON
                        DLLResponse = ToggleLD(SerialNumber, Package, True)
                        If DLLResponse = -1 Or DLLResponse = MemoryViewer Then
                            ' ArmedStatus is written only after the panel acknowledged. It is
                            ' 2 for action 90 and 3 for action 91.
                            Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 2 WHERE Device_ID = @Panel_ID ", SQLConnection)
                                SQLCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                SQLConnection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLConnection.Close()
                            End Using
                        End If

                    Case TOGGLE_LDOFF
                        DLLResponse = ToggleLD(SerialNumber, Package, False)
                        If DLLResponse = -1 Or DLLResponse = MemoryViewer Then
                            Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 3 WHERE Device_ID = @Panel_ID ", SQLConnection)
                                SQLCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                SQLConnection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLConnection.Close()
                            End Using
                        End If

                    Case SETPANEL_TIME
                        Dim PanelNow As DateTime = Now
                        Dim DaylightStart As DateTime
                        Dim DaylightEnd As DateTime
                        Dim StartPackage As String = Nothing
                        ' Six zero bytes are sent when the panel's zone has no daylight rule
                        ' in force.
                        Dim DaylightPackage As String = New String(ChrW(0), 6)
                        Dim PanelZone As TimeZoneInfo = If(PanelTimeZone = "", TimeZoneInfo.Local, TimeZoneInfo.FindSystemTimeZoneById(PanelTimeZone))

                        If PanelZone IsNot Nothing Then
                            PanelNow = TimeZoneInfo.ConvertTime(Now, PanelZone)

                            If PanelZone.SupportsDaylightSavingTime Then
                                Dim DaylightRule As TimeZoneInfo.AdjustmentRule = Nothing
                                For Each Rule As TimeZoneInfo.AdjustmentRule In PanelZone.GetAdjustmentRules()
                                    ' Only the adjustment rule whose date span covers the
                                    ' panel's current time is used.
                                    If Rule.DateStart <= PanelNow AndAlso Rule.DateEnd >= PanelNow Then
                                        DaylightRule = Rule
                                        Exit For
                                    End If
                                Next

                                If DaylightRule IsNot Nothing Then
                                    ' A transition whose month has already passed is taken
                                    ' from next year, so both dates are the next ones to come.
                                    DaylightStart = GetAdjustmentDate(DaylightRule.DaylightTransitionStart, If(PanelNow.Month > DaylightRule.DaylightTransitionStart.Month, PanelNow.Year + 1, PanelNow.Year))
                                    ' Each date is three bytes, day, month and two-digit year,
                                    ' with the digits passed to HexToDec as text. The end date
                                    ' comes first, then the start date.
                                    StartPackage = ChrW(CInt(HexToDec(Format(DaylightStart, "dd")))) & ChrW(CInt(HexToDec(Format(DaylightStart, "MM")))) & ChrW(CInt(HexToDec(Format(DaylightStart, "yy"))))
                                    DaylightEnd = GetAdjustmentDate(DaylightRule.DaylightTransitionEnd, If(PanelNow.Month > DaylightRule.DaylightTransitionEnd.Month, PanelNow.Year + 1, PanelNow.Year))
                                    DaylightPackage = ChrW(CInt(HexToDec(Format(DaylightEnd, "dd")))) & ChrW(CInt(HexToDec(Format(DaylightEnd, "MM")))) & ChrW(CInt(HexToDec(Format(DaylightEnd, "yy")))) & StartPackage
                                End If
                            End If
                        End If

                        ' The daylight block goes to 912 on elevator types (1000, 2000, 4, 5)
                        ' and to 922 on the rest.
                        If PanelType = "1000" OrElse PanelType = "2000" OrElse PanelType = "4" OrElse PanelType = "5" Then
                            CreateUploadPackage(SerialNumber, DaylightPackage, 912, 0)
                            Call SendPackage(ComPort, DLLResponse, DaylightPackage)
                        Else
                            CreateUploadPackage(SerialNumber, DaylightPackage, 922, 0)
                            Call SendPackage(ComPort, DLLResponse, DaylightPackage)
                        End If

                        ' Weekday with Sunday first, minus one, gives Sunday 0. That is sent
                        ' as 7, so the byte runs from 1 for Monday to 7 for Sunday.
                        DayNumber = Weekday(PanelNow, FirstDayOfWeek.Sunday) - 1
                        Package = Nothing
                        ' Ten clock bytes: seconds, minutes, 128, hours, 128, weekday, 128,
                        ' day, month with bit 6 set, and the year reduced by SETPANEL_Version.
                        ' Each numeric field goes to HexToDec as its decimal digits; 45
                        ' seconds goes in as the text "45".
                        Package &= ChrW(CInt(HexToDec(CStr(Second(PanelNow)))))
                        Package &= ChrW(CInt(HexToDec(CStr(Minute(PanelNow)))))
                        Package &= ChrW(128)
                        Package &= ChrW(CInt(HexToDec(CStr(Hour(PanelNow)))))
                        Package &= ChrW(128)
                        Package &= ChrW(CInt(IIf(DayNumber = 0, 7, DayNumber)))
                        Package &= ChrW(128)
                        Package &= ChrW(CInt(HexToDec(CStr(PanelNow.Day))))
                        Package &= ChrW(CInt(HexToDec(CStr(Month(PanelNow))) Or 64))
                        Package &= ChrW(CInt(HexToDec(CStr(Year(PanelNow) Mod SETPANEL_Version))))
                        ' The clock is written with a plain upload to Location and Bank only
                        ' when CallNewSyncClock fails.
                        DLLResponse = CallNewSyncClock(SerialNumber, Package)
                        If Not (DLLResponse = -1 Or DLLResponse = MemoryViewer) Then
                            CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                            Call SendPackage(ComPort, DLLResponse, Package)
                        End If

                    Case MemoryViewer
                        Call UnlockUnit(SerialNumber, Password, DLLResponse)
                        If (DLLResponse <> -1) And (Password <> OldPassword) Then
                            Call UnlockUnit(SerialNumber, OldPassword, DLLResponse)
                        End If
                        If (DLLResponse <> -1) Then
                            Call UnlockUnit(SerialNumber, "VALVIVIO", DLLResponse)
                        End If

                        If DLLResponse = -1 Then
                            Using SQLConnection As DbConnection = GetNewConnection()
                                SQLConnection.Open()
                                Using SQLCommand As DbCommand = GetNewCommand("DELETE FROM MemoryViewer WHERE Principal_ID = @Principal_ID ", SQLConnection)
                                    ' Package carries the principal GUID for this memory dump.
                                    ' Other text makes Guid.Parse throw and the row fails.
                                    ' Older dump rows for that principal are removed first.
                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, Guid.Parse(Package)))
                                    SQLCommand.ExecuteNonQuery()
                                End Using
                                SQLConnection.Close()
                            End Using

                            ' Reads SETPANEL_READERNAMES + 1 blocks of 16 bytes, starting at
                            ' Location. A failed block is skipped and the address still moves
                            ' on.
                            For i = 0 To SETPANEL_READERNAMES
                                DLLResponse = CInt(PollEpromStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer))
                                If DLLResponse = -1 Then
                                    ConvertPanelDataToHexValue(Answer)
                                    Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("INSERT INTO MemoryViewer VALUES (NEWID(), @Principal_ID, @MemoryLocation, @MemoryData) ", SQLConnection)
                                        SQLCommand.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, Guid.Parse(Package.ToString())))
                                        SQLCommand.Parameters.Add(CreateParameterWithValue("@MemoryLocation", DbDataType.NVarChar, Len(Location), Location))
                                        SQLCommand.Parameters.Add(CreateParameterWithValue("@MemoryData", DbDataType.NVarChar, Len(Answer), Answer))
                                        SQLConnection.Open()
                                        SQLCommand.ExecuteNonQuery()
                                        SQLConnection.Close()
                                    End Using
                                End If
                                Location = CStr(CInt(Location) + 16)
                            Next
                        End If

                    Case 62, 64, 65, 71
                        Call UnlockUnit(SerialNumber, Password, DLLResponse)
                        If (DLLResponse <> -1) And (Password <> OldPassword) Then
                            Call UnlockUnit(SerialNumber, OldPassword, DLLResponse)
                        End If
                        If (DLLResponse <> -1) Then
                            Call UnlockUnit(SerialNumber, "VALVIVIO", DLLResponse)
                        End If

                        If ActionID = 62 Then
                            Call UpdateServerPackageStatus(ID, PackageStatus.Processing)
                            ' Disaster recovery always counts as successful here.
                            DisasterRecovery(SerialNumber, PanelID, PanelType, CStr(TotalNumber), SiteID)
                            DLLResponse = -1
                        ElseIf ActionID <> 64 Then
                            DLLResponse = CInt(PollEpromStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer))
                            If DLLResponse = -1 Then
                                ConvertPanelDataToAscValue(Answer)
                                ' A read at 2373 also updates the panel's lockdown state.
                                If CDbl(Location) = 2373 Then
                                    UpdateLockDownStatus(PanelID, Answer)
                                End If
                            Else
                                DLLResponse = 0
                            End If
                        Else
                            Dim DiagPackage As String = ""
                            Dim PollResult As Boolean
                            Dim ValidCard As Boolean = False
                            PollResult = PollEpromStatus(SerialNumber, DiagPackage, 180, 1, CInt(Bank), ComPort, Answer)
                            If PollResult And AscB(Mid(Answer, 1, 1)) = 255 Then
                                DLLResponse = CInt(PollEpromStatus(SerialNumber, Package, CLng(Location), TotalNumber, CInt(Bank), ComPort, Answer))
                                If DLLResponse = -1 Then
                                    Dim CardHex As String = Nothing
                                    Dim JumperSettings As String = CStr(JallaTra.Commands.GetReaderJumperSettings(PanelID, AddressOf PollPanelTypeStatus))
                                    ' With jumpers 000000 or 000001, bytes 7 and 8 form the
                                    ' card number. For example, &H30 and &H39 give "3039".
                                    ' Byte 5 is the reader number.
                                    If JumperSettings = "000000" OrElse JumperSettings = "000001" Then
                                        CardHigh = Hex(AscB(Mid(Answer, 7, 1))).PadLeft(2, "0"c)
                                        CardLow = Hex(AscB(Mid(Answer, 8, 1))).PadLeft(2, "0"c)
                                        HexByte1 = Hex(AscB(Mid(Answer, 1, 1))).PadLeft(2, "0"c)
                                        HexByte2 = Hex(AscB(Mid(Answer, 2, 1))).PadLeft(2, "0"c)
                                        HexByte6 = Hex(AscB(Mid(Answer, 6, 1))).PadLeft(2, "0"c)
                                        HexByte7 = Hex(AscB(Mid(Answer, 7, 1))).PadLeft(2, "0"c)
                                        HexByte8 = Hex(AscB(Mid(Answer, 8, 1))).PadLeft(2, "0"c)
                                        CardHex = HexByte1 & HexByte2 & HexByte6 & HexByte7 & HexByte8
                                        Answer = "Reader # " & AscB(Mid(Answer, 5, 1)) & " Batch # " & Format(AscB(Mid(Answer, 6, 1)), "000") & " Card Number " & Format(HexToDec(CardHigh & CardLow), "00000") & " Bits: " & HexToDec(Hex(AscB(Mid(Answer, SETPANEL_TZALLDELETE, 1)))) & " Raw Hex: " & HexByte1 & "-" & HexByte2 & "-" & HexByte6 & "-" & HexByte7 & "-" & HexByte8 & " Flags: " & HexToDec(Hex(AscB(Mid(Answer, SETPANEL_ELVTZALLDELETE, 1))))
                                        ' The last character of the built text is the final
                                        ' digit of the Flags value. The diagnostic is recorded
                                        ' only when that digit is 1 to 4.
                                        If CDbl(Mid(Answer, Answer.Length, 1)) <= 4 And Not (CDbl(Mid(Answer, Answer.Length, 1)) = 0) Then
                                            ValidCard = True
                                        End If
                                    Else
                                        HexByte9 = Hex(AscB(Mid(Answer, 9, 1))).PadLeft(2, "0"c)
                                        HexByte1 = Hex(AscB(Mid(Answer, 1, 1))).PadLeft(2, "0"c)
                                        HexByte2 = Hex(AscB(Mid(Answer, 2, 1))).PadLeft(2, "0"c)
                                        HexByte6 = Hex(AscB(Mid(Answer, 6, 1))).PadLeft(2, "0"c)
                                        HexByte7 = Hex(AscB(Mid(Answer, 7, 1))).PadLeft(2, "0"c)
                                        HexByte8 = Hex(AscB(Mid(Answer, 8, 1))).PadLeft(2, "0"c)
                                        ' A 75-bit read is split into Agency, System and card
                                        ' number. The card number is the low nibble of byte 6
                                        ' plus bytes 7 and 8, so 20 bits. For example, "1A",
                                        ' "00", "10" give "A0010".
                                        If HexToDec(Hex(AscB(Mid(Answer, SETPANEL_TZALLDELETE, 1)))) = 75 Then
                                            ReaderInfo = ""
                                            ReaderInfo = "Reader # " & AscB(Mid(Answer, 5, 1))
                                            ReaderInfo = ReaderInfo & " Agency: " & Format(calcbin2den(Left(calcdec2binFull(HexToDec(HexByte9)) & calcdec2binFull(HexToDec(HexByte1)) & calcdec2binFull(HexToDec(Left(HexByte2, 1))), SETPANEL_SUPINPUTNAMES)), "0000")
                                            ReaderInfo = ReaderInfo & " System: " & Format(calcbin2den(Right(Right(calcdec2binFull(HexToDec(HexByte1)), 2) & calcdec2binFull(HexToDec(HexByte2)) & Right(calcdec2binFull(HexToDec(Left(HexByte6, 1))), 4), SETPANEL_SUPINPUTNAMES)), "0000")
                                            CardHex = CStr(HexToDec(Right(HexByte6, 1) & HexByte7 & HexByte8))
                                            ReaderInfo = ReaderInfo & " Card Number: " & CardHex
                                            ReaderInfo = ReaderInfo & " Raw Hex: " & HexByte9 & "-" & HexByte1 & "-" & HexByte2 & "-" & HexByte6 & "-" & HexByte7 & "-" & HexByte8 & " Flags: " & Format(HexToDec(Hex(AscB(Mid(Answer, SETPANEL_ELVTZALLDELETE, 1)))), "00")
                                            Answer = ReaderInfo
                                            ' Six zero bytes mean no card was read, and nothing
                                            ' is stored.
                                            If HexByte9 & HexByte1 & HexByte2 & HexByte6 & HexByte7 & HexByte8 <> "000000000000" Then
                                                ValidCard = True
                                            End If
                                        Else
                                            CardHex = HexByte9 & HexByte1 & HexByte2 & HexByte6 & HexByte7 & HexByte8
                                            Answer = "Reader # " & AscB(Mid(Answer, 5, 1)) & " Card Number: " & CardHex & " Bits: " & HexToDec(Hex(AscB(Mid(Answer, SETPANEL_TZALLDELETE, 1)))) & " Raw Hex: " & HexByte9 & "-" & HexByte1 & "-" & HexByte2 & "-" & HexByte6 & "-" & HexByte7 & "-" & HexByte8 & " Flags: " & HexToDec(Hex(AscB(Mid(Answer, SETPANEL_ELVTZALLDELETE, 1))))
                                            If HexByte9 & HexByte1 & HexByte2 & HexByte6 & HexByte7 & HexByte8 <> "000000000000" Then
                                                ValidCard = True
                                            End If
                                        End If
                                    End If

                                    If ValidCard Then
                                        ' Raw hex is stored left-padded to 16 characters.
                                        CardHex = CardHex.PadLeft(16, "0"c)
                                        Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("INSERT INTO ReaderDiag (ID, Panel_ID, ReaderDiagInfo, RawHex, [Date] ) VALUES (NEWID(), @Panel_ID, @ReaderDiagInfo, @RawHex, @DateTime) ", SQLConnection)
                                            SQLCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                            SQLCommand.Parameters.Add(CreateParameterWithValue("@ReaderDiagInfo", DbDataType.NVarChar, Len(Answer), Answer))
                                            SQLCommand.Parameters.Add(CreateParameterWithValue("@RawHex", DbDataType.NVarChar, Len(CardHex), CardHex))
                                            SQLCommand.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now, "yyyy-MM-dd HH:mm:ss")))
                                            SQLConnection.Open()
                                            SQLCommand.ExecuteNonQuery()
                                            SQLConnection.Close()
                                        End Using
                                    End If

                                    ' Writing a null back to 180 clears the byte checked
                                    ' above, so the same read is not reported twice.
                                    DiagPackage = vbNullChar
                                    CreateUploadPackage(SerialNumber, DiagPackage, 180, 0)
                                    Call SendPackage(ComPort, DLLResponse, DiagPackage)
                                Else
                                    ConvertPanelDataToAscValue(Answer)
                                End If
                            Else
                                ' CInt(False) is 0, so a failed read of byte 180 fails the
                                ' row.
                                DLLResponse = CInt(PollResult)
                            End If
                        End If

                    Case RESET_TRANSACTION_POINTERS
                        Answer = String.Empty
                        If PollEpromStatus(SerialNumber, String.Empty, 10, 3, 0, ComPort, Answer) Then
                            ' The 16-bit counter at 10 is low byte first, plus 500. For
                            ' example, &HE8, &H03 is 1000 and becomes 1500, which is &HDC,
                            ' &H05. The third byte is copied unchanged.
                            Dim CounterValue As Long = (AscB(Mid(Answer, 2, 1)) * 256 + AscB(Mid(Answer, 1, 1)) + 500) Mod 65536
                            Dim LowByte As String = ChrW(CInt(CounterValue Mod 256))
                            Dim HighByte As String = ChrW(CInt(CounterValue \ 256))
                            Dim ThirdByte As String = ChrW(AscB(Mid(Answer, 3, 1)))
                            Package = String.Format("{0}{1}{2}", LowByte, HighByte, ThirdByte)
                            CreateUploadPackage(SerialNumber, Package, 13, 0)
                            Call SendPackage(ComPort, DLLResponse, Package)
                            Package = String.Format("{0}{1}{2}", LowByte, HighByte, ThirdByte)
                            ' The same three bytes also go to 39.
                            CreateUploadPackage(SerialNumber, Package, 39, 0)
                            Call SendPackage(ComPort, DLLResponse, Package)
                            Package = ChrW(CInt("255"))
                            CreateUploadPackage(SerialNumber, Package, 106, 0)
                            Call SendPackage(ComPort, DLLResponse, Package)
                            Package = ChrW(CInt("023")) & ChrW(CInt("112"))
                            CreateUploadPackage(SerialNumber, Package, 24, 0)
                            Call SendPackage(ComPort, DLLResponse, Package)
                        End If

                    Case WatchDog
                        Dim LogText As String = "Serial Number: " & SerialNumber
                        If PollEpromStatus(SerialNumber, Package, 255, 1, 0, 0, Answer) Then
                            If Len(Answer) > 0 Then
                                ' Only the first byte of the reply is logged. The action
                                ' counts as successful even when the reply is empty.
                                LogText = LogText & Environment.NewLine & "WDT Reset Value: " & AscB(Answer)
                                WriteSystemLog(SiteID, SystemTransactionType.WatchDog, LogText)
                            End If
                            DLLResponse = -1
                        Else
                            DLLResponse = 0
                            LogText = LogText & Environment.NewLine & "Error Retrieving WDT Reset Value"
                            WriteSystemLog(SiteID, SystemTransactionType.WatchDog, LogText)
                        End If

                    Case SetAntiPassBackResetTimer
                        CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                        Call SendPackage(ComPort, DLLResponse, Package)

                    Case CallbackTime
                        ' A numeric package becomes one character with that code. For example,
                        ' "65" sends a single byte 65. Non-numeric text sends nothing, and the
                        ' row fails.
                        If IsNumeric(Package) Then
                            Package = ChrW(CInt(Package))
                            CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                            Call SendPackage(ComPort, DLLResponse, Package)
                        End If

                    Case JumperSettings
                        Dim J18 As String = String.Empty
                        Dim J16 As String = String.Empty
                        Dim J3 As String = String.Empty
                        Dim IOCBTest As String = String.Empty
                        Dim TempBits, J18Address, J3Address As String
                        Dim MasterSerial As String = String.Empty
                        Dim PanelData As String = String.Empty
                        Dim PollPackage As String = String.Empty
                        Dim BinaryValue As String = String.Empty
                        Dim DIPSwitch As Boolean = False

                        ' The second byte at 33008, read as its hex digits, decides DIPSwitch.
                        ' "06" or higher selects the switch readings below.
                        If PollPanelTypeStatus(SerialNumber, PollPackage, 33008, 6, 0, 0, PanelData) Then
                            Answer = calcden2hex(CStr(AscB(Mid(PanelData, 1, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 2, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 3, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 4, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 5, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 6, 1))))
                            If Val(Mid(Answer, 3, 2)) >= 6 Then
                                DIPSwitch = True
                            End If
                        End If

                        Answer = Nothing
                        PanelData = Nothing
                        PollPackage = Nothing
                        TempBits = ""

                        ' The J18 and J3 addresses differ by panel type.
                        If PanelType = "EC1000" OrElse PanelType = "EC2000" OrElse PanelType = "5" OrElse PanelType = "4" Then
                            J18Address = "1520"
                            J3Address = "1522"
                        Else
                            J18Address = "960"
                            J3Address = "962"
                        End If

                        If Not (CDbl(PanelType) = 3 Or CDbl(PanelType) = 10 Or CDbl(PanelType) = 12) Then
                            If DIPSwitch Then
                                If PollPanelTypeStatus(SerialNumber, PollPackage, 246, 1, 0, 0, PanelData) Then
                                    J18 = ""
                                    ' With DIP switches, J18 is the byte at 246 as eight
                                    ' binary characters with the last two inverted.
                                    PanelData = CStr(AscB(PanelData))
                                    If IsNumeric(PanelData) Then
                                        BinaryValue = LongToBinary(CLng(PanelData), False, False)
                                        If Len(BinaryValue) > 7 Then
                                            BinaryValue = Right(BinaryValue, 8)
                                            Select Case Mid(BinaryValue, 7, 1)
                                                Case "1"
                                                    Mid(BinaryValue, 7, 1) = "0"
                                                Case "0"
                                                    Mid(BinaryValue, 7, 1) = "1"
                                            End Select
                                            Select Case Mid(BinaryValue, 8, 1)
                                                Case "1"
                                                    Mid(BinaryValue, 8, 1) = "0"
                                                Case "0"
                                                    Mid(BinaryValue, 8, 1) = "1"
                                            End Select
                                            J18 = BinaryValue
                                        End If
                                    End If
                                End If
                            ElseIf PollPanelTypeStatus(SerialNumber, PollPackage, CLng(J18Address), 1, 0, 0, PanelData) Then
                                ' Without DIP switches, J18 is the last five of the eight
                                ' binary characters at J18Address.
                                BinaryValue = LongToBinary(AscB(Mid(PanelData, 1, 1)), True, False)
                                TempBits = ""
                                If Len(BinaryValue) > 7 Then
                                    BinaryValue = Right(BinaryValue, 8)
                                    TempBits = BinaryValue
                                    J18 = Right(TempBits, 5)
                                End If
                            End If
                        End If

                        If PollPanelTypeStatus(SerialNumber, PollPackage, CLng("32848"), 1, 0, 0, PanelData) Then
                            BinaryValue = LongToBinary(AscB(PanelData), True, False)
                            TempBits = ""
                            J16 = TempBits
                            If Len(BinaryValue) > 7 Then
                                BinaryValue = Right(BinaryValue, 8)
                                ' J16 is the byte at 32848 with its character order reversed.
                                For Position As Integer = 8 To 1 Step -1
                                    TempBits &= Mid(BinaryValue, Position, 1)
                                Next
                                If CDbl(PanelType) = 3 OrElse CDbl(PanelType) = 10 OrElse CDbl(PanelType) = 12 Then
                                    Dim ExtraBinary As String = Nothing
                                    Dim ExtraBits As String = Nothing
                                    If PollPanelTypeStatus(SerialNumber, PollPackage, CLng("32849"), 1, 0, 0, PanelData) Then
                                        ExtraBinary = LongToBinary(AscB(PanelData), True, False)
                                        ExtraBits = ""
                                        If Len(ExtraBinary) > 7 Then
                                            ExtraBinary = Right(ExtraBinary, 8)
                                            For ExtraPosition As Integer = 8 To 1 Step -1
                                                ExtraBits &= Mid(ExtraBinary, ExtraPosition, 1)
                                            Next
                                        End If
                                    Else
                                        ExtraBits = ""
                                    End If
                                    ' Types 3, 10 and 12 append the first four reversed
                                    ' characters of 32849, giving 12 characters. Other types
                                    ' without DIP switches append "-" and all eight.
                                    J16 = TempBits & Left(ExtraBits, 4)
                                Else
                                    J16 = TempBits
                                End If
                            End If
                        End If

                        If CDbl(PanelType) <> 3 AndAlso CDbl(PanelType) <> 10 AndAlso CDbl(PanelType) <> 12 AndAlso Not DIPSwitch AndAlso PollPanelTypeStatus(SerialNumber, PollPackage, 32849, 1, 0, 0, PanelData) Then
                            BinaryValue = LongToBinary(AscB(Mid(PanelData, 1, 1)), True, False)
                            TempBits = ""
                            If Len(BinaryValue) > 7 Then
                                BinaryValue = Right(BinaryValue, 8)
                                For Position As Integer = 8 To 1 Step -1
                                    TempBits &= Mid(BinaryValue, Position, 1)
                                Next
                                J16 = J16 & "-" & TempBits
                            End If
                        End If

                        If PollPanelTypeStatus(SerialNumber, PollPackage, CLng(J3Address), 2, 0, 0, PanelData) Then
                            BinaryValue = LongToBinary(AscB(Mid(PanelData, 1, 1)), True, False)
                            If Len(BinaryValue) > 6 Then
                                ' J3 is eight reversed characters on types 3, 10 and 12, and
                                ' the last six characters otherwise.
                                If CDbl(PanelType) = 3 OrElse CDbl(PanelType) = 10 OrElse CDbl(PanelType) = 12 Then
                                    TempBits = ""
                                    BinaryValue = Right(BinaryValue, 8)
                                    For Position As Integer = 8 To 1 Step -1
                                        TempBits &= Mid(BinaryValue, Position, 1)
                                    Next
                                    BinaryValue = TempBits
                                Else
                                    BinaryValue = Right(BinaryValue, 6)
                                End If
                                J3 = BinaryValue
                            End If
                        End If

                        If PollPanelTypeStatus(SerialNumber, PollPackage, 1, 7, 0, 0, PanelData) Then
                            ' Bytes 1 to 3 are seconds, minutes and hours, and bytes 5 to 7
                            ' are day, month and two-digit year. The year is prefixed with
                            ' "20".
                            PanelTime = New DateTime(CInt("20" & ZPad(DecimalDoubleToHex(Asc(Mid(PanelData, 7, 1))), 2)), CInt(DecimalDoubleToHex(AscB(Mid(PanelData, 6, 1)))), CInt(DecimalDoubleToHex(AscB(Mid(PanelData, 5, 1)))), CInt(DecimalDoubleToHex(AscB(Mid(PanelData, 3, 1)))), CInt(DecimalDoubleToHex(AscB(Mid(PanelData, 2, 1)))), CInt(DecimalDoubleToHex(AscB(Mid(PanelData, 1, 1)))))
                        End If

                        Dim PCBBoardID As String = Nothing
                        Dim PCBBoardRevision As String = Nothing
                        Dim FPGACodeRevision As String = Nothing

                        If PollPanelTypeStatus(SerialNumber, PollPackage, 33008, 6, 0, 0, PanelData) Then
                            PanelData = calcden2hex(CStr(AscB(Mid(PanelData, 1, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 2, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 3, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 4, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 5, 1)))) & calcden2hex(CStr(AscB(Mid(PanelData, 6, 1))))
                            Dim ValidBoard As Boolean
                            ' The first byte at 33008 names the board. Unknown values leave
                            ' board ID, revision and FPGA fields empty and ModelType
                            ' unchanged.
                            Select Case UCase(Left(PanelData, 2))
                                Case "0A"
                                    ValidBoard = True
                                    PCBBoardID = "PC109x"
                                Case "0B"
                                    ValidBoard = True
                                    PCBBoardID = "PC115x"
                                Case "0C"
                                    ValidBoard = True
                                    PCBBoardID = "PC120x"
                                Case "0D"
                                    ValidBoard = True
                                    PCBBoardID = "PC125x"
                                Case "0E"
                                    ValidBoard = True
                                    PCBBoardID = "PC130x"
                                Case "0F"
                                    ValidBoard = True
                                    PCBBoardID = "PC135x"
                                Case Else
                                    ValidBoard = False
                            End Select
                            If ValidBoard Then
                                PCBBoardRevision = Mid(PanelData, 3, 2)
                                Dim FPGAData As String = UCase(Mid(PanelData, 5, 6))
                                ' Three two-digit fields become a dotted revision. For
                                ' example, "01", "02", "10" give "1.2.10".
                                FPGACodeRevision = CStr(CInt(Left(FPGAData, 2))) & "." & CStr(CInt(Mid(FPGAData, 3, 2))) & "." & CStr(CInt(Right(FPGAData, 2)))
                                ModelType = Convert.ToInt32(HexToDecimal(UCase(Right(PanelData, 2))))
                            End If
                        End If

                        If CDbl(PanelType) < 2 Then
                            ' AndAlso binds tighter than OrElse. The test runs when J16
                            ' character 8 is "0" without DIP switches, or when J18 character 1
                            ' is "1" with them.
                            If Not DIPSwitch AndAlso Mid(J16, 8, 1) = "0" OrElse DIPSwitch AndAlso Mid(J18, 1, 1) = "1" Then
                                Dim Test1 As Boolean = False
                                Dim Test2 As Boolean = False
                                Dim Test3 As Boolean = False
                                Dim Test4 As Boolean = False
                                Dim Reading1 As String = Nothing
                                Dim Reading2 As String = Nothing
                                Dim Reading3 As String = Nothing
                                Dim Reading4 As String = Nothing
                                PollPackage = Nothing
                                ' Four readings are taken three times, two seconds apart. A
                                ' channel passes only if its value changed between the last
                                ' two polls. For example, 010, 010, 011 is P, and 010, 011,
                                ' 011 is F.
                                For i = 1 To 3
                                    PanelData = Nothing
                                    If PollPanelTypeStatus(SerialNumber, PollPackage, 8929, 4, 0, 0, PanelData) Then
                                        ConvertPanelDataToAscValue(PanelData)
                                        For Field As Integer = 1 To 4
                                            If InStr(1, PanelData, ",", CompareMethod.Text) > 0 Then
                                                Select Case Field
                                                    Case 1
                                                        If Reading1 <> Left(PanelData, InStr(1, PanelData, ",", CompareMethod.Text) - 1).PadLeft(3, "0"c) Then
                                                            Test1 = True
                                                        Else
                                                            Test1 = False
                                                        End If
                                                        Reading1 = Left(PanelData, InStr(1, PanelData, ",", CompareMethod.Text) - 1).PadLeft(3, "0"c)
                                                    Case 2
                                                        If Reading2 <> Left(PanelData, InStr(1, PanelData, ",", CompareMethod.Text) - 1).PadLeft(3, "0"c) Then
                                                            Test2 = True
                                                        Else
                                                            Test2 = False
                                                        End If
                                                        Reading2 = Left(PanelData, InStr(1, PanelData, ",", CompareMethod.Text) - 1).PadLeft(3, "0"c)
                                                    Case 3
                                                        If Reading3 <> Left(PanelData, InStr(1, PanelData, ",", CompareMethod.Text) - 1).PadLeft(3, "0"c) Then
                                                            Test3 = True
                                                        Else
                                                            Test3 = False
                                                        End If
                                                        Reading3 = Left(PanelData, InStr(1, PanelData, ",", CompareMethod.Text) - 1).PadLeft(3, "0"c)
                                                End Select
                                                PanelData = Mid(PanelData, InStr(1, PanelData, ",", CompareMethod.Text) + 1)
                                            Else
                                                If Reading4 <> PanelData.PadLeft(3, "0"c) Then
                                                    Test4 = True
                                                Else
                                                    Test4 = False
                                                End If
                                                Reading4 = PanelData.PadLeft(3, "0"c)
                                            End If
                                        Next
                                    End If
                                    If i < 3 Then
                                        Thread.Sleep(2000)
                                    End If
                                Next

                                If Test1 Then
                                    IOCBTest &= "P"
                                Else
                                    IOCBTest &= "F"
                                End If
                                If Test2 Then
                                    IOCBTest &= "P"
                                Else
                                    IOCBTest &= "F"
                                End If
                                If Test3 Then
                                    IOCBTest &= "P"
                                Else
                                    IOCBTest &= "F"
                                End If
                                If Test4 Then
                                    IOCBTest &= "P"
                                Else
                                    IOCBTest &= "F"
                                End If
                            End If
                        End If

                        PanelData = Nothing
                        PollPackage = Nothing
                        ' A zero at 403 means this panel is the master. Otherwise the two
                        ' bytes at 2321 give the last four hex digits of the master's serial
                        ' number.
                        If PollPanelTypeStatus(SerialNumber, PollPackage, 403, 1, 0, 0, PanelData) Then
                            If AscB(PanelData) = 0 Then
                                MasterSerial = "Is Master"
                            Else
                                PanelData = Nothing
                                PollPackage = Nothing
                                If PollPanelTypeStatus(SerialNumber, PollPackage, 2321, 2, 0, 0, PanelData) Then
                                    Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("SELECT SerialNumber FROM Panel WHERE SerialNumber LIKE @SerialNumber AND Deleted = 0 ", SQLConnection)
                                        ' Matched by suffix. The first panel that matches is
                                        ' taken, and "NA" is stored when none does.
                                        SQLCommand.Parameters.Add(CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, DOORALARM_STATUS, "%" & Hex(AscB(Mid(PanelData, 1, 1))).PadLeft(2, "0"c) & Hex(AscB(Mid(PanelData, 2, 1))).PadLeft(2, "0"c)))
                                        SQLConnection.Open()
                                        Using reader As DbDataReader = SQLCommand.ExecuteReader()
                                            If reader.HasRows Then
                                                reader.Read()
                                                MasterSerial = CStr(reader("SerialNumber"))
                                            Else
                                                MasterSerial = "NA"
                                            End If
                                        End Using
                                        SQLConnection.Close()
                                    End Using
                                End If
                            End If
                        End If

                        PanelData = Nothing
                        PollPackage = Nothing
                        Dim HolidayFlag As Boolean = False
                        ' Only a byte value of exactly 1 sets the flag. This matches the
                        ' holiday byte written at address 101 for HolidayType 0.
                        If PollPanelTypeStatus(SerialNumber, PollPackage, 101, 1, 0, 0, PanelData) AndAlso AscB(PanelData) = 1 Then
                            HolidayFlag = True
                        End If

                        ' One PanelJumperSettings row per panel, inserted the first time and
                        ' updated after that.
                        SQL = "IF Not Exists (SELECT Panel_ID FROM PanelJumperSettings WITH (NOLOCK) WHERE Panel_ID = @Panel_ID) BEGIN INSERT INTO PanelJumperSettings (Panel_ID, J18, J16, J3, PanelTime, LastUpdate, DIPSwitch, PCBBoardID, PCBBoardRevision, FPGACodeRevision, IOCBTest, Master, ModelType, IsHoliday) VALUES (@Panel_ID, @J18, @J16, @J3, @PanelTime, GETUTCDATE(), @DIPSwitch, @PCBBoardID, @PCBBoardRevision, @FPGACodeRevision, @IOCBTest, @Master, @ModelType, @IsHoliday) END ELSE BEGIN UPDATE PanelJumperSettings SET J18 = @J18, J16 = @J16, J3 = @J3, LastUpdate = GETUTCDATE(), PanelTime = @PanelTime, DIPSwitch = @DIPSwitch, PCBBoardID  = @PCBBoardID, PCBBoardRevision = @PCBBoardRevision, FPGACodeRevision = @FPGACodeRevision, IOCBTest = @IOCBTest, Master = @Master, ModelType = @ModelType, IsHoliday = @IsHoliday WHERE Panel_ID = @Panel_ID END "
                        Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand(SQL, SQLConnection)
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@J18", DbDataType.NVarChar, SETPANEL_ACUNAME, J18))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@J16", DbDataType.NVarChar, SETPANEL_DOORTIMER2, J16))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@J3", DbDataType.NVarChar, SETPANEL_ACUNAME, J3))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@IOCBTest", DbDataType.NVarChar, SETPANEL_ACUNAME, If(IOCBTest IsNot Nothing, CObj(IOCBTest), DBNull.Value)))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@DIPSwitch", DbDataType.Bit, 1, DIPSwitch))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@PCBBoardID", DbDataType.NVarChar, SETPANEL_ACUNAME, PCBBoardID))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@ModelType", DbDataType.Int, 4, ModelType))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@PCBBoardRevision", DbDataType.NVarChar, SETPANEL_ACUNAME, PCBBoardRevision))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@FPGACodeRevision", DbDataType.NVarChar, SETPANEL_ACUNAME, FPGACodeRevision))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@PanelTime", DbDataType.DateTime, 8, Format(PanelTime, "yyyy-MM-dd HH:mm:ss")))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@Master", DbDataType.NVarChar, SETPANEL_ACUNAME, MasterSerial))
                            SQLCommand.Parameters.Add(CreateParameterWithValue("@IsHoliday", DbDataType.Bit, 1, HolidayFlag))
                            SQLConnection.Open()
                            SQLCommand.ExecuteNonQuery()
                            SQLConnection.Close()
                        End Using
                        ' The report counts as successful even when some of the polls above
                        ' failed, with their fields left empty.
                        DLLResponse = -1

                    Case SETPANEL_Version
                        Call PollEpromStatus(SerialNumber, Package, 65513, 4, 0, 0, Answer)
                        If Len(Answer) > 3 Then
                            Using SQLConnection As DbConnection = GetNewConnection(), SQLCommand As DbCommand = GetNewCommand("UPDATE Panel SET FirmwareVersion = @FirmwareVersion WHERE ID = @Panel_ID ", SQLConnection)
                                SQLCommand.Parameters.Add(CreateParameterWithValue("@FirmwareVersion", DbDataType.NVarChar, Len(Answer), Answer))
                                SQLCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, PanelID))
                                SQLConnection.Open()
                                SQLCommand.ExecuteNonQuery()
                                SQLConnection.Close()
                            End Using
                            DLLResponse = -1
                        End If

                    Case InputAccessDenied
                        ' Only type 3 panels receive this upload. For others the row fails.
                        If CDbl(PanelType) = 3 Then
                            CreateUploadPackage(SerialNumber, Package, CLng(Location), CInt(Bank))
                            Call SendPackage(ComPort, DLLResponse, Package)
                        End If

                End Select
            End If

            ' -1 and the MemoryViewer response both count as success. Action 54 is always
            ' marked successful even though no branch handles it.
            If DLLResponse = -1 Or DLLResponse = MemoryViewer Or ActionID = 54 Then
                Call UpdateServerPackageStatus(ID, PackageStatus.Successful)
            Else
                ' Failed card (49) and group (39) rows go back to the queue as new, so they
                ' are retried on a later call. The exception is when noSerial has been set.
                If ActionID = 49 Or ActionID = 39 Then
                    If noSerial Then
                        Call UpdateServerPackageStatus(ID, PackageStatus.Failed)
                    Else
                        Call UpdateServerPackageStatus(ID, PackageStatus.NewPackage)
                    End If
                Else
                    Call UpdateServerPackageStatus(ID, PackageStatus.Failed)
                End If
                ' Failures are logged with the serial number and the package type for this
                ' action and address.
                WriteSystemLog(SiteID, SystemTransactionType.Error, CStr("Error Processing Package: " & Environment.NewLine & "Serial Number: " & SerialNumber & Environment.NewLine & "Action: " & GetPackageType(ActionID, Location)))
            End If

            ' Every row except action 86 ends with LockUnit. This also happens after failures,
            ' so the panel is not left unlocked between rows.
            If Not PanelID.Equals(Guid.Empty) And Not ActionID = 86 Then
                Call LockUnit(SerialNumber, DLLResponse)
            End If
        Next

        Exit Sub

L18:
        ErrorNumber = Err.Number
        ErrorDescription = Err.Description
        ' For SQL error 26 or any network error, the row is not touched because the database
        ' cannot be reached. The 60-second sleep slows the caller's retry loop.
        If ErrorDescription.Contains("error: 26") OrElse ErrorDescription.Contains("network") Then
            EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
            Thread.Sleep(60000)
        Else
            ' ID still holds the last row read. An error before the first row leaves it empty,
            ' and then nothing is marked.
            If Not ID.Equals(Guid.Empty) Then
                Call UpdateServerPackageStatus(ID, PackageStatus.Failed)
            End If
        End If
    End Sub

End Class
