Imports Valvivio.DAL
Imports Valvivio.Enums

''' <summary>
''' The panel packages that the other Comms files call. A package is a server package row: the
''' panel, the requested action, the bytes and the panel memory they go to. The memory map is the
''' one the comms services and disaster recovery use (door names at &amp;HA00, door alarm outputs
''' at &amp;H470, input outputs at &amp;H480, reader settings at &amp;H3A1, first-person-in ranges at
''' &amp;H500 bank 2, anti-passback at &amp;H190/&amp;H16E/&amp;H90B, IOCB timers and rules at &amp;H1B00,
''' &amp;H2450 and &amp;H2100, global I/O at &amp;H2B00). Packages the comms service builds itself from the
''' database (credentials, group access levels, time zones, holidays, status and diagnostics) are
''' queued as requests with no bytes. Each Create...Package queues its rows at once; the ...Row(s)
''' functions only build them, for a caller's transaction.
''' </summary>
Partial Public Class Comms

#Region " Queueing "

    ''' <summary>
    ''' Saves the rows in one transaction and returns the ID of the first; Guid.Empty when there is
    ''' none or the database cannot be reached.
    ''' </summary>
    Private Shared Function QueueRows(ByVal rows As IEnumerable(Of DataRow)) As Guid
        Dim list = rows.Where(Function(r) r IsNot Nothing).ToList
        If list.Count = 0 OrElse Not DatabaseState.CanConnect Then Return Guid.Empty
        Using connection = GetNewConnection()
            If Not OpenConnection(connection) Then Return Guid.Empty
            Using transaction = connection.BeginTransaction
                For Each row In list
                    ServerPackage.Add(row)
                    ServerPackage.Save(row, transaction)
                Next
                transaction.Commit()
            End Using
        End Using
        For Each row In list
            ServerPackage.AcceptChanges(row)
        Next
        Return CType(list(0)("ID"), Guid)
    End Function

    Private Shared Function QueueRows(ByVal ParamArray rows As DataRow()) As Guid
        Return QueueRows(CType(rows, IEnumerable(Of DataRow)))
    End Function

    Private Shared Function SiteID(ByVal p As Panel) As Guid
        Return If(p.Parent Is Nothing, Guid.Empty, CType(p.Parent, Site).ID)
    End Function

    ''' <summary>A request the comms service carries out itself, with no bytes.</summary>
    Private Shared Function RequestRow(ByVal p As Panel, ByVal action As PackageType, Optional ByVal deviceID As Guid = Nothing) As DataRow
        Return ServerPackage.NewPackageRow(SiteID(p), p.ID, 0, deviceID, String.Empty, action, Nothing, 0, 0, Nothing, PackagePriority.Normal)
    End Function

    ''' <summary>Bytes written to the panel's memory at a location.</summary>
    Private Shared Function MemoryRow(ByVal p As Panel, ByVal data As String, ByVal action As PackageType, ByVal location As Integer, Optional ByVal bank As Integer = 0, Optional ByVal deviceID As Guid = Nothing) As DataRow
        Return ServerPackage.NewPackageRow(SiteID(p), p.ID, 0, deviceID, data, action, CStr(location), bank, data.Length, Nothing, PackagePriority.Normal)
    End Function

    Private Shared Function IsSolus(ByVal p As Panel) As Boolean
        Return p.PanelType = PanelType.KC2A OrElse p.PanelType = PanelType.KC4A OrElse p.PanelType = PanelType.KC8A
    End Function

    ''' <summary>
    ''' The byte a panel stores for a time zone: 255 for all day, 0 for none (or an unknown one),
    ''' else the number of the zone in the panel's site.
    ''' </summary>
    Friend Shared Function TimeZoneByte(ByVal p As Panel, ByVal tz As TimeZone) As Char
        If tz Is Nothing OrElse tz = TimeZone.NotApplicable Then Return ChrW(0)
        If tz = TimeZone.AllDay Then Return ChrW(255)
        Dim site = TryCast(p.Parent, Site)
        Dim setting = If(site Is Nothing, Nothing, site.TimeZones.FirstOrDefault(Function(t) t.TimeZone IsNot Nothing AndAlso t.TimeZone.ID = tz.ID))
        Return ChrW(If(setting Is Nothing, 0, setting.Number))
    End Function

    ''' <summary>One byte for each device, at the position of its number (1 to length).</summary>
    Private Shared Function DeviceMap(ByVal length As Integer, ByVal devices As IEnumerable(Of Device), ByVal value As Func(Of Device, Char)) As String
        Dim data As New String(ChrW(0), length)
        For Each d In devices
            If d.Number >= 1 AndAlso d.Number <= length Then Mid(data, d.Number, 1) = value(d)
        Next
        Return data
    End Function

    Private Shared Function OutputByte(ByVal output As AuxiliaryOutput) As Char
        Return ChrW(If(output Is Nothing, 0, output.Number))
    End Function

    ''' <summary>
    ''' Puts the panel's identity (its MAC address) on a KC panel command.
    ''' </summary>
    Private Shared Sub FillOutPanelInfo(ByVal p As Panel, ByVal command As SolusCommunicationLibrary.Commands.Command)
        command.DeviceMacAddress = p.SerialNumber
    End Sub

#End Region

#Region " Doors "

    Public Shared Function CreateDoorPackage(ByVal p As Panel) As Guid
        Return QueueRows(CreateDoorPackageRows(p))
    End Function

    ''' <summary>Locks (data "a") or unlocks (data character 129) a door: one byte at &amp;H300 + door.</summary>
    Public Shared Function CreateDoorLockUnlockPackage(ByVal d As Door, ByVal data As String, ByVal action As PackageType) As Guid
        Return QueueRows(MemoryRow(d.Parent, data, action, &H300 + d.Number, 0, d.ID))
    End Function

    Public Shared Function CreateDoorPulsePackage(ByVal d As Door) As Guid
        Return QueueRows(MemoryRow(d.Parent, ChrW(130), PackageType.DoorPulse, &H300 + d.Number, 0, d.ID))
    End Function

    ''' <summary>
    ''' Unlocks a door for some minutes: two bytes, low byte first, at 1776 + 2 x (door - 1).
    ''' </summary>
    Public Shared Function CreateDoorTimedUnlockPackage(ByVal d As Door, ByVal minutes As Integer) As Guid
        Return QueueRows(MemoryRow(d.Parent, ChrW(minutes And &HFF) & ChrW((minutes >> 8) And &HFF), PackageType.DoorUnlock, 1776 + 2 * (d.Number - 1), 0, d.ID))
    End Function

    ''' <summary>Returns a door to its time zone: its operation mode byte at &amp;H410 + door (modes 2 to 5 as 128, 2, 3, 4, as Comms writes them).</summary>
    Public Shared Function CreateDoorNormalPackage(ByVal d As Door) As Guid
        Return QueueRows(MemoryRow(d.Parent, ChrW(If(d.OperationMode <= DoorOperationMode.UnlocksDoorAndShuntsDoorContactNoRelock, {0, 1, 128, 2, 3, 4}(CInt(d.OperationMode)), CInt(d.OperationMode))), PackageType.DoorMode, &H410 + d.Number, 0, d.ID))
    End Function

    ''' <summary>Forced-entry outputs (8 bytes) then held-open outputs (8 bytes) at &amp;H470.</summary>
    Public Shared Function CreateDoorAlarmsPackage(ByVal a As ACU) As Guid
        If IsSolus(a) Then Return Guid.Empty
        Dim doors = a.Doors.Cast(Of Device)()
        Dim data = DeviceMap(8, doors, Function(d) OutputByte(CType(d, Door).ForcedEntryOutput)) & DeviceMap(8, doors, Function(d) OutputByte(CType(d, Door).DoorHeldOpenOutput))
        Return QueueRows(MemoryRow(a, data, PackageType.DoorAlarms, &H470))
    End Function

    ''' <summary>Each door's first-person-in group range at &amp;H500, bank 2: begin at byte door, end at byte door + 8.</summary>
    Public Shared Function CreateFPIGroupRangePackage(ByVal a As ACU) As Guid
        If IsSolus(a) Then Return Guid.Empty
        Dim data As New String(ChrW(0), 16)
        For Each d As Door In a.Doors
            If d.Number < 1 OrElse d.Number > 8 OrElse d.FPIGroupRange Is Nothing Then Continue For
            Dim range = d.FPIGroupRange
            If range.BeginningGroup IsNot Nothing AndAlso range.EndingGroup IsNot Nothing Then
                Mid(data, d.Number, 1) = ChrW(range.BeginningGroup.Number)
                Mid(data, d.Number + 8, 1) = ChrW(range.EndingGroup.Number)
            End If
        Next
        Return QueueRows(MemoryRow(a, data, PackageType.FPIGroupRange, &H500, 2))
    End Function

    Public Shared Function CreateAssignTZToDoorsPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateAssignTZToDoorsPackageRow(a))
    End Function

    ''' <summary>The time zone byte of each door, with the door settings' action.</summary>
    Public Shared Function CreateAssignTZToDoorsPackageRow(ByVal a As ACU) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        If IsSolus(a) Then Return rows
        rows.Add(ServerPackage.NewPackageRow(SiteID(a), a.ID, 0, Nothing, DeviceMap(8, a.Doors.Cast(Of Device)(), Function(d) TimeZoneByte(a, CType(d, Door).AssignedTimeZone)), PackageType.AssignTZToDoor, Nothing, 0, 8, Nothing, PackagePriority.Normal))
        Return rows
    End Function

    ''' <summary>Locks or unlocks every door of the ACU.</summary>
    Public Shared Function CreateDoorArmedStatusAllPackage(ByVal a As ACU, ByVal unlockAll As Boolean) As Guid
        Return QueueRows(RequestRow(a, If(unlockAll, PackageType.DoorUnlockAll, PackageType.DoorLockAll)))
    End Function

