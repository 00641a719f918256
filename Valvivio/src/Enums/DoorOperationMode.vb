' Door operation modes numbered 0 to 7. The first six carry same-named description keys.
Namespace Enums
Public Enum DoorOperationMode
    <LocalizedDescription("UnlocksDoorAndShuntsDoorContact", GetType(My.Resources.EnumResource))> UnlocksDoorAndShuntsDoorContact = 0
    <LocalizedDescription("ShuntsDoorContactOnly", GetType(My.Resources.EnumResource))> ShuntsDoorContactOnly = 1
    <LocalizedDescription("FreeEgressDoorHeldOpenAlarmOnly", GetType(My.Resources.EnumResource))> FreeEgressDoorHeldOpenAlarmOnly = 2
    ''' <summary>
    ''' Values 3 and 4 repeat modes 0 and 1 with the NoRTE suffix, and 5 repeats mode 0 with
    ''' NoRelock.
    ''' </summary>
    <LocalizedDescription("UnlocksDoorAndShuntsDoorContactNoRTE", GetType(My.Resources.EnumResource))> UnlocksDoorAndShuntsDoorContactNoRTE = 3
    <LocalizedDescription("ShuntsDoorContactOnlyNoRTE", GetType(My.Resources.EnumResource))> ShuntsDoorContactOnlyNoRTE = 4
    <LocalizedDescription("UnlocksDoorAndShuntsDoorContactNoRelock", GetType(My.Resources.EnumResource))> UnlocksDoorAndShuntsDoorContactNoRelock = 5
    ''' <summary>
    ''' Egress 6 and Output 7 carry no description key.
    ''' </summary>
    Egress = 6
    Output = 7
End Enum
End Namespace
