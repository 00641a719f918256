Namespace Enums
''' <summary>
''' Values 0-3 equal DeviceStatusImages, but Normal 4 there is Armed.
''' </summary>
Public Enum DeviceStatus
    ''' <summary>
    ''' Unknown is 0, the default of an unset DeviceStatus field, so a status never assigned reads
    ''' as Unknown rather than Normal.
    ''' </summary>
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 0
    <LocalizedDescription("Shunt", GetType(My.Resources.EnumResource))> Shunt = 1
    <LocalizedDescription("Alarm", GetType(My.Resources.EnumResource))> Alarm = 2
    <LocalizedDescription("Warning", GetType(My.Resources.EnumResource))> Warning = 3
    ''' <summary>
    ''' Each value is explicit, so reordering these lines leaves the stored numbers unchanged.
    ''' </summary>
    <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))> Normal = 4
End Enum
End Namespace
