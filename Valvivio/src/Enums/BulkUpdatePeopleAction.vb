' Bulk person actions numbered 0 to 6. Activate 0, Deactivate 1 and Delete 2 share names and
' numbers with BulkUpdateCredentialsAction.
Namespace Enums
Public Enum BulkUpdatePeopleAction
    <LocalizedDescription("Activate", GetType(My.Resources.EnumResource))> Activate = 0
    <LocalizedDescription("Deactivate", GetType(My.Resources.EnumResource))> Deactivate = 1
    <LocalizedDescription("Delete", GetType(My.Resources.EnumResource))> Delete = 2
    ''' <summary>
    ''' The edit/clear and add/remove actions come in adjacent pairs, 3 and 4, then 5 and 6.
    ''' </summary>
    <LocalizedDescription("EditOptionalFields", GetType(My.Resources.EnumResource))> EditOptionalFields = 3
    <LocalizedDescription("ClearOptionalFields", GetType(My.Resources.EnumResource))> ClearOptionalFields = 4
    <LocalizedDescription("AddPeopleToSite", GetType(My.Resources.EnumResource))> AddPeopleToSite = 5
    <LocalizedDescription("RemovePeopleFromSite", GetType(My.Resources.EnumResource))> RemovePeopleFromSite = 6
End Enum
End Namespace
