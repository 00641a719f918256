Namespace Enums
Public Enum LockdownDeviceType
    Site = 0
    Panel = 1
    EPlexDoor = 2
    TimeZone = 3
End Enum
End Namespace
