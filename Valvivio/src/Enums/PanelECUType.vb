' Names five panel models with their PanelType numbers, so numeric conversion keeps the model. No
' member is 0, so a default value names none of them.
Namespace Enums
Public Enum PanelECUType
    <LocalizedDescription("EC1000", GetType(My.Resources.EnumResource))> EC1000 = 4
    <LocalizedDescription("EC2000", GetType(My.Resources.EnumResource))> EC2000 = 5
    <LocalizedDescription("CA150EVKX", GetType(My.Resources.EnumResource))> CA150EVKX = 13
    <LocalizedDescription("CA150EVTX", GetType(My.Resources.EnumResource))> CA150EVTX = 14
    <LocalizedDescription("Jalvaro", GetType(My.Resources.EnumResource))> Jalvaro = 50
End Enum
End Namespace
