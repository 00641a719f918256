' Lists three connection kinds numbered 0 to 2 by order; Serial is 0, so an unset value reads as
' Serial.
Namespace Enums
Public Enum PanelCommunicationType
    <LocalizedDescription("Serial", GetType(My.Resources.EnumResource))> Serial
    <LocalizedDescription("Network", GetType(My.Resources.EnumResource))> Network
    <LocalizedDescription("ReverseNetwork", GetType(My.Resources.EnumResource))> ReverseNetwork
End Enum
End Namespace
