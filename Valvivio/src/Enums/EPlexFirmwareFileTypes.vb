Namespace Enums
    ''' <summary>
    ''' Numbers are explicit and jump from 6 to 100, so adding a member cannot shift an existing
    ''' value.
    ''' </summary>
    Public Enum EPlexFirmwareFileTypes
        ''' <summary>
        ''' No member is 0, so an unset EPlexFirmwareFileTypes variable names no file type. Every
        ''' description key in this enum matches its member name.
        ''' </summary>
        <LocalizedDescription("AVRFirmware", GetType(My.Resources.EnumResource))>
        AVRFirmware = 1
        <LocalizedDescription("AVRBootFirmware", GetType(My.Resources.EnumResource))>
        AVRBootFirmware = 2
        <LocalizedDescription("EmberFirmware", GetType(My.Resources.EnumResource))>
        EmberFirmware = 3
        <LocalizedDescription("LockFirmware", GetType(My.Resources.EnumResource))>
        LockFirmware = 4
        <LocalizedDescription("LockBootFirmware", GetType(My.Resources.EnumResource))>
        LockBootFirmware = 5
        <LocalizedDescription("GatewayFirmware", GetType(My.Resources.EnumResource))>
        GatewayFirmware = 6
        ''' <summary>
        ''' GatewayBootFirmware is the only member between 6 and 104, so 101 to 103 are unused.
        ''' </summary>
        <LocalizedDescription("GatewayBootFirmware", GetType(My.Resources.EnumResource))>
        GatewayBootFirmware = 100
        ''' <summary>
        ''' 104 and 105 sit 100 above LockFirmware (4) and LockBootFirmware (5), the same offset the
        ''' ENCn_ families use.
        ''' </summary>
        <LocalizedDescription("LockFirmware7900", GetType(My.Resources.EnumResource))>
        LockFirmware7900 = 104
        <LocalizedDescription("LockBootFirmware7900", GetType(My.Resources.EnumResource))>
        LockBootFirmware7900 = 105
        ''' <summary>
        ''' From here the values run from 106 to 114 with no gaps, one member per line.
        ''' </summary>
        <LocalizedDescription("SN3000_MainNios", GetType(My.Resources.EnumResource))> SN3000_MainNios = 106
        ''' <summary>
        ''' Names that also appear in EPlexFirmwareFamilyTypes have different numbers here. Plexor
        ''' is 107 here but 106 there, SECard is 111 against 108, and Rosslare is 113 against 109,
        ''' so a value cannot be carried from one enum to the other by number.
        ''' </summary>
        <LocalizedDescription("Plexor", GetType(My.Resources.EnumResource))> Plexor = 107
        <LocalizedDescription("EPlexMainNios", GetType(My.Resources.EnumResource))> EPlexMainNios = 108
        <LocalizedDescription("EPlexSerialNios", GetType(My.Resources.EnumResource))> EPlexSerialNios = 109
        <LocalizedDescription("EPlexPhotoNios", GetType(My.Resources.EnumResource))> EPlexPhotoNios = 110
        <LocalizedDescription("SECard", GetType(My.Resources.EnumResource))> SECard = 111
        <LocalizedDescription("NFUpdate", GetType(My.Resources.EnumResource))> NFUpdate = 112
        <LocalizedDescription("Rosslare", GetType(My.Resources.EnumResource))> Rosslare = 113
        ''' <summary>
        ''' At 114 this is the highest value, one above Rosslare (113).
        ''' </summary>
        <LocalizedDescription("RosslareWithBootloader", GetType(My.Resources.EnumResource))> RosslareWithBootloader = 114
    End Enum
End Namespace
