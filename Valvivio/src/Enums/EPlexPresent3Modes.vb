' Modes 0 to 3, with NotUsed at 0 so an unset value reads as unused, each taking its display text
' from the enum resource.
Namespace Enums
    Public Enum EPlexPresent3Modes
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = 0
        <LocalizedDescription("DoorToggle", GetType(My.Resources.EnumResource))>
        DoorToggle = 1
        <LocalizedDescription("Lockdown", GetType(My.Resources.EnumResource))>
        Lockdown = 2
        <LocalizedDescription("EmergencyPassage", GetType(My.Resources.EnumResource))>
        EmergencyPassage = 3
    End Enum
End Namespace
