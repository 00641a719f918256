' Firmware family codes, with the ENCn members placed from 100 upward.
Namespace Enums
    Public Enum EPlexFirmwareFamilyTypes
        Hub = 0
        KeyPunchLock = 1
        All = 3
        E7900 = 5
        ENCn_Hub = 100
        ''' <summary>
        ''' ENCn_KeyPunchLock, ENCn_MagLock and ENCn_All count on from 100 as 101, 102 and 103,
        ''' leaving 104 unused before ENCn_E7900.
        ''' </summary>
        ENCn_KeyPunchLock
        ENCn_MagLock
        ENCn_All
        ENCn_E7900 = 105
        Plexor = 106
        Eplex = 107
        SECard = 108
        Rosslare = 109
    End Enum
End Namespace
