Namespace Enums
Public Enum LockDownStatus
    Unknown = 0
    NotLockedDown = 1
    LockedDown = 2
    Inactive = NotLockedDown
    Active = LockedDown
End Enum
End Namespace
