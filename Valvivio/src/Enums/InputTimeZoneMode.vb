Namespace Enums
Public Enum InputTimeZoneMode
    TimeZoneToInput = 0
    InputToTimeZone = 1
End Enum
End Namespace
