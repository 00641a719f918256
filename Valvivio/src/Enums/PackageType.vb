' Numbers each kind of command or report package exchanged with panels, and most members carry a
' LocalizedDescription key. The values fall into bands: small numbers for door, input, output,
' floor and timer work, the 200s for partition and user commands, the 300s for the mask and
' register-call members, the 400s for area and zone commands, and large hexadecimal codes for the
' last block. Many members in the lower bands take their number from their position, so moving or
' inserting a line can change values. Several members share one description key while keeping
' distinct numbers.
Namespace Enums
Public Enum PackageType
    ''' <summary>
    ''' Unknown is -1, outside the counted range, so the default value of a PackageType variable is
    ''' 0, which is DoorLock, not Unknown.
    ''' </summary>
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = -1
    ''' <summary>
    ''' Implicit numbering starts here: DoorLock is 0 and each unnumbered member is one more than
    ''' the line directly above it, so DoorStatus is 5, AuxOutputFloorStatus 6 and DeviceToggle 7.
    ''' </summary>
    <LocalizedDescription("DoorLock", GetType(My.Resources.EnumResource))> DoorLock
    <LocalizedDescription("DoorUnlock", GetType(My.Resources.EnumResource))> DoorUnlock
    <LocalizedDescription("DoorPulse", GetType(My.Resources.EnumResource))> DoorPulse
    <LocalizedDescription("DoorLockAll", GetType(My.Resources.EnumResource))> DoorLockAll
    <LocalizedDescription("DoorUnlockAll", GetType(My.Resources.EnumResource))> DoorUnlockAll
    <LocalizedDescription("DoorStatus", GetType(My.Resources.EnumResource))> DoorStatus
    AuxOutputFloorStatus
    DeviceToggle
    ''' <summary>
    ''' PanelClockSync jumps to 9, so 8 has no member, and PanelName follows at 10.
    ''' </summary>
    <LocalizedDescription("ClockSync", GetType(My.Resources.EnumResource))> PanelClockSync = 9
    <LocalizedDescription("PanelName", GetType(My.Resources.EnumResource))> PanelName
    ''' <summary>
    ''' Declaration order and numeric order part here: InputNames is 13 and DoorName is then set
    ''' back to 12. An unnumbered member counts from the line directly above, not from the highest
    ''' value so far, so a new unnumbered line after DoorName would become 13 and equal InputNames.
    ''' </summary>
    <LocalizedDescription("InputNames", GetType(My.Resources.EnumResource))> InputNames = 13
    <LocalizedDescription("DoorName", GetType(My.Resources.EnumResource))> DoorName = 12
    <LocalizedDescription("ReaderName", GetType(My.Resources.EnumResource))> ReaderName = 15
    <LocalizedDescription("DoorTimerUnlock", GetType(My.Resources.EnumResource))> DoorTimerUnlock = 19
    ''' <summary>
    ''' AuxOutputName (18) is declared after DoorTimerUnlock (19). Left implicit, DoorHeldOpen would
    ''' be 19 as well, so it is pinned to 20. DoorMode through ReaderSettings then count on as 21 to
    ''' 26.
    ''' </summary>
    <LocalizedDescription("AuxOutputName", GetType(My.Resources.EnumResource))> AuxOutputName = 18
    <LocalizedDescription("DoorHeldOpen", GetType(My.Resources.EnumResource))> DoorHeldOpen = 20
    <LocalizedDescription("DoorMode", GetType(My.Resources.EnumResource))> DoorMode
    <LocalizedDescription("Holiday", GetType(My.Resources.EnumResource))> Holiday
    <LocalizedDescription("InputsAssignedOutputs", GetType(My.Resources.EnumResource))> InputsAssignedOutputs
    AUXOUTPUTSUPINPUT
    <LocalizedDescription("DoorAlarms", GetType(My.Resources.EnumResource))> DoorAlarms
    ReaderSettings
    ''' <summary>
    ''' RNIPChange is 28, so 27 is unused. AuxOutputPowerFailure is 31, ChangeReaderMode is 33 and
    ''' Password follows implicitly as 34.
    ''' </summary>
    <LocalizedDescription("RNIPChange", GetType(My.Resources.EnumResource))> RNIPChange = 28
    AuxOutputPowerFailure = 31
    <LocalizedDescription("ChangeReaderMode", GetType(My.Resources.EnumResource))> ChangeReaderMode = 33
    <LocalizedDescription("Password", GetType(My.Resources.EnumResource))> Password
    <LocalizedDescription("InputStatus", GetType(My.Resources.EnumResource))> InputStatus = 36
    <LocalizedDescription("TimeZoneStatus", GetType(My.Resources.EnumResource))> TimeZoneStatus = 38
    <LocalizedDescription("GroupAccessLevels", GetType(My.Resources.EnumResource))> GroupAccessLevels = 39
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> TimeZone = 40
    <LocalizedDescription("AssignTZToInput", GetType(My.Resources.EnumResource))> AssignTZToInput = 41
    <LocalizedDescription("AssignTZToAuxOutput", GetType(My.Resources.EnumResource))> AssignTZToAuxOutput = 42
    <LocalizedDescription("AssignTZToDoor", GetType(My.Resources.EnumResource))> AssignTZToDoor = 43
    <LocalizedDescription("AssignTZToReader", GetType(My.Resources.EnumResource))> AssignTZToReader = 45
    ''' <summary>
    ''' ETimeZone (46) carries the same TimeZone key as TimeZone (40), TimeZoneAll, ETimeZoneAll and
    ''' SetSchedule, so the key alone does not tell them apart.
    ''' </summary>
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> ETimeZone = 46
    <LocalizedDescription("AssignTZToFloor", GetType(My.Resources.EnumResource))> AssignTZToFloor = 47
    <LocalizedDescription("AllCredentials", GetType(My.Resources.EnumResource))> AllCredentials = 48
    UploadCardChange
    <LocalizedDescription("ResetAntiPassback", GetType(My.Resources.EnumResource))> ResetAntiPassback = 55
    ''' <summary>
    ''' TimeZoneAll and ETimeZoneAll count on from ResetAntiPassback (55) as 56 and 57.
    ''' HandicapDoorTimeUnlock is pinned to 58, which is the next number anyway.
    ''' </summary>
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> TimeZoneAll
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> ETimeZoneAll
    <LocalizedDescription("HandicapDoorTimeUnlock", GetType(My.Resources.EnumResource))> HandicapDoorTimeUnlock = 58
    <LocalizedDescription("HandicapDoorHeldOpenTimer", GetType(My.Resources.EnumResource))> HandicapDoorHeldOpenTimer
    ''' <summary>
    ''' ReaderModeStatus is 61. DisasterRecovery, ResetTransactionPointers and ReaderDiag follow as
    ''' 62, 63 and 64.
    ''' </summary>
    <LocalizedDescription("ReaderModeStatus", GetType(My.Resources.EnumResource))> ReaderModeStatus = 61
    <LocalizedDescription("DisasterRecovery", GetType(My.Resources.EnumResource))> DisasterRecovery
    <LocalizedDescription("ResetTransactionPointers", GetType(My.Resources.EnumResource))> ResetTransactionPointers
    <LocalizedDescription("ReaderDiag", GetType(My.Resources.EnumResource))> ReaderDiag
    ''' <summary>
    ''' IOCBOutputStatus and IOCBInputStatus are 68 and 69. LockdownStatus (71) and IOCBPulse (73)
    ''' are pinned, so 70 and 72 stay empty.
    ''' </summary>
    <LocalizedDescription("IOCBOutputStatus", GetType(My.Resources.EnumResource))> IOCBOutputStatus = 68
    <LocalizedDescription("IOCBInputStatus", GetType(My.Resources.EnumResource))> IOCBInputStatus
    <LocalizedDescription("LockdownStatus", GetType(My.Resources.EnumResource))> LockdownStatus = 71
    <LocalizedDescription("IOCBPulse", GetType(My.Resources.EnumResource))> IOCBPulse = 73
    ''' <summary>
    ''' SecureFloor restarts at 84, and the unnumbered run below it ends with InputAccessDenied at
    ''' 93. Inserting a line inside this run shifts every value after it.
    ''' </summary>
    <LocalizedDescription("SecureFloor", GetType(My.Resources.EnumResource))> SecureFloor = 84
    <LocalizedDescription("UnsecureFloor", GetType(My.Resources.EnumResource))> UnsecureFloor
    <LocalizedDescription("CardCount", GetType(My.Resources.EnumResource))> CardCount
    <LocalizedDescription("WatchDog", GetType(My.Resources.EnumResource))> WatchDog
    <LocalizedDescription("RetrieveJumpers", GetType(My.Resources.EnumResource))> RetrieveJumpers
    <LocalizedDescription("MemoryViewer", GetType(My.Resources.EnumResource))> MemoryViewer
    <LocalizedDescription("LockdownOn", GetType(My.Resources.EnumResource))> LockdownOn
    <LocalizedDescription("LockdownOff", GetType(My.Resources.EnumResource))> LockdownOff
    <LocalizedDescription("SetAntiPassbackResetTime", GetType(My.Resources.EnumResource))> SetAntiPassbackResetTime
    <LocalizedDescription("InputAccessDenied", GetType(My.Resources.EnumResource))> InputAccessDenied
    ''' <summary>
    ''' FirmwareVersion restarts at 100, and the unnumbered run continues through FPIGroupRange at
    ''' 129. CallbackTime is pinned to 131, so 130 has no member.
    ''' </summary>
    <LocalizedDescription("FirmwareVersion", GetType(My.Resources.EnumResource))> FirmwareVersion = 100
    <LocalizedDescription("FloorTimedUnlock", GetType(My.Resources.EnumResource))> FloorTimedUnlock
    <LocalizedDescription("FloorStatus", GetType(My.Resources.EnumResource))> FloorStatus
    <LocalizedDescription("AuxOutputStatus", GetType(My.Resources.EnumResource))> AuxOutputStatus
    <LocalizedDescription("TZToggle", GetType(My.Resources.EnumResource))> TZToggle
    <LocalizedDescription("InputToggle", GetType(My.Resources.EnumResource))> InputToggle
    <LocalizedDescription("AuxOutputToggle", GetType(My.Resources.EnumResource))> AuxOutputToggle
    <LocalizedDescription("IOCBInputToggle", GetType(My.Resources.EnumResource))> IOCBInputToggle
    <LocalizedDescription("IOCBOutputToggle", GetType(My.Resources.EnumResource))> IOCBOutputToggle
    <LocalizedDescription("FloorHoldTimer", GetType(My.Resources.EnumResource))> FloorHoldTimer
    <LocalizedDescription("IORule", GetType(My.Resources.EnumResource))> IORule
    <LocalizedDescription("IOCBTimer", GetType(My.Resources.EnumResource))> IOCBTimer
    <LocalizedDescription("IOCBRule", GetType(My.Resources.EnumResource))> IOCBRule
    <LocalizedDescription("AssignTZToIOCBInput", GetType(My.Resources.EnumResource))> AssignTZToIOCBInput
    <LocalizedDescription("AssignTZToIOCBOutput", GetType(My.Resources.EnumResource))> AssignTZToIOCBOutput
    <LocalizedDescription("Present3", GetType(My.Resources.EnumResource))> Present3
    <LocalizedDescription("ReaderInfo", GetType(My.Resources.EnumResource))> ReaderInfo
    <LocalizedDescription("RTE", GetType(My.Resources.EnumResource))> RTE
    <LocalizedDescription("DualCustody", GetType(My.Resources.EnumResource))> DualCustody
    <LocalizedDescription("PowerFailOutput", GetType(My.Resources.EnumResource))> PowerFailOutput
    <LocalizedDescription("DuressOutput", GetType(My.Resources.EnumResource))> DuressOutput
    <LocalizedDescription("InvalidCodeOutput", GetType(My.Resources.EnumResource))> InvalidCodeOutput
    <LocalizedDescription("PowerFailTime", GetType(My.Resources.EnumResource))> PowerFailTime
    <LocalizedDescription("NewCredential", GetType(My.Resources.EnumResource))> NewCredential
    <LocalizedDescription("CredentialDelete", GetType(My.Resources.EnumResource))> CredentialDelete
    <LocalizedDescription("CredentialUpdate", GetType(My.Resources.EnumResource))> CredentialUpdate
    <LocalizedDescription("AntiPassback", GetType(My.Resources.EnumResource))> AntiPassback
    <LocalizedDescription("HardwareSettings", GetType(My.Resources.EnumResource))> HardwareSettings
    <LocalizedDescription("RTEInformation", GetType(My.Resources.EnumResource))> RTEInformation
    <LocalizedDescription("FPIGroupRange", GetType(My.Resources.EnumResource))> FPIGroupRange
    <LocalizedDescription("CallbackTime", GetType(My.Resources.EnumResource))> CallbackTime = 131

    'Panels
    <LocalizedDescription("ArmPartition", GetType(My.Resources.EnumResource))> ArmPartition = 200
    ''' <summary>
    ''' ArmPartitionWithPIN reuses the ArmPartition key, so both share one key while keeping 200 and
    ''' 203. DisarmPartition and IntrusionTest follow as 204 and 205.
    ''' </summary>
    <LocalizedDescription("ArmPartition", GetType(My.Resources.EnumResource))> ArmPartitionWithPIN = 203
    <LocalizedDescription("DisarmPartition", GetType(My.Resources.EnumResource))> DisarmPartition
    <LocalizedDescription("IntrusionTest", GetType(My.Resources.EnumResource))> IntrusionTest
    ''' <summary>
    ''' ClockSync (209) is its own number, separate from PanelClockSync (9), DMPClockSync (403) and
    ''' SetRTC, although all four use the ClockSync key.
    ''' </summary>
    <LocalizedDescription("ClockSync", GetType(My.Resources.EnumResource))> ClockSync = 209
    ''' <summary>
    ''' UpdateUser is 225, and the next four members run to ZoneUnbypass at 229.
    ''' </summary>
    <LocalizedDescription("UpdateUser", GetType(My.Resources.EnumResource))> UpdateUser = 225
    <LocalizedDescription("DeleteUser", GetType(My.Resources.EnumResource))> DeleteUser
    <LocalizedDescription("UpdateAllUsers", GetType(My.Resources.EnumResource))> UpdateAllUsers
    <LocalizedDescription("ZoneBypass", GetType(My.Resources.EnumResource))> ZoneBypass
    <LocalizedDescription("ZoneUnbypass", GetType(My.Resources.EnumResource))> ZoneUnbypass

    'KONE
    <LocalizedDescription("KONESpecificConnectedMask", GetType(My.Resources.EnumResource))> KONESpecificConnectedMask = 300
    ''' <summary>
    ''' The mask members count on from 300 to 303, and TKERegisterCall is pinned to 310.
    ''' </summary>
    <LocalizedDescription("KONESpecificDisconnectedMask", GetType(My.Resources.EnumResource))> KONESpecificDisconnectedMask
    <LocalizedDescription("KONEGlobalConnectedMask", GetType(My.Resources.EnumResource))> KONEGlobalConnectedMask
    <LocalizedDescription("KONEGlobalDisconnectedMask", GetType(My.Resources.EnumResource))> KONEGlobalDisconnectedMask
    <LocalizedDescription("RegisterCall", GetType(My.Resources.EnumResource))> TKERegisterCall = 310

    'DMP Panels
    <LocalizedDescription("ArmArea", GetType(My.Resources.EnumResource))> ArmArea = 401
    ''' <summary>
    ''' DisarmArea through DMPZoneUnbypass count on from ArmArea (401) to 405. DMPClockSync,
    ''' DMPZoneBypass and DMPZoneUnbypass repeat the keys of the earlier ClockSync, ZoneBypass and
    ''' ZoneUnbypass members.
    ''' </summary>
    <LocalizedDescription("DisarmArea", GetType(My.Resources.EnumResource))> DisarmArea
    <LocalizedDescription("ClockSync", GetType(My.Resources.EnumResource))> DMPClockSync
    <LocalizedDescription("ZoneBypass", GetType(My.Resources.EnumResource))> DMPZoneBypass
    <LocalizedDescription("ZoneUnbypass", GetType(My.Resources.EnumResource))> DMPZoneUnbypass
    ''' <summary>
    ''' ZoneStatus and AreaStatus are 408 and 409. SystemStatus and SensorReset are 411 and 412.
    ''' </summary>
    <LocalizedDescription("ZoneStatus", GetType(My.Resources.EnumResource))> ZoneStatus = 408
    <LocalizedDescription("AreaStatus", GetType(My.Resources.EnumResource))> AreaStatus
    <LocalizedDescription("SystemStatus", GetType(My.Resources.EnumResource))> SystemStatus = 411
    <LocalizedDescription("SensorReset", GetType(My.Resources.EnumResource))> SensorReset

    'Solus packets
    <LocalizedDescription("DeviceConfiguration", GetType(My.Resources.EnumResource))> SetDeviceConfig = &HD5DC
    ''' <summary>
    ''' From here on every member has an explicit hexadecimal value, so reordering these lines
    ''' changes no number. Paired Set and Get members share the low byte and differ in the high
    ''' byte, &amp;HD5 for Set and &amp;HD9 for Get. For example, SetDeviceConfig is &amp;HD5DC and
    ''' GetDeviceConfig is &amp;HD9DC. The Ntp, Network, RTC, Server, ScheduleDoorMode and Paramters
    ''' pairs follow the same pattern.
    ''' </summary>
    GetDeviceConfig = &HD9DC
    <LocalizedDescription("PanelConfiguration", GetType(My.Resources.EnumResource))> SetPanelConfig = &HD51F
    <LocalizedDescription("InputConfiguration", GetType(My.Resources.EnumResource))> SetInputConfig = &HD50D
    <LocalizedDescription("OutputConfiguration", GetType(My.Resources.EnumResource))> SetOutputConfig = &HD52A
    <LocalizedDescription("IOCBInputConfiguration", GetType(My.Resources.EnumResource))> SetIOCBInputConfig = &HD518
    <LocalizedDescription("IOCBOutputConfiguration", GetType(My.Resources.EnumResource))> SetIOCBOutputConfig = &HD519
    <LocalizedDescription("ReaderConfiguration", GetType(My.Resources.EnumResource))> SetReaderConfig = &HD51A
    <LocalizedDescription("DoorConfiguration", GetType(My.Resources.EnumResource))> SetDoorConfig = &HD515
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> SetSchedule = &HA575
    SetNtpConfig = &HD5CC
    GetNtpConfig = &HD9CC
    <LocalizedDescription("Transaction", GetType(My.Resources.EnumResource))> TransactionPackage = &HED7D
    <LocalizedDescription("Credential", GetType(My.Resources.EnumResource))> SetCredential = &HA5CD
    GetTransaction = &HED9D
    GetTransactionFromSequence = &HF0F1
    <LocalizedDescription("NetworkConfiguration", GetType(My.Resources.EnumResource))> SetNetworkConfig = &HD5EC
    GetNetworkConfig = &HD9EC
    <LocalizedDescription("ClockSync", GetType(My.Resources.EnumResource))> SetRTC = &HD5CD
    GetRTC = &HD9CD
    <LocalizedDescription("Status", GetType(My.Resources.EnumResource))> Status = &H5A95
    ''' <summary>
    ''' SolusDoorStatus reuses the DoorStatus key, so it shares a key with DoorStatus (5) while its
    ''' number stays &amp;H5A04.
    ''' </summary>
    <LocalizedDescription("DoorStatus", GetType(My.Resources.EnumResource))> SolusDoorStatus = &H5A04
    <LocalizedDescription("Heartbeat", GetType(My.Resources.EnumResource))> Heartbeat = &H5AA5
    ExtendedStatus = &H5AE5
    <LocalizedDescription("ServerConfiguration", GetType(My.Resources.EnumResource))> SetServerConfig = &HD55C
    GetServerConfig = &HD95C
    ''' <summary>
    ''' SetHoliday reuses the Holiday key of Holiday (22).
    ''' </summary>
    <LocalizedDescription("Holiday", GetType(My.Resources.EnumResource))> SetHoliday = &HA505
    ScheduleCardData = &HA55D
    FileUpload = &HF0F3
    HostLookup = &HADAE
    <LocalizedDescription("DoorControl", GetType(My.Resources.EnumResource))> DoorOpenClose = &HDA0C
    OutputPortAction = &HDA0A
    SetScheduleDoorMode = &HD550
    GetScheduleDoorMode = &HD950
    SetParamters = &HD5C5
    GetParamters = &HD9C5
    ''' <summary>
    ''' SetDeviceKey (&amp;HE9E9) and GetDeviceKey (&amp;HE99E) do not follow the D5/D9 pairing;
    ''' they share the high byte &amp;HE9 and differ in the low byte.
    ''' </summary>
    <LocalizedDescription("EncryptionKey", GetType(My.Resources.EnumResource))> SetDeviceKey = &HE9E9
    GetDeviceKey = &HE99E
    ''' <summary>
    ''' Disconnect (&amp;H1D1D) is the lowest hexadecimal value here. The largest value in the enum
    ''' is FormatTxn, &amp;HFDFD (65021), which fits the default Integer underlying type.
    ''' </summary>
    <LocalizedDescription("Disconnect", GetType(My.Resources.EnumResource))> Disconnect = &H1D1D
    WebPageEnabled = &HE3E3
    FormatTxn = &HFDFD
End Enum
End Namespace
