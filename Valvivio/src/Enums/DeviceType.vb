' Device kinds with localized description keys. The values run contiguously from 0 to 23, with
' None set apart at -1. The numbers are fixed, so a new kind takes the next free value instead of
' being inserted mid-list.
Namespace Enums
Public Enum DeviceType
    ''' <summary>
    ''' ACU, ECU and ICU use the description keys AccessControlUnitDoor, AccessControlUnitElevator
    ''' and AccessControlUnitIntrusion, not their member names.
    ''' </summary>
    <LocalizedDescription("AccessControlUnitDoor", GetType(My.Resources.EnumResource))> ACU = 0
    <LocalizedDescription("Door", GetType(My.Resources.EnumResource))> Door = 1
    <LocalizedDescription("Reader", GetType(My.Resources.EnumResource))> Reader = 2
    <LocalizedDescription("AuxiliaryOutput", GetType(My.Resources.EnumResource))> AuxiliaryOutput = 3
    <LocalizedDescription("Input", GetType(My.Resources.EnumResource))> Input = 4
    <LocalizedDescription("IOCB", GetType(My.Resources.EnumResource))> IOCB = 5
    <LocalizedDescription("IOCBInput", GetType(My.Resources.EnumResource))> IOCBInput = 6
    <LocalizedDescription("IOCBOutput", GetType(My.Resources.EnumResource))> IOCBOutput = 7
    <LocalizedDescription("AccessControlUnitElevator", GetType(My.Resources.EnumResource))> ECU = 8
    <LocalizedDescription("Floor", GetType(My.Resources.EnumResource))> Floor = 9
    <LocalizedDescription("AccessControlUnitIntrusion", GetType(My.Resources.EnumResource))> ICU = 10
    <LocalizedDescription("IntrusionPartition", GetType(My.Resources.EnumResource))> IntrusionPartition = 11
    <LocalizedDescription("IntrusionZone", GetType(My.Resources.EnumResource))> IntrusionZone = 12
    <LocalizedDescription("Camera", GetType(My.Resources.EnumResource))> Camera = 13
    <LocalizedDescription("Panel", GetType(My.Resources.EnumResource))> Panel = 14
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> TimeZone = 15
    <LocalizedDescription("IntrusionArea", GetType(My.Resources.EnumResource))> IntrusionArea = 16
    <LocalizedDescription("EPlexDoor", GetType(My.Resources.EnumResource))> EPlexDoor = 17
    <LocalizedDescription("Gateway", GetType(My.Resources.EnumResource))> Gateway = 18
    <LocalizedDescription("Router", GetType(My.Resources.EnumResource))> Router = 19
    <LocalizedDescription("BestDoor", GetType(My.Resources.EnumResource))> BestDoor = 20
    ''' <summary>
    ''' None is -1 and sits outside the 0 to 23 range. Because ACU is 0, an unassigned variable of
    ''' this type is ACU, not None.
    ''' </summary>
    None = -1
    ''' <summary>
    ''' OccupancySensor, OutputModule and CountSensor continue from BestDoor 20 as 21 to 23 and
    ''' carry no description key.
    ''' </summary>
    OccupancySensor = 21
    OutputModule = 22
    CountSensor = 23
End Enum
End Namespace