#End Region

#Region " Readers "

    ''' <summary>
    ''' Reader settings at &amp;H3A1: one byte each, door number + 64 when the direction flag is set
    ''' (Direction 0) + 128 for anti-passback; and the request-to-exit bits at &amp;H9F1.
    ''' </summary>
    Public Shared Function CreateReaderPackage(ByVal a As ACU) As Guid
        If IsSolus(a) Then Return Guid.Empty
        Dim readers = a.Readers.Cast(Of Device)()
        Dim settings = DeviceMap(8, readers, Function(d)
                                                 Dim r = CType(d, Reader)
                                                 Dim value = If(r.AssignedDoor Is Nothing, 0, r.AssignedDoor.Number)
                                                 If CInt(r.Direction) = 0 Then value += 64
                                                 If r.AntiPassback Then value += 128
                                                 Return ChrW(value)
                                             End Function)
        Dim rte = 0
        For Each r As Reader In a.Readers
            If r.RTE AndAlso r.Number >= 1 AndAlso r.Number <= 8 Then rte = rte Or (1 << (r.Number - 1))
        Next
        Return QueueRows(MemoryRow(a, settings, PackageType.ReaderSettings, &H3A1), MemoryRow(a, ChrW(rte), PackageType.RTE, &H9F1))
    End Function

    Public Shared Function CreateAssignTZToReadersPackage(ByVal p As Panel) As Guid
        Return QueueRows(CreateAssignTZToReadersPackageRows(p))
    End Function

    Public Shared Function CreateAssignTZToReadersPackageRows(ByVal p As Panel) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        If IsSolus(p) Then Return rows
        Dim readers As IEnumerable(Of Device) = If(TypeOf p Is ACU, CType(p, ACU).Readers.Cast(Of Device)(), If(TypeOf p Is ECU, CType(p, ECU).Readers.Cast(Of Device)(), Enumerable.Empty(Of Device)()))
        rows.Add(ServerPackage.NewPackageRow(SiteID(p), p.ID, 0, Nothing, DeviceMap(8, readers, Function(d) TimeZoneByte(p, CType(d, Reader).AssignedTimeZone)), PackageType.AssignTZToReader, Nothing, 0, 8, Nothing, PackagePriority.Normal))
        Return rows
    End Function

    ''' <summary>Changes a reader's mode: its number and the mode.</summary>
    Public Shared Function CreateChangeReaderMode(ByVal r As Reader, ByVal mode As Integer) As Guid
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(CType(r.Parent, Panel)), CType(r.Parent, Panel).ID, 0, r.ID, ChrW(r.Number) & ChrW(mode), PackageType.ChangeReaderMode, Nothing, 0, 2, Nothing, PackagePriority.Normal))
    End Function

    Public Shared Function CreateReaderDiagPackage(ByVal p As Panel, ByVal enable As Boolean) As Guid
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(p), p.ID, 0, Nothing, ChrW(If(enable, 1, 0)), PackageType.ReaderDiag, Nothing, 0, 1, Nothing, PackagePriority.Normal))
    End Function

#End Region

#Region " Anti-passback "

    Public Shared Function CreateAntiPassbackPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateAntiPassbackPackageRows(a))
    End Function

    ''' <summary>
    ''' The anti-passback mode (2 bytes at &amp;H190; Hard 0, mode 1 32, Soft 128, Timed 64), timer (1 byte at &amp;H16E) and executive group
    ''' range (2 bytes at &amp;H90B).
    ''' </summary>
    Public Shared Function CreateAntiPassbackPackageRows(ByVal a As ACU) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        Dim apb = a.AntiPassbackSettings
        If apb Is Nothing OrElse IsSolus(a) Then Return rows
        rows.Add(MemoryRow(a, ChrW(If(apb.Mode <= AntiPassbackMode.Timed, {0, 32, 128, 64}(CInt(apb.Mode)), CInt(apb.Mode))) & ChrW(0), PackageType.AntiPassback, &H190))
        rows.Add(MemoryRow(a, ChrW(If(apb.TimedMinutes, 0)), PackageType.AntiPassback, &H16E))
        Dim groups = apb.ExecutiveGroups
        Dim first = If(groups Is Nothing OrElse groups.BeginningGroup Is Nothing, 0, groups.BeginningGroup.Number)
        Dim last = If(groups Is Nothing OrElse groups.EndingGroup Is Nothing, 0, groups.EndingGroup.Number)
        rows.Add(MemoryRow(a, ChrW(first) & ChrW(last), PackageType.AntiPassback, &H90B))
        Return rows
    End Function

    Public Shared Function CreateResetAntiPassbackTimePackage(ByVal p As Panel) As Guid
        Return QueueRows(RequestRow(p, PackageType.ResetAntiPassback))
    End Function

#End Region

#Region " Inputs, outputs and IOCBs "

    Public Shared Function CreateAuxInputPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateAuxInputPackageRow(a))
    End Function

    ''' <summary>Input names (15 bytes each at &amp;HA78) and each input's output (1 byte each at &amp;H480).</summary>
    Public Shared Function CreateAuxInputPackageRow(ByVal p As Panel) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        Dim a = TryCast(p, ACU)
        If a Is Nothing OrElse a.Inputs Is Nothing OrElse IsSolus(p) Then Return rows
        Dim names As String = String.Empty
        For Each i As Input In a.Inputs.OrderBy(Function(x) x.Number)
            names &= Padblank(15, i.Name.TrimStart("*"c) & vbCr)
        Next
        If names.Length > 0 Then rows.Add(MemoryRow(a, names, PackageType.InputNames, &HA78))
        rows.Add(MemoryRow(a, DeviceMap(16, a.Inputs.Cast(Of Device)(), Function(d) OutputByte(CType(d, Input).AssignedOutput)), PackageType.InputsAssignedOutputs, &H480))
        Return rows
    End Function

    Public Shared Function CreateAssignTZToInputsPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateAssignTZToInputsPackageRows(a))
    End Function

    Public Shared Function CreateAssignTZToInputsPackageRows(ByVal a As ACU) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        If a.Inputs Is Nothing OrElse IsSolus(a) Then Return rows
        rows.Add(ServerPackage.NewPackageRow(SiteID(a), a.ID, 0, Nothing, DeviceMap(16, a.Inputs.Cast(Of Device)(), Function(d) TimeZoneByte(a, CType(d, Input).AssignedTimeZone)), PackageType.AssignTZToInput, Nothing, 0, 16, Nothing, PackagePriority.Normal))
        Return rows
    End Function

    Public Shared Function CreateAuxOutputPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateAuxOutputPackageRow(a))
    End Function

    ''' <summary>Output names, 15 bytes each at &amp;HB78.</summary>
    Public Shared Function CreateAuxOutputPackageRow(ByVal p As Panel) As DataRow
        Dim a = TryCast(p, ACU)
        If a Is Nothing OrElse a.AuxiliaryOutputs Is Nothing OrElse IsSolus(p) Then Return Nothing
        Dim names As String = String.Empty
        For Each o As AuxiliaryOutput In a.AuxiliaryOutputs.OrderBy(Function(x) x.Number)
            names &= Padblank(15, o.Name.TrimStart("*"c) & vbCr)
        Next
        Return If(names.Length = 0, Nothing, MemoryRow(a, names, PackageType.AuxOutputName, &HB78))
    End Function

    Public Shared Function CreateAssignTZToOutputsPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateAssignTZToOutputsPackageRow(a))
    End Function

    Public Shared Function CreateAssignTZToOutputsPackageRow(ByVal a As ACU) As DataRow
        If a.AuxiliaryOutputs Is Nothing OrElse IsSolus(a) Then Return Nothing
        Return ServerPackage.NewPackageRow(SiteID(a), a.ID, 0, Nothing, DeviceMap(16, a.AuxiliaryOutputs.Cast(Of Device)(), Function(d) TimeZoneByte(a, CType(d, AuxiliaryOutput).AssignedTimeZone)), PackageType.AssignTZToAuxOutput, Nothing, 0, 16, Nothing, PackagePriority.Normal)
    End Function

    ''' <summary>Switches one output over, with the action matching its new state.</summary>
    Public Shared Function CreateAuxOutputFlipRelayPackage(ByVal o As AuxiliaryOutput) As Guid
        Dim a = CType(o.Parent, ACU)
        Dim turnOn = Convert.ToInt32(o.ArmedStatus) <> CInt(ArmedStatus.Armed)
        If turnOn Then
            CreateAuxiliaryOutputFlipOnRelayPackage(o.ID, o.Number, SiteID(a), a.ID)
        Else
            CreateAuxiliaryOutputFlipOffRelayPackage(o.ID, o.Number, SiteID(a), a.ID)
        End If
        Return o.ID
    End Function

    ''' <summary>Shunts (or restores) an input: its number and whether it is shunted.</summary>
    Public Shared Function CreateInputShuntPackage(ByVal i As Input) As Guid
        Dim a = CType(i.Parent, Panel)
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(a), a.ID, 0, i.ID, ChrW(i.Number) & ChrW(If(Convert.ToInt32(i.ArmedStatus) = CInt(ArmedStatus.Armed), 0, 1)), PackageType.InputToggle, Nothing, 0, 2, Nothing, PackagePriority.Normal))
    End Function

    Public Shared Function CreateInputArmedStatusAllPackage(ByVal a As ACU, ByVal normal As Boolean) As Guid
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(a), a.ID, 0, Nothing, ChrW(If(normal, 0, 1)), PackageType.InputToggle, Nothing, 0, 1, Nothing, PackagePriority.Normal))
    End Function

    Public Shared Function CreateInputAccessDeniedPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateInputAccessDeniedPackageRows(a))
    End Function

    ''' <summary>The input-access-denied switch, one byte at &amp;H9A0.</summary>
    Public Shared Function CreateInputAccessDeniedPackageRows(ByVal a As ACU) As DataRow
        If IsSolus(a) Then Return Nothing
        Return MemoryRow(a, ChrW(If(a.InputAccessDenied, 1, 0)), PackageType.InputAccessDenied, &H9A0)
    End Function

    Public Shared Function CreateIOCBTimerPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateIOCBTimerPackageRow(a))
    End Function

    ''' <summary>The IOCB timers, 128 bytes at &amp;H1B00: one byte per IOCB, outputs n at byte n, inputs at byte 64 + n.</summary>
    Public Shared Function CreateIOCBTimerPackageRow(ByVal a As ACU) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        If a.IOCBOutputs Is Nothing OrElse a.IOCBInputs Is Nothing OrElse IsSolus(a) Then Return rows
        Dim data As New String(ChrW(0), 128)
        For Each i As IOCB In a.IOCBOutputs.Cast(Of IOCB).Concat(a.IOCBInputs.Cast(Of IOCB))
            If i.Number < 1 OrElse i.Number > 64 Then Continue For
            Mid(data, If(i.Type = IOCBType.Input, 64, 0) + i.Number, 1) = ChrW(i.Timer And &HFF)
        Next
        rows.Add(MemoryRow(a, data, PackageType.IOCBTimer, &H1B00))
        Return rows
    End Function

    Public Shared Function CreateAssignTZToIOCBPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateAssignTZToIOCBPackageRows(a))
    End Function

    Public Shared Function CreateAssignTZToIOCBPackageRows(ByVal a As ACU) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        If a.IOCBInputs Is Nothing OrElse a.IOCBOutputs Is Nothing OrElse IsSolus(a) Then Return rows
        For Each list In {a.IOCBInputs, a.IOCBOutputs}
            Dim action = If(list Is a.IOCBInputs, PackageType.AssignTZToIOCBInput, PackageType.AssignTZToIOCBOutput)
            Dim devices = list.Cast(Of Device)()
            rows.Add(ServerPackage.NewPackageRow(SiteID(a), a.ID, 0, Nothing, DeviceMap(64, devices, Function(d) TimeZoneByte(a, CType(d, IOCB).AssignedTimeZone)), action, Nothing, 0, 64, Nothing, PackagePriority.Normal))
        Next
        Return rows
    End Function

    Public Shared Function CreateIOCBRulePackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateIOCBRulePackageRows(a))
    End Function

    ''' <summary>
    ''' The IOCB rules: output and secondary input (128 bytes at &amp;H2450) and mode and operator
    ''' (128 bytes at &amp;H2100): for primary input n, the output and mode at byte n, the secondary input
    ''' and the operator less one at byte 64 + n. Modes 8, 9 and 10 are stored as 129, 130 and 131, 11 as 8.
    ''' </summary>
    Public Shared Function CreateIOCBRulePackageRows(ByVal a As ACU) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        If a.IOCBRules Is Nothing OrElse IsSolus(a) Then Return rows
        Dim outputs As New String(ChrW(0), 128)
        Dim modes As New String(ChrW(0), 128)
        For Each rule As IOCBRule In a.IOCBRules
            If rule.PrimaryInput Is Nothing Then Continue For
            Dim n = rule.PrimaryInput.Number
            If n < 1 OrElse n > 64 Then Continue For
            Mid(outputs, n, 1) = ChrW(If(rule.Output Is Nothing, 0, rule.Output.Number))
            Mid(outputs, 64 + n, 1) = ChrW(If(rule.SecondaryInput Is Nothing, 0, rule.SecondaryInput.Number))
            Dim m = CInt(rule.Mode)
            Mid(modes, n, 1) = ChrW(If(m >= 8 AndAlso m <= 10, m + 121, If(m = 11, 8, m)))
            Mid(modes, 64 + n, 1) = ChrW(Math.Max(0, CInt(rule.InputOperator) - 1))
        Next
        rows.Add(MemoryRow(a, outputs, PackageType.IOCBRule, &H2450))
        rows.Add(MemoryRow(a, modes, PackageType.IOCBRule, &H2100))
        Return rows
    End Function

