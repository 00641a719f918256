Namespace Enums
''' <summary>
''' A panel's lockdown state, kept in its DeviceStatus.ArmedStatus: the comms services write 2 when
''' the panel reports lockdown and 3 when it does not.
''' </summary>
Public Enum LockDownStatus
    Unknown = 0
    LockedDown = 2
    NotLockedDown = 3
    Inactive = NotLockedDown
    Active = LockedDown
End Enum
End Namespace
