' USB is 0 and Network is 1, each with a same-named description key.
Namespace Enums
Public Enum ConnectionType
    <LocalizedDescription("USB", GetType(My.Resources.EnumResource))> USB = 0
    <LocalizedDescription("Network", GetType(My.Resources.EnumResource))> Network = 1
End Enum
End Namespace
