' Six modes numbered 0 to 5; SimpleApb and ExecutiveAllGroups carry no LocalizedDescription, so
' Utils.GetEnumResource returns their bare member names as display text.
Imports Valvivio.DAL

Namespace Enums
Public Enum AntiPassbackMode
    <LocalizedDescription("Hard", GetType(My.Resources.EnumResource))> Hard = 0
    <LocalizedDescription("HardWithSoftInCommsFail", GetType(My.Resources.EnumResource))> HardWithSoftInCommsFail = 1
    <LocalizedDescription("Soft", GetType(My.Resources.EnumResource))> Soft = 2
    <LocalizedDescription("Timed", GetType(My.Resources.EnumResource))> Timed = 3
    SimpleApb = 4
    ExecutiveAllGroups = 5
End Enum
End Namespace
