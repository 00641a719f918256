' Person type codes spaced by two, with NotUsed at -1, so a variable left at its default of 0
' reads as Manager, not NotUsed.
Namespace Enums
    Public Enum EPlexPersonTypes
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = -1
        <LocalizedDescription("Manager", GetType(My.Resources.EnumResource))>
        Manager = 0
        <LocalizedDescription("Guest", GetType(My.Resources.EnumResource))>
        Guest = 2
        <LocalizedDescription("MUnit", GetType(My.Resources.EnumResource))>
        MUnit = 4
    End Enum
End Namespace
