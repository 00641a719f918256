' Names the dual custody card rules, each with a display text taken from the enum resource.
Namespace Enums
    Public Enum DualCustodyMode
        <LocalizedDescription("NotAssigned", GetType(My.Resources.EnumResource))>
        NotAssigned = 0
        <LocalizedDescription("AnyTwoCards", GetType(My.Resources.EnumResource))>
        AnyTwoCards 'any two cards
        <LocalizedDescription("OneSupervisorAndAnyCard", GetType(My.Resources.EnumResource))>
        OneSupervisorAndAnyCard 'one supervisor card and any card
        <LocalizedDescription("TwoSupervisorCards", GetType(My.Resources.EnumResource))>
        TwoSupervisorCards
    End Enum
End Namespace
