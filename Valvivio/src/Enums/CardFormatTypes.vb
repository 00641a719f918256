' Card encodings numbered 0 to 2, with localized description keys.
Namespace Enums
Public Enum CardFormatTypes
    <LocalizedDescription("MagneticStripe", GetType(My.Resources.EnumResource))> MagneticStripe = 0
    <LocalizedDescription("Wiegand", GetType(My.Resources.EnumResource))> Wiegand = 1
    <LocalizedDescription("Best", GetType(My.Resources.EnumResource))> Best = 2
    ''' <summary>
    ''' None is -1 and has no description key. The default value 0 is therefore MagneticStripe, not
    ''' None.
    ''' </summary>
    None = -1
End Enum
End Namespace