#End Region

#Region " I/O rules "

    Public Shared Function CreateIORulePackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateIORulePackageRows(a))
    End Function

    ''' <summary>
    ''' The global I/O rules, 80 bytes at &amp;H2B00: 16 records of 5 bytes, the input (door n as n, input
    ''' n as n + 8, IOCB input n as n + 24), the output (IOCB output n as n + 8, auxiliary output n as
    ''' n - 8), then the output panel's serial number: its fifth-last character and the last four as
    ''' two hex bytes.
    ''' </summary>
    Public Shared Function CreateIORulePackageRows(ByVal a As ACU) As DataRow
        If a.IORules Is Nothing OrElse IsSolus(a) Then Return Nothing
        Dim data As New String(ChrW(0), 80)
        Dim position = 1
        For Each rule As IORule In a.IORules
            If position > 76 Then Exit For
            Dim i = rule.Input, o = rule.Output, sn = Right(If(rule.OutputPanel, a).SerialNumber, 5)
            Mid(data, position, 5) = ChrW(If(i Is Nothing, 0, i.Number + If(TypeOf i Is IOCB, 24, If(TypeOf i Is Input, 8, 0)))) & ChrW(If(o Is Nothing, 0, o.Number + If(TypeOf o Is IOCB, 8, -8))) &
                Left(sn, 1) & ChrW(CInt(HexToDecimal(Mid(sn, 2, 2)))) & ChrW(CInt(HexToDecimal(Mid(sn, 4, 2))))
            position += 5
        Next
        Return MemoryRow(a, data, PackageType.IORule, &H2B00)
    End Function

    Public Shared Function CreateIORuleDoorSettingsPackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateIORuleDoorSettingsPackageRows(a))
    End Function

    ''' <summary>The global door alarm settings of the I/O rules: alarm tripped and held open.</summary>
    Public Shared Function CreateIORuleDoorSettingsPackageRows(ByVal a As ACU) As DataRow
        If IsSolus(a) Then Return Nothing
        Return ServerPackage.NewPackageRow(SiteID(a), a.ID, 0, Nothing, ChrW(If(a.GlobalIODoorAlarmTripped, 1, 0)) & ChrW(If(a.GlobalIODoorHeldOpen, 1, 0)), PackageType.IORule, Nothing, 0, 2, Nothing, PackagePriority.Normal)
    End Function

#End Region

#Region " Schedules, holidays and credentials "

    Public Shared Function CreateTimeZonePanelPackage(ByVal p As Panel) As Guid
        Return QueueRows(RequestRow(p, PackageType.TimeZoneAll))
    End Function

    ''' <summary>A time zone request for each enabled panel of the site.</summary>
    Public Shared Function CreateTimeZonePackageRows(ByVal site As Site) As List(Of DataRow)
        Return SitePanels(site).Select(Function(p) RequestRow(p, If(TypeOf p Is ECU, PackageType.ETimeZoneAll, PackageType.TimeZoneAll))).ToList
    End Function

    Public Shared Function CreateTimeZonePackageAllRows(ByVal site As Site) As List(Of DataRow)
        Return CreateTimeZonePackageRows(site)
    End Function

    Public Shared Function CreateHolidayPackage(ByVal p As Panel) As Guid
        Return QueueRows(RequestRow(p, PackageType.Holiday))
    End Function

    Public Shared Function CreateHolidayPackageRows(ByVal site As Site) As List(Of DataRow)
        Return SitePanels(site).Select(Function(p) RequestRow(p, PackageType.Holiday)).ToList
    End Function

    Private Shared Function SitePanels(ByVal site As Site) As IEnumerable(Of Panel)
        Return site.Panels.Where(Function(p) (TypeOf p Is ACU OrElse TypeOf p Is ECU) AndAlso Not Object.Equals(p.Status, PanelStatus.Disabled) AndAlso p.PanelType <> PanelType.Jalvaro).ToList
    End Function

    Public Shared Function CreatePeopleAllPanelPackage(ByVal p As Panel) As Guid
        Return QueueRows(RequestRow(p, PackageType.AllCredentials))
    End Function

    Public Shared Function CreateGroupAccessLevelPanelPackage(ByVal p As Panel) As Guid
        Return QueueRows(CreateGroupAccessLevelPackageRow(p))
    End Function

    Public Shared Function CreateGroupAccessLevelPackageRow(ByVal p As Panel) As DataRow
        Return RequestRow(p, PackageType.GroupAccessLevels)
    End Function

