' Seven reasons numbered 0 to 6; Unknown is 0, so it is the value of any unset field, and Auto is
' looked up under the resource key Auto1 rather than its name.
Imports Valvivio.DAL

Namespace Enums
Public Enum ArmedStatusReason
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 0
    <LocalizedDescription("Both", GetType(My.Resources.EnumResource))> Both = 1
    <LocalizedDescription("Manual", GetType(My.Resources.EnumResource))> Manual = 2
    <LocalizedDescription("Auto1", GetType(My.Resources.EnumResource))> Auto = 3
    <LocalizedDescription("Timed", GetType(My.Resources.EnumResource))> Timed = 4
    <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))> Normal = 5
    <LocalizedDescription("Pulse", GetType(My.Resources.EnumResource))> Pulse = 6
End Enum
End Namespace
