' Schedule modes number the reader modes in a different order from BestReaderDefaultModes. For
' example, CardAndKeypad is 1 here but 4 there; only Locked 0 and CardOnly 2 match.
Namespace Enums
Public Enum BestReaderScheduleModes
    ''' <summary>
    ''' NoMode is -1, outside the 0 to 6 range used by every actual mode.
    ''' </summary>
    <LocalizedDescription("NoMode", GetType(My.Resources.EnumResource))> NoMode = -1
    <LocalizedDescription("Locked", GetType(My.Resources.EnumResource))> Locked = 0
    <LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))> CardAndKeypad = 1
    <LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))> CardOnly = 2
    <LocalizedDescription("CardOrKeypad", GetType(My.Resources.EnumResource))> CardOrKeypad = 3
    <LocalizedDescription("FacilityCode", GetType(My.Resources.EnumResource))> FacilityCode = 4
    <LocalizedDescription("FirstCardUnlock", GetType(My.Resources.EnumResource))> FirstCardUnlock = 5
    <LocalizedDescription("Unlocked", GetType(My.Resources.EnumResource))> Unlocked = 6
End Enum
End Namespace