#End Region

#Region " Elevators "

    Public Shared Function CreateAssignTZFloorPackage(ByVal e As ECU) As Guid
        Return QueueRows(CType(CreateAssignTZFloorPackageRowsOnNewECU(e), List(Of DataRow)))
    End Function

    ''' <summary>The floor time zone packages of every elevator panel of the bank.</summary>
    Public Shared Function CreateAssignTZFloorPackageRows(ByVal b As Bank) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        For Each e As ECU In b.ECUs
            If e.PanelType <> PanelType.Jalvaro Then rows.AddRange(CType(CreateAssignTZFloorPackageRowsOnNewECU(e), List(Of DataRow)))
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Unlocks a floor for some minutes: two bytes, low byte first, at 1536 + 2 x (floor - 1).
    ''' </summary>
    Public Shared Function CreateFloorTimedUnlockPackage(ByVal f As Floor, ByVal e As ECU, ByVal minutes As Integer) As Guid
        Return QueueRows(MemoryRow(e, ChrW(minutes And &HFF) & ChrW((minutes >> 8) And &HFF), PackageType.DoorUnlock, 1536 + 2 * (f.Number - 1), 0, f.ID))
    End Function

    ''' <summary>Secures or frees one floor: the floor number with SecureFloor or UnsecureFloor.</summary>
    Public Shared Function CreateFloorSecurePackage(ByVal f As Floor, ByVal e As ECU, ByVal action As PackageType) As Guid
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(e), e.ID, 0, f.ID, ChrW(f.Number), action, Nothing, 0, 1, Nothing, PackagePriority.Normal))
    End Function

    Public Shared Function CreateSecureAllFloorsPackage(ByVal e As ECU, ByVal secure As Boolean) As Guid
        Dim floors As String = String.Concat(e.Bank.Floors.Select(Function(f) ChrW(f.Number)))
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(e), e.ID, 0, Nothing, floors, If(secure, PackageType.SecureFloor, PackageType.UnsecureFloor), Nothing, 0, floors.Length, Nothing, PackagePriority.Normal))
    End Function

#End Region

#Region " Panel "

    ''' <summary>Sets the panel clock; the comms service supplies the time when it sends it.</summary>
    Public Shared Function CreateSyncClock(ByVal p As Panel) As Guid
        Return QueueRows(CreateSyncClockrow(p))
    End Function

    Public Shared Function CreateSyncClockrow(ByVal p As Panel) As DataRow
        Return ServerPackage.NewPackageRow(SiteID(p), p.ID, 0, Nothing, String.Empty, PackageType.PanelClockSync, "32865", 0, 0, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Function CreateRNIPChangePackage(ByVal p As Panel) As Guid
        Return QueueRows(CreateRNIPChangePackageRows(p))
    End Function

    ''' <summary>The reverse network address the panel calls, for panels that call in.</summary>
    Public Shared Function CreateRNIPChangePackageRows(ByVal p As Panel) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        If p.Communication Is Nothing OrElse p.Communication.CommsLocation Is Nothing Then Return rows
        rows.Add(RequestRow(p, PackageType.RNIPChange, p.Communication.CommsLocation.ID))
        Return rows
    End Function

    Public Shared Function CreateFirmwareVersionPackage(ByVal p As Panel) As Guid
        Return QueueRows(RequestRow(p, PackageType.FirmwareVersion))
    End Function

    Public Shared Function CreateMemoryViewerPackage(ByVal p As Panel, ByVal bank As Integer, ByVal location As Integer) As Guid
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(p), p.ID, 0, Nothing, String.Empty, PackageType.MemoryViewer, CStr(location), bank, 64, Nothing, PackagePriority.Normal))
    End Function

    Public Shared Function CreateDisasterRecoveryPackage(ByVal p As Panel, ByVal options As Byte) As Guid
        Return QueueRows(ServerPackage.NewPackageRow(SiteID(p), p.ID, 0, Nothing, CStr(options), PackageType.DisasterRecovery, Nothing, 0, 0, Nothing, PackagePriority.Normal))
    End Function

    Public Shared Function CreateResetTransactionPointerPackage(ByVal p As Panel) As Guid
        Return QueueRows(RequestRow(p, PackageType.ResetTransactionPointers))
    End Function

    ''' <summary>Clears the panel's stored transactions by resetting its transaction pointers.</summary>
    Public Shared Function CreateDeleteTransactionsFromPanelPackage(ByVal p As Panel) As Guid
        Return CreateResetTransactionPointerPackage(p)
    End Function

    Public Shared Function CreateLockDownStatusPackage(ByVal p As Panel) As Guid
        Return QueueRows(RequestRow(p, PackageType.LockdownStatus))
    End Function

    ''' <summary>Removes the panel's packages that are still waiting to be sent.</summary>
    Public Shared Sub DeleteServerPackages(ByVal p As Panel)
        If Not DatabaseState.CanConnect Then Return
        Using connection = GetNewConnection()
            If Not OpenConnection(connection) Then Return
            Using command = GetNewCommand("DELETE FROM ServerPackage WHERE Panel_ID = @Panel_ID AND [Status] = @Status", connection)
                command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, p.ID))
                command.Parameters.Add(CreateParameterWithValue("@Status", DbDataType.Int, 4, CInt(PackageStatus.NewPackage)))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region " KC panels "

    ''' <summary>A KC panel command with its device number and name, queued under its command type.</summary>
    Private Shared Function SolusRow(ByVal p As Panel, ByVal commandType As PackageType, ByVal deviceID As Guid, ByVal number As Integer, ByVal name As String, ByVal tz As TimeZone) As DataRow
        Dim bytes As New List(Of Byte)
        bytes.AddRange(BitConverter.GetBytes(CUShort(commandType)))
        bytes.Add(CByte(number And &HFF))
        Dim nameBytes = System.Text.Encoding.ASCII.GetBytes(If(name, String.Empty))
        bytes.Add(CByte(Math.Min(nameBytes.Length, 255)))
        bytes.AddRange(nameBytes.Take(255))
        bytes.Add(CByte(AscW(TimeZoneByte(p, tz))))
        Dim data = BitConverter.ToString(bytes.ToArray).Replace("-", "")
        Return ServerPackage.NewPackageRow(SiteID(p), p.ID, 1, deviceID, data, commandType, String.Empty, 0, bytes.Count, String.Empty, PackagePriority.Normal)
    End Function

    Public Shared Function CreateSolusDoorPackageRow(ByVal d As Door) As DataRow
        Return SolusRow(d.Parent, PackageType.SetDoorConfig, d.ID, d.Number, d.Name, d.AssignedTimeZone)
    End Function

    Public Shared Function CreateSolusInputPackageRow(ByVal i As Input) As DataRow
        Return SolusRow(CType(i.Parent, Panel), PackageType.SetInputConfig, i.ID, i.Number, i.Name, i.AssignedTimeZone)
    End Function

    Public Shared Function CreateSolusInputPackages(ByVal a As ACU) As Guid
        If a.Inputs Is Nothing Then Return Guid.Empty
        Return QueueRows(a.Inputs.Select(Function(i) CreateSolusInputPackageRow(i)).ToList)
    End Function

    Public Shared Function CreateSolusOutputPackageRow(ByVal o As AuxiliaryOutput) As DataRow
        Return SolusRow(CType(o.Parent, Panel), PackageType.SetOutputConfig, o.ID, o.Number, o.Name, o.AssignedTimeZone)
    End Function

    Public Shared Function CreateSolusOutputPackage(ByVal a As ACU) As Guid
        If a.AuxiliaryOutputs Is Nothing Then Return Guid.Empty
        Return QueueRows(a.AuxiliaryOutputs.Select(Function(o) CreateSolusOutputPackageRow(o)).ToList)
    End Function

    Public Shared Function CreateSolusIOCBInputPackageRow(ByVal i As IOCB) As DataRow
        Return SolusRow(CType(i.Parent, Panel), PackageType.SetIOCBInputConfig, i.ID, i.Number, i.Name, i.AssignedTimeZone)
    End Function

    Public Shared Function CreateSolusIOCBOutputPackageRow(ByVal i As IOCB) As DataRow
        Return SolusRow(CType(i.Parent, Panel), PackageType.SetIOCBOutputConfig, i.ID, i.Number, i.Name, i.AssignedTimeZone)
    End Function

    Public Shared Function CreateSolusIOCBPackages(ByVal a As ACU) As Guid
        If a.IOCBInputs Is Nothing OrElse a.IOCBOutputs Is Nothing Then Return Guid.Empty
        Return QueueRows(a.IOCBInputs.Select(Function(i) CreateSolusIOCBInputPackageRow(i)).Concat(a.IOCBOutputs.Select(Function(i) CreateSolusIOCBOutputPackageRow(i))).ToList)
    End Function

    ' One device's configuration package each (the hardware page's quick tests send them).
    Public Shared Function CreateSolusDoorPackage(ByVal d As Door) As Guid
        Return QueueRows(New List(Of DataRow) From {CreateSolusDoorPackageRow(d)})
    End Function

    Public Shared Function CreateSolusInputPackage(ByVal i As Input) As Guid
        Return QueueRows(New List(Of DataRow) From {CreateSolusInputPackageRow(i)})
    End Function

    Public Shared Function CreateSolusOutputPackage(ByVal o As AuxiliaryOutput) As Guid
        Return QueueRows(New List(Of DataRow) From {CreateSolusOutputPackageRow(o)})
    End Function

    Public Shared Function CreateSolusIOCBInputPackage(ByVal i As IOCB) As Guid
        Return QueueRows(New List(Of DataRow) From {CreateSolusIOCBInputPackageRow(i)})
    End Function

    Public Shared Function CreateSolusIOCBOutputPackage(ByVal i As IOCB) As Guid
        Return QueueRows(New List(Of DataRow) From {CreateSolusIOCBOutputPackageRow(i)})
    End Function

    Public Shared Function CreateSolusTimeZonePackage(ByVal a As ACU) As Guid
        Return QueueRows(CreateSolusTimeZonePackageRows(CType(a.Parent, Site), Nothing, True))
    End Function

    ''' <summary>
    ''' A schedule package for each KC panel of the site: for one time zone setting, or for all of
    ''' them when setting is Nothing.
    ''' </summary>
    Public Shared Function CreateSolusTimeZonePackageRows(ByVal site As Site, ByVal setting As TimeZoneSettingsBySite, ByVal includeDisabled As Boolean) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        Dim settings = If(setting Is Nothing, site.TimeZones.ToList, New List(Of TimeZoneSettingsBySite)({setting}))
        For Each p In site.Panels.Where(Function(x) IsSolus(x) AndAlso (includeDisabled OrElse Not Object.Equals(x.Status, PanelStatus.Disabled)))
            For Each s In settings
                rows.Add(SolusRow(p, PackageType.SetSchedule, If(s.TimeZone Is Nothing, Guid.Empty, s.TimeZone.ID), s.Number, If(s.TimeZone Is Nothing, String.Empty, s.TimeZone.Name), s.TimeZone))
            Next
        Next
        Return rows
    End Function

#End Region

End Class
