Namespace Enums
    ''' <summary>
    ''' No member has 0 or 1. An unset EPlexLocks variable holds 0, which names no model.
    ''' </summary>
    Public Enum EPlexLocks
        <LocalizedDescription("EPlex5700", GetType(My.Resources.EnumResource))>
        EPlex5700 = 2
        <LocalizedDescription("EPlex5200", GetType(My.Resources.EnumResource))>
        EPlex5200 = 3
        <LocalizedDescription("EPlex3700", GetType(My.Resources.EnumResource))>
        EPlex3700 = 4
        <LocalizedDescription("EPlex3200", GetType(My.Resources.EnumResource))>
        EPlex3200 = 5
        <LocalizedDescription("EPlex5600", GetType(My.Resources.EnumResource))>
        EPlex5600 = 6
        <LocalizedDescription("EPlex3600", GetType(My.Resources.EnumResource))>
        EPlex3600 = 7
        ''' <summary>
        ''' The values skip from 7 to 24, so 8 to 23 name no model.
        ''' </summary>
        <LocalizedDescription("EPlex7900", GetType(My.Resources.EnumResource))>
        EPlex7900 = 24
        ''' <summary>
        ''' EPlex7701 at 25 falls between EPlex7900 (24) and EPlex7901 (26), so value order does not
        ''' follow the model numbers.
        ''' </summary>
        <LocalizedDescription("EPlex7701", GetType(My.Resources.EnumResource))> EPlex7701 = 25
        <LocalizedDescription("EPlex7901", GetType(My.Resources.EnumResource))> EPlex7901 = 26
        ''' <summary>
        ''' DutyOut_OneClick, DutyOut_TwoClick and Cylindrical carry no number, so they follow
        ''' EPlex7901 as 27, 28 and 29. Unlike the members above, they have no LocalizedDescription
        ''' key.
        ''' </summary>
        DutyOut_OneClick
        DutyOut_TwoClick
        Cylindrical
    End Enum
End Namespace
