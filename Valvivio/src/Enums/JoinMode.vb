Namespace Enums
''' <summary>Whether a gateway lets new devices join; stored in the gateway's DeviceStatus.ArmedStatus.</summary>
Public Enum JoinMode
    JoinOff = 0
    JoinOn = 1
End Enum
End Namespace
