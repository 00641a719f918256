Namespace Enums
''' <summary>A gateway's status in DeviceStatus: whether it is working through a command.</summary>
Public Enum GatewayBusy
    Idle = 0
    Busy = 1
End Enum
End Namespace
