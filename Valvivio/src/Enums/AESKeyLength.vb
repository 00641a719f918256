' AES key sizes whose values equal their bit counts, so a member casts directly to 128, 192 or
' 256.
Imports Valvivio.DAL

Namespace Enums
Public Enum AESKeyLength
    <LocalizedDescription("AES128", GetType(My.Resources.EnumResource))> AES128 = 128
    <LocalizedDescription("AES192", GetType(My.Resources.EnumResource))> AES192 = 192
    <LocalizedDescription("AES256", GetType(My.Resources.EnumResource))> AES256 = 256
End Enum
End Namespace
