' Transaction codes with localized description keys. Most members equal 500 plus their position in
' the list: AccessGrantedOnFacilityCode, second in the list, is 502, and Unknown, twenty-ninth, is
' 529. Five members break this run, so 501, 509, 511, 527 and 528 are unused. An integer with no
' member still converts to this type without error but has no name or description; Enum.IsDefined
' can detect such values.
Namespace Enums
Public Enum BestTransactions
    ''' <summary>
    ''' AccessGranted is 1, not 501. No member is 0.
    ''' </summary>
    <LocalizedDescription("AccessGranted", GetType(My.Resources.EnumResource))> AccessGranted = 1
    <LocalizedDescription("AccessGrantedOnFacilityCode", GetType(My.Resources.EnumResource))> AccessGrantedOnFacilityCode = 502
    <LocalizedDescription("AccessDeniedInvalidCard", GetType(My.Resources.EnumResource))> AccessDeniedInvalidCard = 503
    <LocalizedDescription("AccessDeniedInvalidIssueCode", GetType(My.Resources.EnumResource))> AccessDeniedInvalidIssueCode = 504
    <LocalizedDescription("AccessDeniedLowBattery", GetType(My.Resources.EnumResource))> AccessDeniedLowBattery = 505
    <LocalizedDescription("AccessDeniedInvalidCardFormat", GetType(My.Resources.EnumResource))> AccessDeniedInvalidCardFormat = 506
    <LocalizedDescription("AccessDeniedCountExceeded", GetType(My.Resources.EnumResource))> AccessDeniedCountExceeded = 507
    <LocalizedDescription("AccessDeniedInvalidFacilityCode", GetType(My.Resources.EnumResource))> AccessDeniedInvalidFacilityCode = 508
    ''' <summary>
    ''' AccessDeniedCardInactive is 158, leaving 509 unused between 508 and 510.
    ''' </summary>
    <LocalizedDescription("AccessDeniedCardInactive", GetType(My.Resources.EnumResource))> AccessDeniedCardInactive = 158
    <LocalizedDescription("AccessDeniedUseLimitExceeded", GetType(My.Resources.EnumResource))> AccessDeniedUseLimitExceeded = 510
    ''' <summary>
    ''' AccessDeniedTimeZoneViolation is 27, leaving 511 unused.
    ''' </summary>
    <LocalizedDescription("AccessDeniedTimeZoneViolation", GetType(My.Resources.EnumResource))> AccessDeniedTimeZoneViolation = 27
    <LocalizedDescription("AccessDeniedTimeoutExceededNoSecondCard", GetType(My.Resources.EnumResource))> AccessDeniedTimeoutExceededNoSecondCard = 512
    <LocalizedDescription("AccessDeniedInvalidPIN", GetType(My.Resources.EnumResource))> AccessDeniedInvalidPIN = 513
    <LocalizedDescription("ModeFacilityCode", GetType(My.Resources.EnumResource))> ModeFacilityCode = 514
    <LocalizedDescription("ModeCardOnly", GetType(My.Resources.EnumResource))> ModeCardOnly = 515
    <LocalizedDescription("ModeFirstCardUnlocked", GetType(My.Resources.EnumResource))> ModeFirstCardUnlocked = 516
    <LocalizedDescription("ModeUnlocked", GetType(My.Resources.EnumResource))> ModeUnlocked = 517
    <LocalizedDescription("ModeLocked", GetType(My.Resources.EnumResource))> ModeLocked = 518
    <LocalizedDescription("ReaderReset", GetType(My.Resources.EnumResource))> ReaderReset = 519
    <LocalizedDescription("KeyOverride", GetType(My.Resources.EnumResource))> KeyOverride = 520
    <LocalizedDescription("TransferPDAToLock", GetType(My.Resources.EnumResource))> TransferPDAToLock = 521
    <LocalizedDescription("TransferHistory", GetType(My.Resources.EnumResource))> TransferHistory = 522
    <LocalizedDescription("TransferDiagnostics", GetType(My.Resources.EnumResource))> TransferDiagnostics = 523
    <LocalizedDescription("ModeCardAndPIN", GetType(My.Resources.EnumResource))> ModeCardAndPIN = 524
    <LocalizedDescription("ModeCardOrPIN", GetType(My.Resources.EnumResource))> ModeCardOrPIN = 525
    <LocalizedDescription("DoorOpen", GetType(My.Resources.EnumResource))> DoorOpen = 526
    ''' <summary>
    ''' DoorClosed is 9 and DoorHeldOpen is 10, while DoorOpen right above is 526. Door events
    ''' therefore do not share one numeric range.
    ''' </summary>
    <LocalizedDescription("DoorClosed", GetType(My.Resources.EnumResource))> DoorClosed = 9
    <LocalizedDescription("DoorHeldOpen", GetType(My.Resources.EnumResource))> DoorHeldOpen = 10
    ''' <summary>
    ''' Unknown is 529, the highest value in the list.
    ''' </summary>
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 529
End Enum
End Namespace
