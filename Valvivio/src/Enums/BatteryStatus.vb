' Battery conditions numbered 0 to 3, with localized description keys.
Namespace Enums
Public Enum BatteryStatus
    ''' <summary>
    ''' Unknown is 0, so it is also the value of any unassigned battery status.
    ''' </summary>
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 0
    <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))> Normal = 1
    <LocalizedDescription("Low", GetType(My.Resources.EnumResource))> Low = 2
    <LocalizedDescription("Dead", GetType(My.Resources.EnumResource))> Dead = 3
End Enum
End Namespace
