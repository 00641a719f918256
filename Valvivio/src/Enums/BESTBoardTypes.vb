' Lists the board types a BEST device can report, numbered 0 to 5, each tagged with a localized
' description key from EnumResource. The numbers are stored values, so existing members must keep
' them.
Namespace Enums
Public Enum BESTBoardTypes
    <LocalizedDescription("MagneticStripe", GetType(My.Resources.EnumResource))> MagneticStripe = 0
    <LocalizedDescription("SmartCard", GetType(My.Resources.EnumResource))> SmartCard = 1
    <LocalizedDescription("WiegandProximity", GetType(My.Resources.EnumResource))> WiegandProximity = 2
    <LocalizedDescription("MagneticStripeWith12KeyKeypad", GetType(My.Resources.EnumResource))> MagneticStripeWith12KeyKeypad = 3
    ''' <summary>
    ''' The description key "KeyKeypad12" differs from the member name, so renaming the member
    ''' leaves its displayed text unchanged.
    ''' </summary>
    <LocalizedDescription("KeyKeypad12", GetType(My.Resources.EnumResource))> Keypad12Keys = 4
    <LocalizedDescription("WiegandProximityWith12KeyKeypad", GetType(My.Resources.EnumResource))> WiegandProximityWith12KeyKeypad = 5
End Enum
End Namespace
