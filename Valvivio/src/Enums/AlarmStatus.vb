' New needs brackets because it is a keyword, and its resource key is New1 rather than its name.
Imports Valvivio.DAL

Namespace Enums
Public Enum AlarmStatus
    <LocalizedDescription("New1", GetType(My.Resources.EnumResource))> [New] = 0
    <LocalizedDescription("OnHold", GetType(My.Resources.EnumResource))> OnHold = 1
    <LocalizedDescription("Cleared", GetType(My.Resources.EnumResource))> Cleared = 2
End Enum
End Namespace
