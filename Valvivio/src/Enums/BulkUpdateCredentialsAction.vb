' Bulk credential actions numbered 0 to 8, mostly in add/remove or edit/clear pairs.
Namespace Enums
Public Enum BulkUpdateCredentialsAction
    <LocalizedDescription("Activate", GetType(My.Resources.EnumResource))> Activate = 0
    <LocalizedDescription("Deactivate", GetType(My.Resources.EnumResource))> Deactivate = 1
    <LocalizedDescription("Delete", GetType(My.Resources.EnumResource))> Delete = 2
    ''' <summary>
    ''' From 3 upward these values mean something different from BulkUpdatePeopleAction: 3 is
    ''' AddGroupAccess here but EditOptionalFields there. Only 0 to 2 match between the two enums.
    ''' </summary>
    <LocalizedDescription("AddGroupAccess", GetType(My.Resources.EnumResource))> AddGroupAccess = 3
    <LocalizedDescription("RemoveGroupAccess", GetType(My.Resources.EnumResource))> RemoveGroupAccess = 4
    <LocalizedDescription("EditTemporaryOptions", GetType(My.Resources.EnumResource))> EditTemporaryOptions = 5
    <LocalizedDescription("ClearTemporaryOptions", GetType(My.Resources.EnumResource))> ClearTemporaryOptions = 6
    <LocalizedDescription("AddLockdownAccess", GetType(My.Resources.EnumResource))> AddLockdownAccess = 7
    <LocalizedDescription("RemoveLockdownAccess", GetType(My.Resources.EnumResource))> RemoveLockdownAccess = 8
End Enum
End Namespace
