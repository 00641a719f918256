' Members are declared out of numeric order. By value they run None 0, MastersOnly 1,
' AdministratorsAndMasters 2, UsersAdministratorsAndMasters 3 and All 4, each later name including
' the groups of the one before.
Namespace Enums
Public Enum CreateSiteDefaultSelectedUsers
    <LocalizedDescription("AdministratorsAndMasters", GetType(My.Resources.EnumResource))> AdministratorsAndMasters = 2
    <LocalizedDescription("MastersOnly", GetType(My.Resources.EnumResource))> MastersOnly = 1
    <LocalizedDescription("UsersAdministratorsAndMasters", GetType(My.Resources.EnumResource))> UsersAdministratorsAndMasters = 3
    <LocalizedDescription("All", GetType(My.Resources.EnumResource))> All = 4
    ''' <summary>
    ''' None is 0, so an unassigned variable of this type selects no users.
    ''' </summary>
    <LocalizedDescription("None", GetType(My.Resources.EnumResource))> None = 0
End Enum
End Namespace
