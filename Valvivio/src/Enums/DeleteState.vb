' All 0, Deleted 1 and NotDeleted 2. All is the default value.
Namespace Enums
Public Enum DeleteState
    <LocalizedDescription("All", GetType(My.Resources.EnumResource))> All = 0
    <LocalizedDescription("Deleted", GetType(My.Resources.EnumResource))> Deleted = 1
    <LocalizedDescription("NotDeleted", GetType(My.Resources.EnumResource))> NotDeleted = 2
End Enum
End Namespace
