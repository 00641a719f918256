Namespace Enums
    ''' <summary>
    ''' Every code is set by hand and the numbers skip (6 to 8, 13, 18 to 21, 31 to 38 and more).
    ''' Each number stays tied to its event, so adding a member never shifts the others, but
    ''' changing a value changes what an already recorded code means. Each description key equals
    ''' the member name. The "AccessDenied" key is also used by EPlexOperationStatus.AccessDenied,
    ''' so editing that resource text changes both.
    ''' </summary>
    Public Enum DoorTransactions
        <LocalizedDescription("AccessGranted", GetType(My.Resources.EnumResource))>
        AccessGranted = 1 'Transaction code when access is granted.
        <LocalizedDescription("AccessDenied", GetType(My.Resources.EnumResource))>
        AccessDenied = 2 'Transaction code when access is denied.
        <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))>
        AlarmCleared = 3 'Transaction code when an alarmed output is reset.
        <LocalizedDescription("AlarmTripped", GetType(My.Resources.EnumResource))>
        AlarmTripped = 4 'Transaction code when an alarmed input is tripped.
        <LocalizedDescription("AlarmDuress", GetType(My.Resources.EnumResource))>
        AlarmDuress = 5 'Transaction code when a duress situation has been identified.
        <LocalizedDescription("DoorClosed", GetType(My.Resources.EnumResource))>
        DoorClosed = 9 'Transaction code when a door has been closed.
        <LocalizedDescription("DoorHeldOpen", GetType(My.Resources.EnumResource))>
        DoorHeldOpen = 10 'Transaction code when a door has been held open too long.
        <LocalizedDescription("DoorLockedManual", GetType(My.Resources.EnumResource))>
        DoorLockedManual = 11 'Transaction code when a door has been manually locked.
        <LocalizedDescription("DoorUnlockedManual", GetType(My.Resources.EnumResource))>
        DoorUnlockedManual = 12 'Transaction code when a door has been manually unlocked.
        <LocalizedDescription("TroubleOpen", GetType(My.Resources.EnumResource))>
        TroubleOpen = 14 'Transaction code when the end of line resistor is reading open.
        <LocalizedDescription("TroubleShort", GetType(My.Resources.EnumResource))>
        TroubleShort = 15 'Transaction code when the end of line resistor is reading short.
        <LocalizedDescription("DoorLockedAuto", GetType(My.Resources.EnumResource))>
        DoorLockedAuto = 16 'Transaction code when a door has been automatically locked.
        <LocalizedDescription("DoorUnlockedAuto", GetType(My.Resources.EnumResource))>
        DoorUnlockedAuto = 17 'Transaction code when a door has been automatically unlocked.
        <LocalizedDescription("TimedUnlockOn", GetType(My.Resources.EnumResource))>
        TimedUnlockOn = 22 'Transaction code when a door is in the process of being timed unlocked.
        ''' <summary>
        ''' Closes the pair opened by TimedUnlockOn; the two codes are consecutive, 22 and 23.
        ''' </summary>
        <LocalizedDescription("TimedUnlockOff", GetType(My.Resources.EnumResource))>
        TimedUnlockOff = 23
        <LocalizedDescription("AccessGrantedwithIOUnsecured", GetType(My.Resources.EnumResource))>
        AccessGrantedwithIOUnsecured = 24
        <LocalizedDescription("AccessGrantedwithIOSecured", GetType(My.Resources.EnumResource))>
        AccessGrantedwithIOSecured = 25
        ''' <summary>
        ''' Codes 26 to 30 each name one specific reason for a denial, unlike the general
        ''' AccessDenied (2).
        ''' </summary>
        <LocalizedDescription("AccessDeniedCardNotInACU", GetType(My.Resources.EnumResource))>
        AccessDeniedCardNotInACU = 26
        <LocalizedDescription("AccessDeniedTimeZoneViolation", GetType(My.Resources.EnumResource))>
        AccessDeniedTimeZoneViolation = 27
        <LocalizedDescription("AccessDeniedDoorViolation", GetType(My.Resources.EnumResource))>
        AccessDeniedDoorViolation = 28
        <LocalizedDescription("AccessDeniedCardArchived", GetType(My.Resources.EnumResource))>
        AccessDeniedCardArchived = 29
        <LocalizedDescription("AccessDeniedAntipassback", GetType(My.Resources.EnumResource))>
        AccessDeniedAntipassback = 30
        <LocalizedDescription("InvalidCardKeypadCode", GetType(My.Resources.EnumResource))>
        InvalidCardKeypadCode = 39 'Transaction code when an invalid keypad code has been entered.
        <LocalizedDescription("RTEDoorOpen", GetType(My.Resources.EnumResource))>
        RTEDoorOpen = 46 'Transaction code when a Door request to exit scenario has been initiated.
        ''' <summary>
        ''' 61 records entry allowed despite an antipassback violation; the denial for the same
        ''' violation is 30.
        ''' </summary>
        <LocalizedDescription("AccessGrantedwithAntipassbackViolation", GetType(My.Resources.EnumResource))>
        AccessGrantedwithAntipassbackViolation = 61 'Transaction code when access is granted (with an antipassback violation).
        ''' <summary>
        ''' Codes 79 to 83 form the dual-custody group; 84 and 85 follow straight on, so the group
        ''' has no free number left beside it.
        ''' </summary>
        <LocalizedDescription("AccessGrantedDualCustody", GetType(My.Resources.EnumResource))>
        AccessGrantedDualCustody = 79
        <LocalizedDescription("AccessGrantedDualCustodyWaiting", GetType(My.Resources.EnumResource))>
        AccessGrantedDualCustodyWaiting = 80
        <LocalizedDescription("AccessDeniedDualCustodyMismatch", GetType(My.Resources.EnumResource))>
        AccessDeniedDualCustodyMismatch = 81
        <LocalizedDescription("AccessDeniedDualCustodyTimeout", GetType(My.Resources.EnumResource))>
        AccessDeniedDualCustodyTimeout = 82
        <LocalizedDescription("AccessDeniedDualCustodyInvalid", GetType(My.Resources.EnumResource))>
        AccessDeniedDualCustodyInvalid = 83
        <LocalizedDescription("AccessDeniedLockdownOverride", GetType(My.Resources.EnumResource))>
        AccessDeniedLockdownOverride = 84
        <LocalizedDescription("AccessDeniedCardDisabled", GetType(My.Resources.EnumResource))>
        AccessDeniedCardDisabled = 85
        ''' <summary>
        ''' 158 stands far from the rest; 86 to 157 are unused here.
        ''' </summary>
        <LocalizedDescription("AccessDeniedCardInactive", GetType(My.Resources.EnumResource))>
        AccessDeniedCardInactive = 158
    End Enum
End Namespace
