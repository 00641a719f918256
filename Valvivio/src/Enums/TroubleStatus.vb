' Trouble states, each given a localized label that is looked up by key in EnumResource.
Namespace Enums
Public Enum TroubleStatus
    <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))> Normal
    ''' <summary>
    ''' Brackets escape the Short keyword, and the label key is Short1 rather than Short.
    ''' </summary>
    <LocalizedDescription("Short1", GetType(My.Resources.EnumResource))> [Short]
    <LocalizedDescription("Open", GetType(My.Resources.EnumResource))> Open
    <LocalizedDescription("DoorRelayOn", GetType(My.Resources.EnumResource))> DoorRelayOn
End Enum
End Namespace
