Namespace Enums
''' <summary>
''' Each member has an explicit value, so the number defines the kind, not the line's position.
''' Moving a line changes nothing, but changing a number changes what every stored or received code
''' means. No As clause is given, so the values are Integer. Zero has no member, so a field of this
''' type that was never set holds 0, which is neither a named kind nor Unknown (529). Many numbers
''' inside the range have no member. Casting one still succeeds: CType(13, TransactionType) is
''' accepted, Enum.IsDefined returns False for it, and ToString gives "13" instead of a name.
''' </summary>
Public Enum TransactionType
    ''' <summary>
    ''' NameOf makes the compiler check that EnumResource has this key, so removing or renaming a
    ''' resource key breaks the build here instead of failing at run time. Every key in this list
    ''' matches its member name, but nothing enforces that; renaming a member alone leaves its
    ''' attribute pointing at the old key, and a new member needs its own resource entry as well as
    ''' this attribute.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessGranted), GetType(My.Resources.EnumResource))>
    AccessGranted = 1
    ''' <summary>
    ''' The denial kinds are scattered: 2, 26 to 30, 37, 38, 81 to 85, 158, 410 and 503 to 513
    ''' (except 509 and 511). The grant kinds are too: 1, 24, 25, 61, 79, 80 and 502. A test for
    ''' "any denial" or "any grant" cannot be a numeric range and has to list the members.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDenied), GetType(My.Resources.EnumResource))>
    AccessDenied = 2
    ''' <summary>
    ''' Here the cleared state (3) comes before the tripped state (4). Elsewhere (100/101, 122/123)
    ''' the condition comes first and its restore follows, so a paired value cannot be worked out by
    ''' adding or subtracting one.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AlarmCleared), GetType(My.Resources.EnumResource))>
    AlarmCleared = 3
    ''' <summary>
    ''' AlarmTripped (4) has no numeric link to AlarmAcknowledged (631) or AlarmReset (635). Code
    ''' that follows an alarm from tripped to acknowledged to reset has to name each of these
    ''' members, because no offset connects them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AlarmTripped), GetType(My.Resources.EnumResource))>
    AlarmTripped = 4
    ''' <summary>
    ''' AlarmDuress (5) and DuressAlarm (108) are separate values. A comparison against one does not
    ''' match the other.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AlarmDuress), GetType(My.Resources.EnumResource))>
    AlarmDuress = 5
    ''' <summary>
    ''' The auxiliary output kinds run Manual On (6) and Manual Off (7), then Auto Off (18) and Auto
    ''' On (19). On comes before Off in the manual pair but after it in the automatic pair, so one
    ''' rule cannot match the two pairs.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryOutputOnManual), GetType(My.Resources.EnumResource))>
    AuxiliaryOutputOnManual = 6
    ''' <summary>
    ''' Worked example: going from manual to automatic, Off moves from 7 to 18, which is +11, while
    ''' On moves from 6 to 19, which is +13. A conversion has to treat each member separately and
    ''' cannot add one constant.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryOutputOffManual), GetType(My.Resources.EnumResource))>
    AuxiliaryOutputOffManual = 7
    ''' <summary>
    ''' CodeExpired (8) is not in the denial list and sits well away from InvalidCardKeypadCode
    ''' (39). Code that groups credential problems has to list each member it means.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CodeExpired), GetType(My.Resources.EnumResource))>
    CodeExpired = 8
    ''' <summary>
    ''' DoorClosed (9) has more than one open counterpart. DoorOpen (526), RTEDoorOpen (46) and
    ''' DoorOpensAfterValidAccess (579) are three distinct values, and a check for an open door that
    ''' compares against only one of them does not match the other two.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DoorClosed), GetType(My.Resources.EnumResource))>
    DoorClosed = 9
    ''' <summary>
    ''' DoorHeldOpen (10) and DoorHeldRestored (648) are 638 apart. No other pair in this list uses
    ''' that gap, so code that goes from one to the other needs an explicit mapping.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DoorHeldOpen), GetType(My.Resources.EnumResource))>
    DoorHeldOpen = 10
    ''' <summary>
    ''' Door locking is spread over DoorLockedManual (11), DoorLockedAuto (16), ModeLocked (518) and
    ''' DoorLocked (647). A filter that checks one of these values does not match the other three.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DoorLockedManual), GetType(My.Resources.EnumResource))>
    DoorLockedManual = 11
    ''' <summary>
    ''' Locked comes before Unlocked in the manual pair (11/12) and the automatic pair (16/17). The
    ''' later pair reverses this, with DoorUnlocked at 646 before DoorLocked at 647, so lock and
    ''' unlock values cannot be paired by the same offset.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DoorUnlockedManual), GetType(My.Resources.EnumResource))>
    DoorUnlockedManual = 12
    ''' <summary>
    ''' 13 has no member, so the numbering jumps from 12 to 14.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TroubleOpen), GetType(My.Resources.EnumResource))>
    TroubleOpen = 14
    ''' <summary>
    ''' TroubleOpen (14) and TroubleShort (15) are two separate kinds. Neither equals the general
    ''' Trouble (66) or ZoneTrouble (173), so a comparison against Trouble does not match them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TroubleShort), GetType(My.Resources.EnumResource))>
    TroubleShort = 15
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DoorLockedAuto), GetType(My.Resources.EnumResource))>
    DoorLockedAuto = 16
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DoorUnlockedAuto), GetType(My.Resources.EnumResource))>
    DoorUnlockedAuto = 17
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryOutputOffAuto), GetType(My.Resources.EnumResource))>
    AuxiliaryOutputOffAuto = 18
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryOutputOnAuto), GetType(My.Resources.EnumResource))>
    AuxiliaryOutputOnAuto = 19
    ''' <summary>
    ''' 20 and 21 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimedUnlockOn), GetType(My.Resources.EnumResource))>
    TimedUnlockOn = 22
    ''' <summary>
    ''' TimedUnlockOn (22) and TimedUnlockOff (23) are adjacent with On first.
    ''' TimeZoneOn/TimeZoneOff (31/32) and TimeZoneOnManual/TimeZoneOffManual (48/49) use the same
    ''' order.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimedUnlockOff), GetType(My.Resources.EnumResource))>
    TimedUnlockOff = 23
    ''' <summary>
    ''' AccessGrantedwithIOUnsecured (24) and AccessGrantedwithIOSecured (25) are grant kinds of
    ''' their own. A test for AccessGranted (1) alone matches neither of them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessGrantedwithIOUnsecured), GetType(My.Resources.EnumResource))>
    AccessGrantedwithIOUnsecured = 24
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessGrantedwithIOSecured), GetType(My.Resources.EnumResource))>
    AccessGrantedwithIOSecured = 25
    ''' <summary>
    ''' 26 to 30 are five consecutive denial kinds. A range check over exactly these numbers holds
    ''' only as long as no member in the range is added or renumbered, and 31 to 36, which follow,
    ''' are not denials.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedCardNotInACU), GetType(My.Resources.EnumResource))>
    AccessDeniedCardNotInACU = 26
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedTimeZoneViolation), GetType(My.Resources.EnumResource))>
    AccessDeniedTimeZoneViolation = 27
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedDoorViolation), GetType(My.Resources.EnumResource))>
    AccessDeniedDoorViolation = 28
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedCardArchived), GetType(My.Resources.EnumResource))>
    AccessDeniedCardArchived = 29
    ''' <summary>
    ''' AccessDeniedAntipassback (30) and AccessGrantedwithAntipassbackViolation (61) both name
    ''' antipassback, but the first is in the denial set and the second in the grant set. Filtering
    ''' on the word in the name would put them together.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedAntipassback), GetType(My.Resources.EnumResource))>
    AccessDeniedAntipassback = 30
    ''' <summary>
    ''' The time zone kinds are 31, 32, 33, 43, 48, 49 and 72, so no single range covers them.
    ''' TimeZoneOnFPI (33) and TimeZoneWaitingForFPI (43) are separate values ten apart.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimeZoneOn), GetType(My.Resources.EnumResource))>
    TimeZoneOn = 31
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimeZoneOff), GetType(My.Resources.EnumResource))>
    TimeZoneOff = 32
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimeZoneOnFPI), GetType(My.Resources.EnumResource))>
    TimeZoneOnFPI = 33
    ''' <summary>
    ''' PanelClearMemory (34) and PanelReset (35) are separate from ReaderReset (519), ResetDefaults
    ''' (355) and ResetViolations (585). A check for any reset has to list each of these members.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanelClearMemory), GetType(My.Resources.EnumResource))>
    PanelClearMemory = 34
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanelReset), GetType(My.Resources.EnumResource))>
    PanelReset = 35
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TransactionBufferOverflow), GetType(My.Resources.EnumResource))>
    TransactionBufferOverflow = 36
    ''' <summary>
    ''' The PIN-related kinds are 37, 38, 39, 40 and 513. InvalidCardKeypadCode (39) and
    ''' CardandPINDoNotMatch (40) do not start with AccessDenied, so a selection by that prefix
    ''' leaves them out even though they sit between denial values.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedPINNotInACU), GetType(My.Resources.EnumResource))>
    AccessDeniedPINNotInACU = 37
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedPINCardOnlyMode), GetType(My.Resources.EnumResource))>
    AccessDeniedPINCardOnlyMode = 38
    <LocalizedDescription(NameOf(My.Resources.EnumResource.InvalidCardKeypadCode), GetType(My.Resources.EnumResource))>
    InvalidCardKeypadCode = 39
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CardandPINDoNotMatch), GetType(My.Resources.EnumResource))>
    CardandPINDoNotMatch = 40
    ''' <summary>
    ''' TempCardActivated (41) and TempCardDeactivated (42) use the TempCard prefix.
    ''' TemporaryCardCancelled (428) and TemporaryCardCancelFailed (429) spell it out in full, so a
    ''' search by the shorter prefix does not find them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TempCardActivated), GetType(My.Resources.EnumResource))>
    TempCardActivated = 41
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TempCardDeactivated), GetType(My.Resources.EnumResource))>
    TempCardDeactivated = 42
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimeZoneWaitingForFPI), GetType(My.Resources.EnumResource))>
    TimeZoneWaitingForFPI = 43
    ''' <summary>
    ''' Manual auxiliary inputs are Disarmed before Armed (44/45). The automatic auxiliary pair
    ''' keeps that order (52/53), so for auxiliary inputs the automatic value is the manual value
    ''' plus 8.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryInputDisarmedManual), GetType(My.Resources.EnumResource))>
    AuxiliaryInputDisarmedManual = 44
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryInputArmedManual), GetType(My.Resources.EnumResource))>
    AuxiliaryInputArmedManual = 45
    <LocalizedDescription(NameOf(My.Resources.EnumResource.RTEDoorOpen), GetType(My.Resources.EnumResource))>
    RTEDoorOpen = 46
    ''' <summary>
    ''' 47 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimeZoneOnManual), GetType(My.Resources.EnumResource))>
    TimeZoneOnManual = 48
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimeZoneOffManual), GetType(My.Resources.EnumResource))>
    TimeZoneOffManual = 49
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SupervisedInputDisarmedManual), GetType(My.Resources.EnumResource))>
    SupervisedInputDisarmedManual = 50
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SupervisedInputArmedManual), GetType(My.Resources.EnumResource))>
    SupervisedInputArmedManual = 51
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryInputDisarmedAuto), GetType(My.Resources.EnumResource))>
    AuxiliaryInputDisarmedAuto = 52
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryInputArmedAuto), GetType(My.Resources.EnumResource))>
    AuxiliaryInputArmedAuto = 53
    ''' <summary>
    ''' Here Armed (54) comes before Disarmed (55), the reverse of 52/53 directly above. Supervised
    ''' inputs therefore map from manual to automatic as Disarmed 50 to 55 (+5) and Armed 51 to 54
    ''' (+3), not by one fixed offset.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SupervisedInputArmedAuto), GetType(My.Resources.EnumResource))>
    SupervisedInputArmedAuto = 54
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SupervisedInputDisarmedAuto), GetType(My.Resources.EnumResource))>
    SupervisedInputDisarmedAuto = 55
    ''' <summary>
    ''' Floor kinds put Secured before Unsecured in both modes, with Auto at 56/57 and Manual at
    ''' 58/59. For floors the manual value is the automatic value plus 2, the reverse of the input
    ''' blocks, where the manual pairs come first.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FloorSecuredAuto), GetType(My.Resources.EnumResource))>
    FloorSecuredAuto = 56
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FloorUnsecuredAuto), GetType(My.Resources.EnumResource))>
    FloorUnsecuredAuto = 57
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FloorSecuredManual), GetType(My.Resources.EnumResource))>
    FloorSecuredManual = 58
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FloorUnsecuredManual), GetType(My.Resources.EnumResource))>
    FloorUnsecuredManual = 59
    <LocalizedDescription(NameOf(My.Resources.EnumResource.Present3TriggeredByCard), GetType(My.Resources.EnumResource))>
    Present3TriggeredByCard = 60
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessGrantedwithAntipassbackViolation), GetType(My.Resources.EnumResource))>
    AccessGrantedwithAntipassbackViolation = 61
    ''' <summary>
    ''' ACUMasterCommsFailure (62) and ACUMasterCommsRestore (73) are not adjacent, unlike the zone
    ''' and panel pairs from 100 onward.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ACUMasterCommsFailure), GetType(My.Resources.EnumResource))>
    ACUMasterCommsFailure = 62
    ''' <summary>
    ''' FireAlarm (63), FireKeyAlarm (109) and FireTroubleAlarm (145) are three separate values.
    ''' Only FireKeyAlarm and FireTroubleAlarm have a restore member (110 and 146).
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FireAlarm), GetType(My.Resources.EnumResource))>
    FireAlarm = 63
    <LocalizedDescription(NameOf(My.Resources.EnumResource.Priority2Alarm), GetType(My.Resources.EnumResource))>
    Priority2Alarm = 64
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SupervisoryAlarm), GetType(My.Resources.EnumResource))>
    SupervisoryAlarm = 65
    <LocalizedDescription(NameOf(My.Resources.EnumResource.Trouble), GetType(My.Resources.EnumResource))>
    Trouble = 66
    <LocalizedDescription(NameOf(My.Resources.EnumResource.UtilityStatus), GetType(My.Resources.EnumResource))>
    UtilityStatus = 67
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ControlState), GetType(My.Resources.EnumResource))>
    ControlState = 68
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableState), GetType(My.Resources.EnumResource))>
    DisableState = 69
    ''' <summary>
    ''' HolidayActivated (70) and HolidayDeactivated (71) are kinds of their own. They are separate
    ''' from HolidayAdded (595), HolidayDeleted (596) and InvalidHolidayGroup (557).
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.HolidayActivated), GetType(My.Resources.EnumResource))>
    HolidayActivated = 70
    <LocalizedDescription(NameOf(My.Resources.EnumResource.HolidayDeactivated), GetType(My.Resources.EnumResource))>
    HolidayDeactivated = 71
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimeZoneTriggeredByAuxiliaryInput), GetType(My.Resources.EnumResource))>
    TimeZoneTriggeredByAuxiliaryInput = 72
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ACUMasterCommsRestore), GetType(My.Resources.EnumResource))>
    ACUMasterCommsRestore = 73
    ''' <summary>
    ''' The underscore is part of both the member name and the resource key. ECM_GCMTrouble (74) and
    ''' ECM_GCMMessageTrouble (75) have no member named as their restore in this list.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ECM_GCMTrouble), GetType(My.Resources.EnumResource))>
    ECM_GCMTrouble = 74
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ECM_GCMMessageTrouble), GetType(My.Resources.EnumResource))>
    ECM_GCMMessageTrouble = 75
    ''' <summary>
    ''' ReaderCommunicationFailure (76), ReaderTamperAlarm (77) and ReaderRestored (78) are
    ''' consecutive. ReaderRestored is one value that follows two different failure values, so the
    ''' number alone does not show which of them it answers.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ReaderCommunicationFailure), GetType(My.Resources.EnumResource))>
    ReaderCommunicationFailure = 76
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ReaderTamperAlarm), GetType(My.Resources.EnumResource))>
    ReaderTamperAlarm = 77
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ReaderRestored), GetType(My.Resources.EnumResource))>
    ReaderRestored = 78
    ''' <summary>
    ''' The dual custody kinds run from 79 to 83. The first two (79, 80) are grants and the next
    ''' three (81 to 83) are denials, so within this block the split between grant and deny falls
    ''' between 80 and 81.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessGrantedDualCustody), GetType(My.Resources.EnumResource))>
    AccessGrantedDualCustody = 79
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessGrantedDualCustodyWaiting), GetType(My.Resources.EnumResource))>
    AccessGrantedDualCustodyWaiting = 80
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedDualCustodyMismatch), GetType(My.Resources.EnumResource))>
    AccessDeniedDualCustodyMismatch = 81
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedDualCustodyTimeout), GetType(My.Resources.EnumResource))>
    AccessDeniedDualCustodyTimeout = 82
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedDualCustodyInvalid), GetType(My.Resources.EnumResource))>
    AccessDeniedDualCustodyInvalid = 83
    ''' <summary>
    ''' Lockdown-related values are spread out: 84 here, EmergencyLockdown (386), IndividualLockdown
    ''' (390), KeypadEmergencyLockdown (404), AccessDeniedContingencyLockdown (554) and
    ''' AccessDeniedLockdown (555).
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedLockdownOverride), GetType(My.Resources.EnumResource))>
    AccessDeniedLockdownOverride = 84
    ''' <summary>
    ''' 85 ends the denial run that starts at 81. The next member is at 91, so casting any number
    ''' from 86 to 90 gives a value with no name.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedCardDisabled), GetType(My.Resources.EnumResource))>
    AccessDeniedCardDisabled = 85
    ''' <summary>
    ''' 86 to 90 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.IOCommCardRestore), GetType(My.Resources.EnumResource))>
    IOCommCardRestore = 91
    ''' <summary>
    ''' Here the restore (91) comes before the failure (92), as with CommsRestored and CommsFailure
    ''' (97/98). PIMCommsFail and PIMCommsRestored (164/165) put the failure first.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.IOCommCardFailure), GetType(My.Resources.EnumResource))>
    IOCommCardFailure = 92
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AutoCharge), GetType(My.Resources.EnumResource))>
    AutoCharge = 93
    ''' <summary>
    ''' 94 to 96 have no member. CommsRestored (97) comes before CommsFailure (98), the reverse of
    ''' the condition-then-restore order used from 100 onward.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CommsRestored), GetType(My.Resources.EnumResource))>
    CommsRestored = 97
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CommsFailure), GetType(My.Resources.EnumResource))>
    CommsFailure = 98
    ''' <summary>
    ''' CommsErrorPreWarning (99) follows the CommsRestored and CommsFailure pair, but no member is
    ''' named as its own restore.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CommsErrorPreWarning), GetType(My.Resources.EnumResource))>
    CommsErrorPreWarning = 99
    ''' <summary>
    ''' From 100 to 146, most conditions are followed by their restore at the next number: ZoneAlarm
    ''' 100/101, ZoneTamper 102/103, ZoneFault 104/105, ZoneOpen 106/107, PanelBatteryTrouble
    ''' 122/123. The rule is not universal. DuressAlarm (108), the Partition states (115 to 121) and
    ''' FTCTrouble (132) have no restore partner.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneAlarm), GetType(My.Resources.EnumResource))>
    ZoneAlarm = 100
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneAlarmRestored), GetType(My.Resources.EnumResource))>
    ZoneAlarmRestored = 101
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneTamper), GetType(My.Resources.EnumResource))>
    ZoneTamper = 102
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneTamperRestored), GetType(My.Resources.EnumResource))>
    ZoneTamperRestored = 103
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneFault), GetType(My.Resources.EnumResource))>
    ZoneFault = 104
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneFaultRestored), GetType(My.Resources.EnumResource))>
    ZoneFaultRestored = 105
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneOpen), GetType(My.Resources.EnumResource))>
    ZoneOpen = 106
    ''' <summary>
    ''' ZoneRestored (107) is the restore of ZoneOpen (106) only. ZoneAlarmRestored,
    ''' ZoneTamperRestored and ZoneFaultRestored are separate values, so ZoneRestored is not a
    ''' catch-all for every zone condition.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneRestored), GetType(My.Resources.EnumResource))>
    ZoneRestored = 107
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DuressAlarm), GetType(My.Resources.EnumResource))>
    DuressAlarm = 108
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FireKeyAlarm), GetType(My.Resources.EnumResource))>
    FireKeyAlarm = 109
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FireKeyAlarmRestored), GetType(My.Resources.EnumResource))>
    FireKeyAlarmRestored = 110
    ''' <summary>
    ''' The three key alarms at 109, 111 and 113 each have their restore at the next number (110,
    ''' 112, 114). From 109 to 114 the values alternate between condition and restore.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryKeyAlarm), GetType(My.Resources.EnumResource))>
    AuxiliaryKeyAlarm = 111
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuxiliaryKeyAlarmRestored), GetType(My.Resources.EnumResource))>
    AuxiliaryKeyAlarmRestored = 112
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanicKeyAlarm), GetType(My.Resources.EnumResource))>
    PanicKeyAlarm = 113
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanicKeyAlarmRestored), GetType(My.Resources.EnumResource))>
    PanicKeyAlarmRestored = 114
    ''' <summary>
    ''' PartitionArmed (117) and PartitionDisarmed (120) are not adjacent. AreaArmed and
    ''' AreaDisarmed (168/169) and the Disarmed member at 584 are separate values, so arm and disarm
    ''' checks need each member listed.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PartitionReady), GetType(My.Resources.EnumResource))>
    PartitionReady = 115
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PartitionNotReady), GetType(My.Resources.EnumResource))>
    PartitionNotReady = 116
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PartitionArmed), GetType(My.Resources.EnumResource))>
    PartitionArmed = 117
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PartitionInReadyToForceArm), GetType(My.Resources.EnumResource))>
    PartitionInReadyToForceArm = 118
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PartitionInAlarm), GetType(My.Resources.EnumResource))>
    PartitionInAlarm = 119
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PartitionDisarmed), GetType(My.Resources.EnumResource))>
    PartitionDisarmed = 120
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FailedToArm), GetType(My.Resources.EnumResource))>
    FailedToArm = 121
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanelBatteryTrouble), GetType(My.Resources.EnumResource))>
    PanelBatteryTrouble = 122
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanelBatteryTroubleRestored), GetType(My.Resources.EnumResource))>
    PanelBatteryTroubleRestored = 123
    ''' <summary>
    ''' PanelACTrouble (124) pairs with PanelACRestored (125), whose name drops the word Trouble.
    ''' PanelBatteryTroubleRestored (123) keeps it, so a restore member cannot be found by adding
    ''' Restored to a condition's name.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanelACTrouble), GetType(My.Resources.EnumResource))>
    PanelACTrouble = 124
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PanelACRestored), GetType(My.Resources.EnumResource))>
    PanelACRestored = 125
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SystemBellTrouble), GetType(My.Resources.EnumResource))>
    SystemBellTrouble = 126
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SystemBellTroubleRestored), GetType(My.Resources.EnumResource))>
    SystemBellTroubleRestored = 127
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TLMLine1Trouble), GetType(My.Resources.EnumResource))>
    TLMLine1Trouble = 128
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TLMLine1TroubleRestored), GetType(My.Resources.EnumResource))>
    TLMLine1TroubleRestored = 129
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TLMLine2Trouble), GetType(My.Resources.EnumResource))>
    TLMLine2Trouble = 130
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TLMLine2TroubleRestored), GetType(My.Resources.EnumResource))>
    TLMLine2TroubleRestored = 131
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FTCTrouble), GetType(My.Resources.EnumResource))>
    FTCTrouble = 132
    ''' <summary>
    ''' The battery kinds are scattered over 122/123, 133/134, 135/136, 137/138, 155/156, 160,
    ''' 166/167, 170 and 505. A test for any battery condition has to list each of them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.GeneralDeviceLowBattery), GetType(My.Resources.EnumResource))>
    GeneralDeviceLowBattery = 133
    <LocalizedDescription(NameOf(My.Resources.EnumResource.GeneralDeviceLowBatteryRestored), GetType(My.Resources.EnumResource))>
    GeneralDeviceLowBatteryRestored = 134
    <LocalizedDescription(NameOf(My.Resources.EnumResource.WirelessKeyLowBattery), GetType(My.Resources.EnumResource))>
    WirelessKeyLowBattery = 135
    <LocalizedDescription(NameOf(My.Resources.EnumResource.WirelessKeyLowBatteryRestored), GetType(My.Resources.EnumResource))>
    WirelessKeyLowBatteryRestored = 136
    <LocalizedDescription(NameOf(My.Resources.EnumResource.HandheldKeypadLowBatteryTrouble), GetType(My.Resources.EnumResource))>
    HandheldKeypadLowBatteryTrouble = 137
    <LocalizedDescription(NameOf(My.Resources.EnumResource.HandheldKeypadLowBatteryTroubleRestored), GetType(My.Resources.EnumResource))>
    HandheldKeypadLowBatteryTroubleRestored = 138
    ''' <summary>
    ''' GeneralSystemTamper (139) is separate from ZoneTamper (102), ReaderTamperAlarm (77),
    ''' ACUTamperAlarmTripped (154) and PIMTamperTripped (161). A test for any tamper condition has
    ''' to name each of them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.GeneralSystemTamper), GetType(My.Resources.EnumResource))>
    GeneralSystemTamper = 139
    <LocalizedDescription(NameOf(My.Resources.EnumResource.GeneralSystemTamperRestored), GetType(My.Resources.EnumResource))>
    GeneralSystemTamperRestored = 140
    <LocalizedDescription(NameOf(My.Resources.EnumResource.HomeAutomationTrouble), GetType(My.Resources.EnumResource))>
    HomeAutomationTrouble = 141
    <LocalizedDescription(NameOf(My.Resources.EnumResource.HomeAutomationTroubleRestored), GetType(My.Resources.EnumResource))>
    HomeAutomationTroubleRestored = 142
    ''' <summary>
    ''' TroubleStatusLEDOn (143) and TroubleStatusLEDOff (144) sit inside the 100 to 146 block, but
    ''' neither name contains Restored. Pairing by the word Restored does not connect them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TroubleStatusLEDOn), GetType(My.Resources.EnumResource))>
    TroubleStatusLEDOn = 143
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TroubleStatusLEDOff), GetType(My.Resources.EnumResource))>
    TroubleStatusLEDOff = 144
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FireTroubleAlarm), GetType(My.Resources.EnumResource))>
    FireTroubleAlarm = 145
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FireTroubleAlarmRestored), GetType(My.Resources.EnumResource))>
    FireTroubleAlarmRestored = 146
    ''' <summary>
    ''' ZoneBypass (147) and ZoneUnbypass (148) come just after that block, with the reversal at +1
    ''' as in the condition and restore pairs before them.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneBypass), GetType(My.Resources.EnumResource))>
    ZoneBypass = 147
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneUnbypass), GetType(My.Resources.EnumResource))>
    ZoneUnbypass = 148
    ''' <summary>
    ''' Cleared (149) comes before Tripped (150) again, as with 3/4 and 151/152 and 153/154. In
    ''' 161/162 the order is Tripped before Cleared.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EarlyPowerFailureAlarmCleared), GetType(My.Resources.EnumResource))>
    EarlyPowerFailureAlarmCleared = 149
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EarlyPowerFailureAlarmTripped), GetType(My.Resources.EnumResource))>
    EarlyPowerFailureAlarmTripped = 150
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ACUCoverOK), GetType(My.Resources.EnumResource))>
    ACUCoverOK = 151
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ACUCoverFAILED), GetType(My.Resources.EnumResource))>
    ACUCoverFAILED = 152
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ACUTamperAlarmCleared), GetType(My.Resources.EnumResource))>
    ACUTamperAlarmCleared = 153
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ACUTamperAlarmTripped), GetType(My.Resources.EnumResource))>
    ACUTamperAlarmTripped = 154
    ''' <summary>
    ''' RTC_SRAMBatteryOK (155) comes before RTC_SRAMBatteryFAILED (156), the same order as
    ''' ACUCoverOK and ACUCoverFAILED (151/152). The underscore and the upper-case FAILED are part
    ''' of both the member names and the resource keys.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.RTC_SRAMBatteryOK), GetType(My.Resources.EnumResource))>
    RTC_SRAMBatteryOK = 155
    <LocalizedDescription(NameOf(My.Resources.EnumResource.RTC_SRAMBatteryFAILED), GetType(My.Resources.EnumResource))>
    RTC_SRAMBatteryFAILED = 156
    ''' <summary>
    ''' 157 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedCardInactive), GetType(My.Resources.EnumResource))>
    AccessDeniedCardInactive = 158
    ''' <summary>
    ''' PowerFail (159) has no restore member. EarlyPowerFailureAlarmCleared (149) belongs with
    ''' EarlyPowerFailureAlarmTripped (150), not with this value, and ClockPowerFailure (308) is
    ''' separate again.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PowerFail), GetType(My.Resources.EnumResource))>
    PowerFail = 159
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ReaderPowerFailBatteryFault), GetType(My.Resources.EnumResource))>
    ReaderPowerFailBatteryFault = 160
    ''' <summary>
    ''' PIMTamperTripped (161) is followed by its cleared state (162), but ReaderTamperCleared (163)
    ''' pairs with ReaderTamperAlarm at 77, not with a neighbouring value.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PIMTamperTripped), GetType(My.Resources.EnumResource))>
    PIMTamperTripped = 161
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PIMTamperCleared), GetType(My.Resources.EnumResource))>
    PIMTamperCleared = 162
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ReaderTamperCleared), GetType(My.Resources.EnumResource))>
    ReaderTamperCleared = 163
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PIMCommsFail), GetType(My.Resources.EnumResource))>
    PIMCommsFail = 164
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PIMCommsRestored), GetType(My.Resources.EnumResource))>
    PIMCommsRestored = 165
    ''' <summary>
    ''' BatteryOK (167) comes after BatteryLowCritical (166), but RTC_SRAMBatteryOK (155) comes
    ''' before its failure (156). An OK value has no fixed position relative to its fault.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.BatteryLowCritical), GetType(My.Resources.EnumResource))>
    BatteryLowCritical = 166
    <LocalizedDescription(NameOf(My.Resources.EnumResource.BatteryOK), GetType(My.Resources.EnumResource))>
    BatteryOK = 167
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AreaArmed), GetType(My.Resources.EnumResource))>
    AreaArmed = 168
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AreaDisarmed), GetType(My.Resources.EnumResource))>
    AreaDisarmed = 169
    ''' <summary>
    ''' 170 to 174 are zone conditions with no restore members, unlike the zone pairs from 100 to
    ''' 107. ZoneFail (171) and ZoneFault (104) are different values.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneLowBattery), GetType(My.Resources.EnumResource))>
    ZoneLowBattery = 170
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneFail), GetType(My.Resources.EnumResource))>
    ZoneFail = 171
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneMissing), GetType(My.Resources.EnumResource))>
    ZoneMissing = 172
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneTrouble), GetType(My.Resources.EnumResource))>
    ZoneTrouble = 173
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZoneForce), GetType(My.Resources.EnumResource))>
    ZoneForce = 174
    ''' <summary>
    ''' 175 to 199 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SelectedDestination), GetType(My.Resources.EnumResource))>
    SelectedDestination = 200
    ''' <summary>
    ''' 201 to 299 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.Pulse), GetType(My.Resources.EnumResource))>
    Pulse = 300
    ''' <summary>
    ''' KeyOverrideDetected (301) and KeyOverride (520) are separate values. A comparison against
    ''' one does not match the other.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.KeyOverrideDetected), GetType(My.Resources.EnumResource))>
    KeyOverrideDetected = 301
    ''' <summary>
    ''' 302 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FailedAttemptPenalty), GetType(My.Resources.EnumResource))>
    FailedAttemptPenalty = 303
    ''' <summary>
    ''' DeadboltProjected (304) comes before DeadboltRetracted (305). The swingbolt and latch
    ''' holdback kinds from 370 onward are separate values and are not paired with these.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DeadboltProjected), GetType(My.Resources.EnumResource))>
    DeadboltProjected = 304
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DeadboltRetracted), GetType(My.Resources.EnumResource))>
    DeadboltRetracted = 305
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LowVoltageShutdown), GetType(My.Resources.EnumResource))>
    LowVoltageShutdown = 306
    ''' <summary>
    ''' 307 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ClockPowerFailure), GetType(My.Resources.EnumResource))>
    ClockPowerFailure = 308
    ''' <summary>
    ''' CardDeviceError (309) and ClockDeviceError (317) are distinct and eight apart. A check for
    ''' any device error has to list both.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CardDeviceError), GetType(My.Resources.EnumResource))>
    CardDeviceError = 309
    ''' <summary>
    ''' 310 and 311 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableRemoteUnlock), GetType(My.Resources.EnumResource))>
    EnableRemoteUnlock = 312
    ''' <summary>
    ''' EnableRemoteUnlock/DisableRemoteUnlock (312/313) and PrivacyEnabled/PrivacyDisabled
    ''' (314/315) put the enabling member first. Every Enable/Disable pair from 337 to 361 keeps the
    ''' same order, with the Disable value one above its Enable value.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableRemoteUnlock), GetType(My.Resources.EnumResource))>
    DisableRemoteUnlock = 313
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PrivacyEnabled), GetType(My.Resources.EnumResource))>
    PrivacyEnabled = 314
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PrivacyDisabled), GetType(My.Resources.EnumResource))>
    PrivacyDisabled = 315
    ''' <summary>
    ''' 316 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ClockDeviceError), GetType(My.Resources.EnumResource))>
    ClockDeviceError = 317
    ''' <summary>
    ''' 318 and 319 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DSTStart), GetType(My.Resources.EnumResource))>
    DSTStart = 320
    ''' <summary>
    ''' DSTStart (320) and DSTEnd (321) are adjacent with the start first. The Start and End pairs
    ''' at 330/331 and 332/333 follow the same order.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DSTEnd), GetType(My.Resources.EnumResource))>
    DSTEnd = 321
    ''' <summary>
    ''' 322 and 323 have no member. TimedPassageModeEnd (324) has no matching start member in this
    ''' list.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TimedPassageModeEnd), GetType(My.Resources.EnumResource))>
    TimedPassageModeEnd = 324
    ''' <summary>
    ''' 325 to 327 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockedbyUser), GetType(My.Resources.EnumResource))>
    LockedbyUser = 328
    ''' <summary>
    ''' 329 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.StartManualProgrammingMode), GetType(My.Resources.EnumResource))>
    StartManualProgrammingMode = 330
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EndManualProgrammingMode), GetType(My.Resources.EnumResource))>
    EndManualProgrammingMode = 331
    <LocalizedDescription(NameOf(My.Resources.EnumResource.StartCommunications), GetType(My.Resources.EnumResource))>
    StartCommunications = 332
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EndCommunications), GetType(My.Resources.EnumResource))>
    EndCommunications = 333
    ''' <summary>
    ''' AuditDownload (334), LockAudit (401), AudituserhasnoProxCard (408) and TransferHistory (522)
    ''' are four separate values that no range connects.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AuditDownload), GetType(My.Resources.EnumResource))>
    AuditDownload = 334
    ''' <summary>
    ''' SetDate (335) and SetTime (336) are separate kinds. Neither equals ClockUpdated (399) or
    ''' TimeSynchronized (630).
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SetDate), GetType(My.Resources.EnumResource))>
    SetDate = 335
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SetTime), GetType(My.Resources.EnumResource))>
    SetTime = 336
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableAccessUser), GetType(My.Resources.EnumResource))>
    EnableAccessUser = 337
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableAccessUser), GetType(My.Resources.EnumResource))>
    DisableAccessUser = 338
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableMUnitUser), GetType(My.Resources.EnumResource))>
    EnableMUnitUser = 339
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableMUnitUser), GetType(My.Resources.EnumResource))>
    DisableMUnitUser = 340
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableServiceUser), GetType(My.Resources.EnumResource))>
    EnableServiceUser = 341
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableServiceUser), GetType(My.Resources.EnumResource))>
    DisableServiceUser = 342
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableGuest), GetType(My.Resources.EnumResource))>
    EnableGuest = 343
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableGuest), GetType(My.Resources.EnumResource))>
    DisableGuest = 344
    ''' <summary>
    ''' The member and its resource key both read EnableAllUSers. Visual Basic ignores case in
    ''' identifiers, so a member spelled EnableAllUsers could not be declared beside it, and
    ''' ToString returns the spelling declared here.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableAllUSers), GetType(My.Resources.EnumResource))>
    EnableAllUSers = 345
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableAllUsers), GetType(My.Resources.EnumResource))>
    DisableAllUsers = 346
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DeleteAllUsers), GetType(My.Resources.EnumResource))>
    DeleteAllUsers = 347
    ''' <summary>
    ''' DeleteAllUsers is 347 and this member is 350, so 348 and 349 have no member. Casting either
    ''' number gives a value with no name.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableLockoutMode), GetType(My.Resources.EnumResource))>
    EnableLockoutMode = 350
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableLockoutMode), GetType(My.Resources.EnumResource))>
    DisableLockoutMode = 351
    ''' <summary>
    ''' SetUnlockTime through SetPassageModeDuration take consecutive values from 352 to 358.
    ''' SetPassageModeDuration is separate from TimedPassageModeEnd (324) and
    ''' PrivilegedUserPassageMode (369).
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SetUnlockTime), GetType(My.Resources.EnumResource))>
    SetUnlockTime = 352
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SetTamperLimit), GetType(My.Resources.EnumResource))>
    SetTamperLimit = 353
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SetTamperPenalty), GetType(My.Resources.EnumResource))>
    SetTamperPenalty = 354
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ResetDefaults), GetType(My.Resources.EnumResource))>
    ResetDefaults = 355
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ManualDiagnostic), GetType(My.Resources.EnumResource))>
    ManualDiagnostic = 356
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SetBuzzerVolume), GetType(My.Resources.EnumResource))>
    SetBuzzerVolume = 357
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SetPassageModeDuration), GetType(My.Resources.EnumResource))>
    SetPassageModeDuration = 358
    <LocalizedDescription(NameOf(My.Resources.EnumResource.MasterComboChange), GetType(My.Resources.EnumResource))>
    MasterComboChange = 359
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EnableManager), GetType(My.Resources.EnumResource))>
    EnableManager = 360
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DisableManager), GetType(My.Resources.EnumResource))>
    DisableManager = 361
    ''' <summary>
    ''' ThumbturnPresent (362) comes before ThumbturnNotPresent (363). RFBoarddetected and
    ''' RFBoardnotdetected (392/393) keep the same order.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ThumbturnPresent), GetType(My.Resources.EnumResource))>
    ThumbturnPresent = 362
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ThumbturnNotPresent), GetType(My.Resources.EnumResource))>
    ThumbturnNotPresent = 363
    ''' <summary>
    ''' The four LockFunction kinds are consecutive from 364 to 367. The two LocksettoX kinds at 380
    ''' and 381 are separate values.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockFunctionEntryLock), GetType(My.Resources.EnumResource))>
    LockFunctionEntryLock = 364
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockFunctionFrontDoorLock), GetType(My.Resources.EnumResource))>
    LockFunctionFrontDoorLock = 365
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockFunctionApartmentCorridorLock), GetType(My.Resources.EnumResource))>
    LockFunctionApartmentCorridorLock = 366
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockFunctionPrivacyLock), GetType(My.Resources.EnumResource))>
    LockFunctionPrivacyLock = 367
    <LocalizedDescription(NameOf(My.Resources.EnumResource.BootloaderEntry), GetType(My.Resources.EnumResource))>
    BootloaderEntry = 368
    <LocalizedDescription(NameOf(My.Resources.EnumResource.PrivilegedUserPassageMode), GetType(My.Resources.EnumResource))>
    PrivilegedUserPassageMode = 369
    ''' <summary>
    ''' Latch holdback kinds are at 370, 371, 373, 374, 375, 378, 379 and 380, with swingbolt kinds
    ''' at 372, 376, 377 and 381 mixed in. Neither family forms a single range.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LatchHoldbackwithKey), GetType(My.Resources.EnumResource))>
    LatchHoldbackwithKey = 370
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LatchHoldbackOffwithKey), GetType(My.Resources.EnumResource))>
    LatchHoldbackOffwithKey = 371
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SwingboltmovedwithKey), GetType(My.Resources.EnumResource))>
    SwingboltmovedwithKey = 372
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LatchHoldbackEngageDisengageTimeout), GetType(My.Resources.EnumResource))>
    LatchHoldbackEngageDisengageTimeout = 373
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LatchHoldbackEngaged), GetType(My.Resources.EnumResource))>
    LatchHoldbackEngaged = 374
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LatchHoldbackDisengaged), GetType(My.Resources.EnumResource))>
    LatchHoldbackDisengaged = 375
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SwingboltEngageRetractTimeout), GetType(My.Resources.EnumResource))>
    SwingboltEngageRetractTimeout = 376
    <LocalizedDescription(NameOf(My.Resources.EnumResource.SwingboltMoved), GetType(My.Resources.EnumResource))>
    SwingboltMoved = 377
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LatchHoldbackEnabled), GetType(My.Resources.EnumResource))>
    LatchHoldbackEnabled = 378
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LatchHoldbackDisabled), GetType(My.Resources.EnumResource))>
    LatchHoldbackDisabled = 379
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LocksettoLatchHoldbackfunction), GetType(My.Resources.EnumResource))>
    LocksettoLatchHoldbackfunction = 380
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LocksettoSwingboltfunction), GetType(My.Resources.EnumResource))>
    LocksettoSwingboltfunction = 381
    ''' <summary>
    ''' The ZAC kinds run from 382 to 384: Entered first, then Accepted and Rejected as two separate
    ''' outcomes.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZACEntered), GetType(My.Resources.EnumResource))>
    ZACEntered = 382
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZACAccepted), GetType(My.Resources.EnumResource))>
    ZACAccepted = 383
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ZACRejected), GetType(My.Resources.EnumResource))>
    ZACRejected = 384
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockPaged), GetType(My.Resources.EnumResource))>
    LockPaged = 385
    ''' <summary>
    ''' Emergency kinds are Lockdown, Passage and Cancel here (386 to 388), but Cancel, Lockdown and
    ''' Passage for the keypad versions (403 to 405). Mapping between them gives Lockdown 386 to 404
    ''' and Passage 387 to 405 (+18 each), but Cancel 388 to 403 (+15).
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EmergencyLockdown), GetType(My.Resources.EnumResource))>
    EmergencyLockdown = 386
    <LocalizedDescription(NameOf(My.Resources.EnumResource.EmergencyPassage), GetType(My.Resources.EnumResource))>
    EmergencyPassage = 387
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CancelEmergency), GetType(My.Resources.EnumResource))>
    CancelEmergency = 388
    ''' <summary>
    ''' 389 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.IndividualLockdown), GetType(My.Resources.EnumResource))>
    IndividualLockdown = 390
    <LocalizedDescription(NameOf(My.Resources.EnumResource.CancelIndividualCommand), GetType(My.Resources.EnumResource))>
    CancelIndividualCommand = 391
    <LocalizedDescription(NameOf(My.Resources.EnumResource.RFBoarddetected), GetType(My.Resources.EnumResource))>
    RFBoarddetected = 392
    <LocalizedDescription(NameOf(My.Resources.EnumResource.RFBoardnotdetected), GetType(My.Resources.EnumResource))>
    RFBoardnotdetected = 393
    ''' <summary>
    ''' ConnectedtoNetwork (394) has no disconnected counterpart in this list. CCTVConnect and
    ''' CCTVDisconnect (642/643) are separate values.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ConnectedtoNetwork), GetType(My.Resources.EnumResource))>
    ConnectedtoNetwork = 394
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockProgramming), GetType(My.Resources.EnumResource))>
    LockProgramming = 395
    <LocalizedDescription(NameOf(My.Resources.EnumResource.Lockreprogramming), GetType(My.Resources.EnumResource))>
    Lockreprogramming = 396
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockDiagnostics), GetType(My.Resources.EnumResource))>
    LockDiagnostics = 397
    ''' <summary>
    ''' 398 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ClockUpdated), GetType(My.Resources.EnumResource))>
    ClockUpdated = 399
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockStatus), GetType(My.Resources.EnumResource))>
    LockStatus = 400
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockAudit), GetType(My.Resources.EnumResource))>
    LockAudit = 401
    <LocalizedDescription(NameOf(My.Resources.EnumResource.RemoteCommandfailed), GetType(My.Resources.EnumResource))>
    RemoteCommandfailed = 402
    <LocalizedDescription(NameOf(My.Resources.EnumResource.KeypadEmergencyCancel), GetType(My.Resources.EnumResource))>
    KeypadEmergencyCancel = 403
    <LocalizedDescription(NameOf(My.Resources.EnumResource.KeypadEmergencyLockdown), GetType(My.Resources.EnumResource))>
    KeypadEmergencyLockdown = 404
    <LocalizedDescription(NameOf(My.Resources.EnumResource.KeypadEmergencyPassage), GetType(My.Resources.EnumResource))>
    KeypadEmergencyPassage = 405
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ProgrammingDone), GetType(My.Resources.EnumResource))>
    ProgrammingDone = 406
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ProgrammingFailed), GetType(My.Resources.EnumResource))>
    ProgrammingFailed = 407
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AudituserhasnoProxCard), GetType(My.Resources.EnumResource))>
    AudituserhasnoProxCard = 408
    <LocalizedDescription(NameOf(My.Resources.EnumResource.WirelessEmergencynotSupported), GetType(My.Resources.EnumResource))>
    WirelessEmergencynotSupported = 409
    ''' <summary>
    ''' AccessDeniedIncorrectCredential (410) is the only member starting with AccessDenied between
    ''' 159 and 502.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedIncorrectCredential), GetType(My.Resources.EnumResource))>
    AccessDeniedIncorrectCredential = 410
    ''' <summary>
    ''' The file failure kinds fill 411 to 416 without a gap, so a range check from 411 to 416
    ''' matches exactly these six as long as the numbering stays as it is.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FileOpenFail), GetType(My.Resources.EnumResource))>
    FileOpenFail = 411
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FileCloseFail), GetType(My.Resources.EnumResource))>
    FileCloseFail = 412
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FileHeaderWriteFail), GetType(My.Resources.EnumResource))>
    FileHeaderWriteFail = 413
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FileRecordWriteFail), GetType(My.Resources.EnumResource))>
    FileRecordWriteFail = 414
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FileAddUserFail), GetType(My.Resources.EnumResource))>
    FileAddUserFail = 415
    <LocalizedDescription(NameOf(My.Resources.EnumResource.FileDeleteUserFail), GetType(My.Resources.EnumResource))>
    FileDeleteUserFail = 416
    <LocalizedDescription(NameOf(My.Resources.EnumResource.OTAUnknownCommand), GetType(My.Resources.EnumResource))>
    OTAUnknownCommand = 417
    <LocalizedDescription(NameOf(My.Resources.EnumResource.InvalidLRC), GetType(My.Resources.EnumResource))>
    InvalidLRC = 418
    ''' <summary>
    ''' LockEventUnknown (419) is separate from Unknown (529). Code that checks for one does not
    ''' catch the other.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.LockEventUnknown), GetType(My.Resources.EnumResource))>
    LockEventUnknown = 419
    <LocalizedDescription(NameOf(My.Resources.EnumResource.OpenedfromInside), GetType(My.Resources.EnumResource))>
    OpenedfromInside = 420
    ''' <summary>
    ''' 421 and 422 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ResidentLockoutModeEnabled), GetType(My.Resources.EnumResource))>
    ResidentLockoutModeEnabled = 423
    ''' <summary>
    ''' ResidentLockoutModeEnabled and ResidentLockoutModeDisabled (423/424) are separate from
    ''' EnableLockoutMode and DisableLockoutMode (350/351).
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ResidentLockoutModeDisabled), GetType(My.Resources.EnumResource))>
    ResidentLockoutModeDisabled = 424
    ''' <summary>
    ''' 425 to 427 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TemporaryCardCancelled), GetType(My.Resources.EnumResource))>
    TemporaryCardCancelled = 428
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TemporaryCardCancelFailed), GetType(My.Resources.EnumResource))>
    TemporaryCardCancelFailed = 429
    ''' <summary>
    ''' 430 to 501 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessGrantedOnFacilityCode), GetType(My.Resources.EnumResource))>
    AccessGrantedOnFacilityCode = 502
    ''' <summary>
    ''' The grant at 502 is followed directly by the denials from 503 to 508. UnknownCard (561) and
    ''' UnknownOrExpiredCard (559) are not named AccessDenied and fall outside that run.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedInvalidCard), GetType(My.Resources.EnumResource))>
    AccessDeniedInvalidCard = 503
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedInvalidIssueCode), GetType(My.Resources.EnumResource))>
    AccessDeniedInvalidIssueCode = 504
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedLowBattery), GetType(My.Resources.EnumResource))>
    AccessDeniedLowBattery = 505
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedInvalidCardFormat), GetType(My.Resources.EnumResource))>
    AccessDeniedInvalidCardFormat = 506
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedCountExceeded), GetType(My.Resources.EnumResource))>
    AccessDeniedCountExceeded = 507
    ''' <summary>
    ''' AccessGrantedOnFacilityCode (502), AccessDeniedInvalidFacilityCode (508) and
    ''' ModeFacilityCode (514) are three separate kinds.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedInvalidFacilityCode), GetType(My.Resources.EnumResource))>
    AccessDeniedInvalidFacilityCode = 508
    ''' <summary>
    ''' 509 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedUseLimitExceeded), GetType(My.Resources.EnumResource))>
    AccessDeniedUseLimitExceeded = 510
    ''' <summary>
    ''' 511 has no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedTimeoutExceededNoSecondCard), GetType(My.Resources.EnumResource))>
    AccessDeniedTimeoutExceededNoSecondCard = 512
    <LocalizedDescription(NameOf(My.Resources.EnumResource.AccessDeniedInvalidPIN), GetType(My.Resources.EnumResource))>
    AccessDeniedInvalidPIN = 513
    ''' <summary>
    ''' The reader mode kinds are 514 to 518 and 524/525. ReaderReset through TransferDiagnostics
    ''' (519 to 523) sit between them, so a range test from 514 to 525 would take in these five
    ''' non-mode values as well.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ModeFacilityCode), GetType(My.Resources.EnumResource))>
    ModeFacilityCode = 514
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ModeCardOnly), GetType(My.Resources.EnumResource))>
    ModeCardOnly = 515
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ModeFirstCardUnlocked), GetType(My.Resources.EnumResource))>
    ModeFirstCardUnlocked = 516
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ModeUnlocked), GetType(My.Resources.EnumResource))>
    ModeUnlocked = 517
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ModeLocked), GetType(My.Resources.EnumResource))>
    ModeLocked = 518
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ReaderReset), GetType(My.Resources.EnumResource))>
    ReaderReset = 519
    <LocalizedDescription(NameOf(My.Resources.EnumResource.KeyOverride), GetType(My.Resources.EnumResource))>
    KeyOverride = 520
    ''' <summary>
    ''' TransferPDAToLock, TransferHistory and TransferDiagnostics are consecutive from 521 to 523.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TransferPDAToLock), GetType(My.Resources.EnumResource))>
    TransferPDAToLock = 521
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TransferHistory), GetType(My.Resources.EnumResource))>
    TransferHistory = 522
    <LocalizedDescription(NameOf(My.Resources.EnumResource.TransferDiagnostics), GetType(My.Resources.EnumResource))>
    TransferDiagnostics = 523
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ModeCardAndPIN), GetType(My.Resources.EnumResource))>
    ModeCardAndPIN = 524
    <LocalizedDescription(NameOf(My.Resources.EnumResource.ModeCardOrPIN), GetType(My.Resources.EnumResource))>
    ModeCardOrPIN = 525
    <LocalizedDescription(NameOf(My.Resources.EnumResource.DoorOpen), GetType(My.Resources.EnumResource))>
    DoorOpen = 526
    ''' <summary>
    ''' 527 and 528 have no member. Unknown is an ordinary member with value 529. It is not the
    ''' default of the type, which stays 0, so an uninitialised value does not read as Unknown.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.Unknown), GetType(My.Resources.EnumResource))>
    Unknown = 529
    ''' <summary>
    ''' 530 to 549 have no member.
    ''' </summary>
    <LocalizedDescription(NameOf(My.Resources.EnumResource.HTTPSettingsChanged), GetType(My.Resources.EnumResource))>
    HTTPSettingsChanged = 550
    ''' <summary>
    ''' 551 on: the kinds the transaction report's quick actions select (granted, denied, alarm,
    ''' administrative, CCTV and door groups).
    ''' </summary>
    ReaderDisabledAfterFailedAttempts = 551
    ''' <summary>
    ''' 552 has no member, so the numbering jumps from 551 to 553. From here to the end no member
    ''' carries LocalizedDescription, so no EnumResource key is attached to these values and NameOf
    ''' checks none for them.
    ''' </summary>
    InvalidLevel = 553
    ''' <summary>
    ''' Denial kinds in this block are 554, 555, 556, 558, 562, 566, 568, 569, 571, 572, 574 and
    ''' 575, plus RequestToExitWithAccessDenied (577). None of them is in the denial list given at
    ''' AccessDenied, so a test built from that list does not match them.
    ''' </summary>
    AccessDeniedContingencyLockdown = 554
    AccessDeniedLockdown = 555
    ''' <summary>
    ''' AccessDeniedAreaAlreadyEntered (556) and AccessDeniedAreaNotPreviouslyEntered (571) are 15
    ''' apart. Code that handles one area-entry denial has to name both members to cover both.
    ''' </summary>
    AccessDeniedAreaAlreadyEntered = 556
    ''' <summary>
    ''' InvalidLevel (553), InvalidHolidayGroup (557), InvalidReaderMode (570) and
    ''' InvalidPriviledgeGroup (573) share the Invalid prefix with InvalidCardKeypadCode (39) and
    ''' InvalidLRC (418). None of these starts with AccessDenied.
    ''' </summary>
    InvalidHolidayGroup = 557
    ''' <summary>
    ''' AccessDeniedReaderInterlockActive (558) and AccessDeniedDoorInterlockActive (569) are
    ''' separate values. A test for an interlock denial has to list both.
    ''' </summary>
    AccessDeniedReaderInterlockActive = 558
    ''' <summary>
    ''' UnknownOrExpiredCard (559) and UnknownCard (561) are separate values, and neither equals
    ''' Unknown (529) or LockEventUnknown (419). The number between them, 560, is
    ''' ReaderDisabledViaHost.
    ''' </summary>
    UnknownOrExpiredCard = 559
    ReaderDisabledViaHost = 560
    UnknownCard = 561
    AccessDeniedUserCodeAndCredential = 562
    ''' <summary>
    ''' AccessAreaIsLocked (563) does not start with AccessDenied, while
    ''' AccessDeniedScheduledAreaIsLocked (572) does, so a selection by that prefix treats the two
    ''' differently.
    ''' </summary>
    AccessAreaIsLocked = 563
    ''' <summary>
    ''' Operator sign-in appears as Logon (578), OperatorLoggedIn (587), OperatorLoggedOut (588) and
    ''' the failures at 564 and 565. Each is a separate value.
    ''' </summary>
    LogonInvalidOperatorCode = 564
    LogonFailureDurressPinEntered = 565
    ''' <summary>
    ''' AccessDeniedEscortRequired is 566 and the next member is 568, so 567 has no member.
    ''' </summary>
    AccessDeniedEscortRequired = 566
    AccessDeniedAfterRequestToExitHasPreviouslyBeenImplemented = 568
    AccessDeniedDoorInterlockActive = 569
    InvalidReaderMode = 570
    AccessDeniedAreaNotPreviouslyEntered = 571
    AccessDeniedScheduledAreaIsLocked = 572
    InvalidPriviledgeGroup = 573
    AccessDeniedReaderInDirectionLockoutState = 574
    AccessDeniedAreaCapacityAtMaximum = 575
    ''' <summary>
    ''' RequestToExitWithAccessAllowed (576) and RequestToExitWithAccessDenied (577) are adjacent
    ''' with the allowed kind first. Neither is in the grant or denial lists given at the top, and
    ''' ExitGranted (650) is a further separate value.
    ''' </summary>
    RequestToExitWithAccessAllowed = 576
    RequestToExitWithAccessDenied = 577
    Logon = 578
    DoorOpensAfterValidAccess = 579
    ''' <summary>
    ''' DoorModeChangedSecure (580) comes before DoorModeChangedUnsecure (581). The FloorSecured and
    ''' FloorUnsecured kinds from 56 to 59 are separate values.
    ''' </summary>
    DoorModeChangedSecure = 580
    DoorModeChangedUnsecure = 581
    ''' <summary>
    ''' ArmedWithViolations, ArmedWithoutViolations, Disarmed and ResetViolations are consecutive
    ''' from 582 to 585. Disarmed here is separate from AreaDisarmed (169) and PartitionDisarmed
    ''' (120).
    ''' </summary>
    ArmedWithViolations = 582
    ArmedWithoutViolations = 583
    Disarmed = 584
    ResetViolations = 585
    ''' <summary>
    ''' Cleared (586) is a value of its own. It does not equal AlarmCleared (3) or any other member
    ''' whose name ends in Cleared, and a comparison against it matches none of them.
    ''' </summary>
    Cleared = 586
    OperatorLoggedIn = 587
    OperatorLoggedOut = 588
    ''' <summary>
    ''' The Added/Deleted/Changed groups do not share one order. Card (589 to 591), Door (600 to
    ''' 602), Group (610 to 612) and ACU (632 to 634) put Changed last, while Schedule (597 to 599)
    ''' and Operator (614 to 616) put it in the middle, so Changed cannot be found from Added by a
    ''' fixed offset.
    ''' </summary>
    CardAdded = 589
    CardDeleted = 590
    CardChanged = 591
    CardsDownloaded = 592
    ''' <summary>
    ''' AccessLevelChanged is at 613, not next to AccessLevelAdded (593) and AccessLevelDeleted
    ''' (594).
    ''' </summary>
    AccessLevelAdded = 593
    AccessLevelDeleted = 594
    HolidayAdded = 595
    HolidayDeleted = 596
    ScheduleAdded = 597
    ScheduleChanged = 598
    ScheduleDeleted = 599
    DoorAdded = 600
    DoorDeleted = 601
    DoorChanged = 602
    DoorCommanded = 603
    ''' <summary>
    ''' InputAdded/InputDeleted (604/605), OutputAdded/OutputDeleted (606/607),
    ''' AreaAdded/AreaDeleted (608/609), ElevatorAdded/ElevatorDeleted (636/637) and
    ''' SiteAdded/SiteDeleted (638/639) have no Changed member.
    ''' </summary>
    InputAdded = 604
    InputDeleted = 605
    OutputAdded = 606
    OutputDeleted = 607
    AreaAdded = 608
    AreaDeleted = 609
    GroupAdded = 610
    GroupDeleted = 611
    GroupChanged = 612
    AccessLevelChanged = 613
    OperatorAdded = 614
    OperatorChanged = 615
    OperatorDeleted = 616
    PasswordChanged = 617
    ''' <summary>
    ''' DoorCommanded (603), PointCommanded (618), AreaCommanded (619) and ACUOutputCommand (622)
    ''' are separate values, and the Commanded members are not contiguous.
    ''' </summary>
    PointCommanded = 618
    AreaCommanded = 619
    ''' <summary>
    ''' PointSchedule (620) and AreaSchedule (621) are separate from ScheduleAdded, ScheduleChanged
    ''' and ScheduleDeleted (597 to 599).
    ''' </summary>
    PointSchedule = 620
    AreaSchedule = 621
    ACUOutputCommand = 622
    ACUDownloaded = 623
    ''' <summary>
    ''' DatabaseBackup (624) comes before DatabaseRestore (625). ReportGenerated and ReportPrinted
    ''' (626/627) and CardPrinted (640) are separate kinds.
    ''' </summary>
    DatabaseBackup = 624
    DatabaseRestore = 625
    ReportGenerated = 626
    ReportPrinted = 627
    ''' <summary>
    ''' SystemSettingsChanged (628), SiteSettingsChanged (629) and HTTPSettingsChanged (550) are
    ''' three different values.
    ''' </summary>
    SystemSettingsChanged = 628
    SiteSettingsChanged = 629
    TimeSynchronized = 630
    ''' <summary>
    ''' AlarmAcknowledged (631) and AlarmReset (635) are four apart, with the ACU
    ''' Added/Deleted/Changed values from 632 to 634 between them.
    ''' </summary>
    AlarmAcknowledged = 631
    ACUAdded = 632
    ACUDeleted = 633
    ACUChanged = 634
    AlarmReset = 635
    ElevatorAdded = 636
    ElevatorDeleted = 637
    SiteAdded = 638
    SiteDeleted = 639
    CardPrinted = 640
    FirmwareUpdated = 641
    ''' <summary>
    ''' CCTVConnect (642) comes before CCTVDisconnect (643), adjacent.
    ''' </summary>
    CCTVConnect = 642
    CCTVDisconnect = 643
    ''' <summary>
    ''' DoorForced is 644 and the next member, DoorUnlocked, is 646, so 645 has no member.
    ''' </summary>
    DoorForced = 644
    DoorUnlocked = 646
    DoorLocked = 647
    DoorHeldRestored = 648
    InfoBits = 649
    ''' <summary>
    ''' ExitGranted (650) is the highest value. A new member must take an unused number, because
    ''' reusing one gives two names the same value, and ToString then returns only one of them, with
    ''' no guarantee which.
    ''' </summary>
    ExitGranted = 650
End Enum
End Namespace
