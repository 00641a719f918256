Imports Valvivio.DAL

Namespace Enums
''' <summary>
''' Unknown is 0, so it is the value of an unset field.
''' </summary>
Public Enum ArmedStatus
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 0
    <LocalizedDescription("Armed", GetType(My.Resources.EnumResource))> Armed = 1
    <LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))> Disarmed = 2
    ''' <summary>An input that cannot be armed or disarmed by hand (Aurora's InputStatusContent).</summary>
    <LocalizedDescription("Secure", GetType(My.Resources.EnumResource))> Secure = 3
    ''' <summary>An elevator floor armed in part (Aurora's FloorStatus).</summary>
    <LocalizedDescription("PartArmed", GetType(My.Resources.EnumResource))> PartArmed = 4
End Enum
End Namespace
