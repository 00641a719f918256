' Default reader modes numbered 0 to 6, with same-named description keys.
Namespace Enums
Public Enum BestReaderDefaultModes
    <LocalizedDescription("Locked", GetType(My.Resources.EnumResource))> Locked = 0
    <LocalizedDescription("Unlocked", GetType(My.Resources.EnumResource))> Unlocked = 1
    <LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))> CardOnly = 2
    <LocalizedDescription("FacilityCode", GetType(My.Resources.EnumResource))> FacilityCode = 3
    <LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))> CardAndKeypad = 4
    <LocalizedDescription("CardOrKeypad", GetType(My.Resources.EnumResource))> CardOrKeypad = 5
    ''' <summary>
    ''' Names shared with BestReaderScheduleModes have different numbers. Unlocked is 1 here but 6
    ''' there, so convert between the two enums by name, not by casting.
    ''' </summary>
    <LocalizedDescription("Automatic", GetType(My.Resources.EnumResource))> Automatic = 6
End Enum
End Namespace
