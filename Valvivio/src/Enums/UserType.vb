' User roles with localized labels; with implicit numbering, Master is 0 and VisitorUser is 3.
Namespace Enums
Public Enum UserType
    <LocalizedDescription("Master", GetType(My.Resources.EnumResource))> Master
    <LocalizedDescription("Administrator", GetType(My.Resources.EnumResource))> Administrator
    <LocalizedDescription("User", GetType(My.Resources.EnumResource))> User
    <LocalizedDescription("VisitorUser", GetType(My.Resources.EnumResource))> VisitorUser
End Enum
End Namespace
