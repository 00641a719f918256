Namespace Enums
''' <summary>
''' Values 0-15 are contiguous, with no gaps. Valvivio is 0, so an unset CredentialType field reads
''' as Valvivio. Every description key equals its member name.
''' </summary>
Public Enum CredentialType
    ''' <summary>
    ''' Explicit values run 0 through 25 with no gaps (20 up to ExtendedCard, then 21 to 25 after
    ''' None). The members after EPlex carry no values and keep counting up from there.
    ''' </summary>
    <LocalizedDescription("Valvivio", GetType(My.Resources.EnumResource))> Valvivio = 0
    <LocalizedDescription("Corporate1000", GetType(My.Resources.EnumResource))> Corporate1000 = 1
    <LocalizedDescription("LargeCardDecimal", GetType(My.Resources.EnumResource))> LargeCardDecimal = 2
    <LocalizedDescription("LargeCardHex", GetType(My.Resources.EnumResource))> LargeCardHex = 3
    <LocalizedDescription("Standard26", GetType(My.Resources.EnumResource))> Standard26 = 4
    <LocalizedDescription("H10304", GetType(My.Resources.EnumResource))> H10304 = 5
    <LocalizedDescription("OEM20Bit", GetType(My.Resources.EnumResource))> OEM20Bit = 6
    <LocalizedDescription("OEM24Bit", GetType(My.Resources.EnumResource))> OEM24Bit = 7
    <LocalizedDescription("SymelorIntegratedCredential17Byte", GetType(My.Resources.EnumResource))> SymelorIntegratedCredential17Byte = 8
    <LocalizedDescription("Corporate100048", GetType(My.Resources.EnumResource))> Corporate100048 = 9
    <LocalizedDescription("H10302", GetType(My.Resources.EnumResource))> H10302 = 10
    <LocalizedDescription("SymelorUID", GetType(My.Resources.EnumResource))> SymelorUID = 11
    <LocalizedDescription("MobileBLE", GetType(My.Resources.EnumResource))> MobileBLE = 12
    <LocalizedDescription("PINOnly", GetType(My.Resources.EnumResource))> PINOnly = 13
    ''' <summary>
    ''' BEST is a credential type here, separate from the BEST lock and board enums.
    ''' </summary>
    <LocalizedDescription("BEST", GetType(My.Resources.EnumResource))> BEST = 14
    <LocalizedDescription("ValvivioSmartMobile", GetType(My.Resources.EnumResource))> ValvivioSmartMobile = 15
    <LocalizedDescription("HIDGlobalCredentials", GetType(My.Resources.EnumResource))> HIDGlobalCredentials = 16
    <LocalizedDescription("HIDGlobalMobileCredentials", GetType(My.Resources.EnumResource))> HIDGlobalMobileCredentials = 17
    <LocalizedDescription("Card", GetType(My.Resources.EnumResource))> Card = 18
    <LocalizedDescription("Vehicle", GetType(My.Resources.EnumResource))> Vehicle = 19
    <LocalizedDescription("ExtendedCard", GetType(My.Resources.EnumResource))> ExtendedCard = 20
    ''' <summary>
    ''' None sits outside the counted range at -1. Placing it mid-list does not renumber anything,
    ''' because the members after it carry explicit values up to EPlex.
    ''' </summary>
    None = -1
    ''' <summary>
    ''' From here to the end, no member has a LocalizedDescription attribute.
    ''' </summary>
    PINChangeCount = 21
    RFID = 22
    CYVORIA = 23
    SmartId = 24
    EPlex = 25
    ''' <summary>
    ''' Format0 has no value, so it takes EPlex + 1 = 26, and each later member adds one. That makes
    ''' Format4 29 and Format15 33, so the digits in these names are not their values.
    ''' </summary>
    Format0
    Format1
    Format2
    Format4
    Format6
    Format7
    Format9
    Format15
    Kiss
    Mobile
    Edi
    Tandel
    Prox
    Wiegand
    XceedID
    Parallel
    EA200
    iBUTTON
    IndalaProx
    ''' <summary>
    ''' Cip closes the run at 45. Inserting or removing a member anywhere after EPlex shifts the
    ''' value of every implicit member below that point, including this one.
    ''' </summary>
    Cip
End Enum
End Namespace
