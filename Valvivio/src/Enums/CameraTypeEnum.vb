' Camera kinds numbered 0 to 2, each with a same-named description key.
Namespace Enums
Public Enum CameraTypeEnum
    <LocalizedDescription("Analog", GetType(My.Resources.EnumResource))> Analog = 0
    <LocalizedDescription("IP", GetType(My.Resources.EnumResource))> IP = 1
    <LocalizedDescription("Megapixel", GetType(My.Resources.EnumResource))> Megapixel = 2
End Enum
End Namespace
