' Three choices numbered 0 to 2, whose display text is looked up in the enum resources under keys
' matching their member names.
Namespace Enums
Public Enum ADCredentialChangedOption
    <LocalizedDescription("AddNew", GetType(My.Resources.EnumResource))> AddNew = 0
    <LocalizedDescription("DeactivateAllOthers", GetType(My.Resources.EnumResource))> DeactivateAllOthers = 1
    <LocalizedDescription("DeleteAllOthers", GetType(My.Resources.EnumResource))> DeleteAllOthers = 2
End Enum
End Namespace
