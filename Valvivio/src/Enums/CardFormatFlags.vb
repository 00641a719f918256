' Card format options numbered 0 to 2 with no Flags attribute. Each value names exactly one
' option, and combining values with Or does not keep them apart: 0 Or 2 gives 2.
Namespace Enums
Public Enum CardFormatFlags
    <LocalizedDescription("EnableTwoBitParityStep", GetType(My.Resources.EnumResource))> EnableTwoBitParityStep = 0
    <LocalizedDescription("EnableMinimumLengthValidation", GetType(My.Resources.EnumResource))> EnableMinimumLengthValidation = 1
    <LocalizedDescription("GuestTokenFormat", GetType(My.Resources.EnumResource))> GuestTokenFormat = 2
End Enum
End Namespace
