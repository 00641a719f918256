' Filter on active state where All is 0, so an unset value selects everything; display text comes
' from the enum resources.
Imports Valvivio.DAL

Namespace Enums
Public Enum ActiveType
    <LocalizedDescription("All", GetType(My.Resources.EnumResource))> All = 0
    <LocalizedDescription("ActiveOnly", GetType(My.Resources.EnumResource))> ActiveOnly = 1
    <LocalizedDescription("InactiveOnly", GetType(My.Resources.EnumResource))> InactiveOnly = 2
End Enum
End Namespace
