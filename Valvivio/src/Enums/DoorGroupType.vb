' Door group kinds with fixed, non-contiguous numbers and no member at 0.
Namespace Enums
Public Enum DoorGroupType
    <LocalizedDescription("EPlexDoorGroup", GetType(My.Resources.EnumResource))> EPlexDoorGroup = 200
    <LocalizedDescription("BestDoorGroupGSeries", GetType(My.Resources.EnumResource))> BestDoorGroupGSeries = 300
    <LocalizedDescription("BestDoorGroupVSeries", GetType(My.Resources.EnumResource))> BestDoorGroupVSeries = 310
    ''' <summary>
    ''' CardGroup, AperioEPlex and EPLEXInternal, numbered 400 to 402, carry no description key.
    ''' </summary>
    CardGroup = 400
    AperioEPlex = 401
    EPLEXInternal = 402
End Enum
End Namespace
