' Sub-type codes 0 to 3, where DOP and COP take display text from resource keys that differ from
' their member names.
Namespace Enums
    Public Enum ECUSubType
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = 0
        <LocalizedDescription("KONEDOP", GetType(My.Resources.EnumResource))>
        DOP = 1
        <LocalizedDescription("KONECOP", GetType(My.Resources.EnumResource))>
        COP = 2
        ''' <summary>
        ''' Disabled alone carries no LocalizedDescription attribute.
        ''' </summary>
        Disabled = 3
    End Enum
End Namespace
