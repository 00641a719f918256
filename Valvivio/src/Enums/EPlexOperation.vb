Namespace Enums
    ''' <summary>
    ''' Only the first four members are numbered by hand; each later one is the previous value plus
    ''' one. Together they run unbroken from 72 (&amp;H48) to 124 (&amp;H7C), so inserting or moving
    ''' a member shifts every number after it. Nothing is 0, so an unset EPlexOperation variable
    ''' names no operation.
    ''' </summary>
    Public Enum EPlexOperation
        ''' <summary>
        ''' Join on and join off are adjacent at 72 (&amp;H48) and 73 (&amp;H49), and the network
        ''' destroy command follows at 74 (&amp;H4A).
        ''' </summary>
        <LocalizedDescription("RFboardJoinON", GetType(My.Resources.EnumResource))>
        RFboardJoinON = &H48
        <LocalizedDescription("RFboardJoinOff", GetType(My.Resources.EnumResource))>
        RFboardJoinOff = &H49
        <LocalizedDescription("RFboardDestroyNetwork", GetType(My.Resources.EnumResource))>
        RFboardDestroyNetwork = &H4A
        ''' <summary>
        ''' ProgramLock, 75 (&amp;H4B), is the last hand-numbered member, and the value of every
        ''' member below depends on it.
        ''' </summary>
        <LocalizedDescription("ProgramLock", GetType(My.Resources.EnumResource))>
        ProgramLock = &H4B
        ''' <summary>
        ''' Implicitly 76, one above ProgramLock (&amp;H4B = 75).
        ''' </summary>
        <LocalizedDescription("GetLockStatus", GetType(My.Resources.EnumResource))>
        GetLockStatus
        ''' <summary>
        ''' The individual unlock, lockdown, passage and cancel commands take 77 to 80 (&amp;H4D to
        ''' &amp;H50), and the KeyPad block repeats them in the same order.
        ''' </summary>
        <LocalizedDescription("IndividualUnlock", GetType(My.Resources.EnumResource))>
        IndividualUnlock
        <LocalizedDescription("IndividualLockdown", GetType(My.Resources.EnumResource))>
        IndividualLockdown
        <LocalizedDescription("IndividualPassage", GetType(My.Resources.EnumResource))>
        IndividualPassage
        <LocalizedDescription("IndividualPassageOrLockdownCancel", GetType(My.Resources.EnumResource))>
        IndividualPassageOrLockdownCancel
        ''' <summary>
        ''' The description key is spelled "EmergencyLockdown", not the member name.
        ''' </summary>
        <LocalizedDescription("EmergencyLockdown", GetType(My.Resources.EnumResource))>
        EmergencyLockDown
        ''' <summary>
        ''' EmergencyPassage and EmergencyNormal are 82 and 83, right after EmergencyLockDown at 81,
        ''' and the three emergency modes keep that order in the KeyPad block.
        ''' </summary>
        <LocalizedDescription("EmergencyPassage", GetType(My.Resources.EnumResource))>
        EmergencyPassage
        <LocalizedDescription("EmergencyNormal", GetType(My.Resources.EnumResource))>
        EmergencyNormal
        ''' <summary>
        ''' SetDateTime is 84 (&amp;H54), PageLock is 85 and GetLockAudit is 86.
        ''' </summary>
        <LocalizedDescription("SetDateTime", GetType(My.Resources.EnumResource))>
        SetDateTime
        <LocalizedDescription("PageLock", GetType(My.Resources.EnumResource))>
        PageLock
        <LocalizedDescription("GetLockAudit", GetType(My.Resources.EnumResource))>
        GetLockAudit
        ''' <summary>
        ''' The reboot and factory reset commands run from 87 to 90, with gateway before router in
        ''' each pair. ResetToFactoryRouter at 90 sits just below the KeyPad block.
        ''' </summary>
        <LocalizedDescription("RebootGateway", GetType(My.Resources.EnumResource))>
        RebootGateway
        <LocalizedDescription("RebootRouter", GetType(My.Resources.EnumResource))>
        RebootRouter
        <LocalizedDescription("ResetToFactoryGateway", GetType(My.Resources.EnumResource))>
        ResetToFactoryGateway
        <LocalizedDescription("ResetToFactoryRouter", GetType(My.Resources.EnumResource))>
        ResetToFactoryRouter
        ''' <summary>
        ''' Implicitly 91. Each KeyPad member is 14 above its plain counterpart, for example
        ''' IndividualUnlock 77 and KeyPadIndividualUnlock 91.
        ''' </summary>
        <LocalizedDescription("KeyPadIndividualUnlock", GetType(My.Resources.EnumResource))>
        KeyPadIndividualUnlock
        ''' <summary>
        ''' KeyPadIndividualLockdown through KeyPadIndividualPassageOrLockdownCancel are 92 to 94,
        ''' matching 78 to 80 in the plain block.
        ''' </summary>
        <LocalizedDescription("KeyPadIndividualLockdown", GetType(My.Resources.EnumResource))>
        KeyPadIndividualLockdown
        <LocalizedDescription("KeyPadIndividualPassage", GetType(My.Resources.EnumResource))>
        KeyPadIndividualPassage
        <LocalizedDescription("KeyPadIndividualPassageOrLockdownCancel", GetType(My.Resources.EnumResource))>
        KeyPadIndividualPassageOrLockdownCancel
        ''' <summary>
        ''' KeyPadEmergencyLockDown is 95, 14 above EmergencyLockDown (81). Its description key
        ''' keeps the capital D, unlike the plain member's key.
        ''' </summary>
        <LocalizedDescription("KeyPadEmergencyLockDown", GetType(My.Resources.EnumResource))>
        KeyPadEmergencyLockDown
        <LocalizedDescription("KeyPadEmergencyPassage", GetType(My.Resources.EnumResource))>
        KeyPadEmergencyPassage
        <LocalizedDescription("KeyPadEmergencyNormal", GetType(My.Resources.EnumResource))>
        KeyPadEmergencyNormal
        ''' <summary>
        ''' PutLockOutOfService follows KeyPadEmergencyNormal (97) at 98 (&amp;H62), and the offset
        ''' of 14 ends with the KeyPad block.
        ''' </summary>
        <LocalizedDescription("PutLockOutOfService", GetType(My.Resources.EnumResource))>
        PutLockOutOfService
        ''' <summary>
        ''' The rename commands take 99 and 100, gateway first.
        ''' </summary>
        <LocalizedDescription("RenameGateway", GetType(My.Resources.EnumResource))>
        RenameGateway
        <LocalizedDescription("RenameRouter", GetType(My.Resources.EnumResource))>
        RenameRouter
        ''' <summary>
        ''' ConvertGatewayToRouter and ConvertRouterToGateway are 101 and 102, and
        ''' ConvertRouterToGateway is the last member before the identity requests.
        ''' </summary>
        <LocalizedDescription("ConvertGatewayToRouter", GetType(My.Resources.EnumResource))>
        ConvertGatewayToRouter
        <LocalizedDescription("ConvertRouterToGateway", GetType(My.Resources.EnumResource))>
        ConvertRouterToGateway
        ''' <summary>
        ''' The identity requests take 103 to 106 and the status requests 107 to 110, both in
        ''' gateway, routers, locks, all order.
        ''' </summary>
        <LocalizedDescription("RequestIdentityoftheGateway", GetType(My.Resources.EnumResource))>
        RequestIdentityoftheGateway
        <LocalizedDescription("RequestIdentityoftheRouters", GetType(My.Resources.EnumResource))>
        RequestIdentityoftheRouters
        <LocalizedDescription("RequestIdentityoftheLocks", GetType(My.Resources.EnumResource))>
        RequestIdentityoftheLocks
        <LocalizedDescription("RequestIdentityofalltheDevices", GetType(My.Resources.EnumResource))>
        RequestIdentityofalltheDevices
        ''' <summary>
        ''' RequestStatusoftheGateway at 107 is 4 above RequestIdentityoftheGateway (103). Each
        ''' status request sits 4 above its identity counterpart, which puts
        ''' RequestStatusofalltheDevices at 110.
        ''' </summary>
        <LocalizedDescription("RequestStatusoftheGateway", GetType(My.Resources.EnumResource))>
        RequestStatusoftheGateway
        <LocalizedDescription("RequestStatusoftheRouters", GetType(My.Resources.EnumResource))>
        RequestStatusoftheRouters
        <LocalizedDescription("RequestStatusoftheLocks", GetType(My.Resources.EnumResource))>
        RequestStatusoftheLocks
        <LocalizedDescription("RequestStatusofalltheDevices", GetType(My.Resources.EnumResource))>
        RequestStatusofalltheDevices
        ''' <summary>
        ''' RequestRSSI is 111 (&amp;H6F), directly after the status requests, and
        ''' RequestIdentityStatusandRSSI is 112.
        ''' </summary>
        <LocalizedDescription("RequestRSSI", GetType(My.Resources.EnumResource))>
        RequestRSSI
        <LocalizedDescription("RequestIdentityStatusandRSSI", GetType(My.Resources.EnumResource))>
        RequestIdentityStatusandRSSI
        ''' <summary>
        ''' RequestLockProgrammingReadyStatus is 113 and ChangeZigbeeChannel is 114 (&amp;H72).
        ''' </summary>
        <LocalizedDescription("RequestLockProgrammingReadyStatus", GetType(My.Resources.EnumResource))>
        RequestLockProgrammingReadyStatus
        <LocalizedDescription("ChangeZigbeeChannel", GetType(My.Resources.EnumResource))>
        ChangeZigbeeChannel
        ''' <summary>
        ''' The time zone commands take 115 to 120 for add, update and delete, each with its zone
        ''' member before its line member; for example, UpdateTimeZone is 117 and UpdateTimeZoneLine
        ''' is 118.
        ''' </summary>
        <LocalizedDescription("AddTimeZone", GetType(My.Resources.EnumResource))>
        AddTimeZone
        <LocalizedDescription("AddTimeZoneLine", GetType(My.Resources.EnumResource))>
        AddTimeZoneLine
        <LocalizedDescription("UpdateTimeZone", GetType(My.Resources.EnumResource))>
        UpdateTimeZone
        <LocalizedDescription("UpdateTimeZoneLine", GetType(My.Resources.EnumResource))>
        UpdateTimeZoneLine
        ''' <summary>
        ''' DeleteTimeZone is 119 and DeleteTimeZoneLine is 120 (&amp;H78).
        ''' </summary>
        <LocalizedDescription("DeleteTimeZone", GetType(My.Resources.EnumResource))>
        DeleteTimeZone
        <LocalizedDescription("DeleteTimeZoneLine", GetType(My.Resources.EnumResource))>
        DeleteTimeZoneLine
        ''' <summary>
        ''' RequestCancelTemporaryCard is 121 (&amp;H79) and AcknowledgeDoorAlarm is 122.
        ''' </summary>
        <LocalizedDescription("RequestCancelTemporaryCard", GetType(My.Resources.EnumResource))>
        RequestCancelTemporaryCard
        <LocalizedDescription("AcknowledgeDoorAlarm", GetType(My.Resources.EnumResource))>
        AcknowledgeDoorAlarm
        ''' <summary>
        ''' RequestFirmwareUpgrade is 123 (&amp;H7B), one below the closing GatewayConfiguration.
        ''' </summary>
        <LocalizedDescription("RequestFirmwareUpgrade", GetType(My.Resources.EnumResource))>
        RequestFirmwareUpgrade
        ''' <summary>
        ''' Implicitly 124 (&amp;H7C), the last number in the run.
        ''' </summary>
        <LocalizedDescription("GatewayConfiguration", GetType(My.Resources.EnumResource))>
        GatewayConfiguration
    End Enum
End Namespace
