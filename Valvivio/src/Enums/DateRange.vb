' Every member except Disabled 0 equals its span in days, so converting to Integer yields the
' count, for example Days90 gives 90. Members are declared from longest to shortest span.
Namespace Enums
Public Enum DateRange
    <LocalizedDescription("Disabled", GetType(My.Resources.EnumResource))> Disabled = 0
    ''' <summary>
    ''' The description keys TwoYears and OneYear differ from the member names Days730 and Days365.
    ''' </summary>
    <LocalizedDescription("TwoYears", GetType(My.Resources.EnumResource))> Days730 = 730
    <LocalizedDescription("OneYear", GetType(My.Resources.EnumResource))> Days365 = 365
    <LocalizedDescription("Days180", GetType(My.Resources.EnumResource))> Days180 = 180
    <LocalizedDescription("Days90", GetType(My.Resources.EnumResource))> Days90 = 90
    <LocalizedDescription("Days60", GetType(My.Resources.EnumResource))> Days60 = 60
    <LocalizedDescription("Days30", GetType(My.Resources.EnumResource))> Days30 = 30
End Enum
End Namespace
