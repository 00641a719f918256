Namespace Enums
Public Enum GatewayType
    Ethernet = 0
End Enum
End Namespace
