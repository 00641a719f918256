' Status image keys grouped by device kind, with localized description keys. Values run from 0 to
' 22, with 16 and 18 unused. Several members reuse the description key of a shorter name: the
' signal members use VeryGood, Good and Unacceptable, and the battery members use Normal, Low and
' Dead.
Namespace Enums
Public Enum DeviceStatusImages
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 0

    ''Input and Output status
    <LocalizedDescription("Shunt", GetType(My.Resources.EnumResource))> Shunt = 1
    <LocalizedDescription("Alarm", GetType(My.Resources.EnumResource))> Alarm = 2
    <LocalizedDescription("Warning", GetType(My.Resources.EnumResource))> Warning = 3
    <LocalizedDescription("Armed", GetType(My.Resources.EnumResource))> Armed = 4
    <LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))> Disarmed = 5
    <LocalizedDescription("Manual", GetType(My.Resources.EnumResource))> Manual = 6
    ''' <summary>
    ''' Auto is bracketed because it is a VB keyword, and its description key is "Auto1".
    ''' </summary>
    <LocalizedDescription("Auto1", GetType(My.Resources.EnumResource))> [Auto] = 7
    <LocalizedDescription("Timed", GetType(My.Resources.EnumResource))> Timed = 8
    <LocalizedDescription("Pulse", GetType(My.Resources.EnumResource))> Pulse = 9

    ''Door Status
    <LocalizedDescription("DoorArmed", GetType(My.Resources.EnumResource))> DoorArmed = 10
    <LocalizedDescription("DoorDisarmed", GetType(My.Resources.EnumResource))> DoorDisarmed = 11

    ''Reader Status
    <LocalizedDescription("CardOrKeypad", GetType(My.Resources.EnumResource))> CardOrKeypad = 12
    <LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))> CardOnly = 13
    <LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))> CardAndKeypad = 14
    ''' <summary>
    ''' The signal levels take the odd values 15, 17 and 19.
    ''' </summary>
    <LocalizedDescription("VeryGood", GetType(My.Resources.EnumResource))> SignalVeryGood = 15
    <LocalizedDescription("Good", GetType(My.Resources.EnumResource))> SignalGood = 17
    <LocalizedDescription("Unacceptable", GetType(My.Resources.EnumResource))> SignalUnacceptable = 19

    ''Battery Status
    <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))> BatteryNormal = 20
    <LocalizedDescription("Low", GetType(My.Resources.EnumResource))> BatteryLow = 21
    <LocalizedDescription("Dead", GetType(My.Resources.EnumResource))> BatteryDead = 22

End Enum
End Namespace
