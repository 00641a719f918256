' Numbers four passage modes 0 to 3 explicitly; None is 0 and is also the default value.
Namespace Enums
Public Enum PassageMode
    <LocalizedDescription("None", GetType(My.Resources.EnumResource))> None = 0
    <LocalizedDescription("Auto", GetType(My.Resources.EnumResource))> Auto = 1
    <LocalizedDescription("FirstAuthorizedPassage", GetType(My.Resources.EnumResource))> FirstAuthorizedPassage = 2
    <LocalizedDescription("ManualKeypad", GetType(My.Resources.EnumResource))> ManualKeypad = 3
End Enum
End Namespace
