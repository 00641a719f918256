' NotUsed is 0, so an unset value asks for no action; 1 to 3 choose whether expiry removes a
' credential from a site, deletes the credential, or deletes the person.
Imports Valvivio.DAL

Namespace Enums
Public Enum AutoDeleteOnExpiryType
    <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))> NotUsed = 0
    <LocalizedDescription("RemoveCredentialFromSite", GetType(My.Resources.EnumResource))> RemoveCredentialFromSite = 1
    <LocalizedDescription("DeleteCredential", GetType(My.Resources.EnumResource))> DeleteCredential = 2
    <LocalizedDescription("DeletePerson", GetType(My.Resources.EnumResource))> DeletePerson = 3
End Enum
End Namespace
