Imports Valvivio.DAL

Namespace Enums
''' <summary>
''' Unknown is 0, so it is the value of an unset field.
''' </summary>
Public Enum ArmedStatus
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 0
    <LocalizedDescription("Armed", GetType(My.Resources.EnumResource))> Armed = 1
    <LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))> Disarmed = 2
End Enum
End Namespace
