Namespace Enums
''' <summary>
''' No member has the value 0, so an unassigned variable of this type holds an unnamed value.
''' </summary>
Public Enum VideoDeviceManufacturerEnum
    ''' <summary>
    ''' Only Exacq has an explicit value and each later member counts up by one, so Milestone is 103
    ''' and Vivotek is 117.
    ''' </summary>
    <LocalizedDescription("Exacq", GetType(My.Resources.EnumResource))> Exacq = 102
    <LocalizedDescription("Milestone", GetType(My.Resources.EnumResource))> Milestone
    <LocalizedDescription("OpenEye", GetType(My.Resources.EnumResource))> OpenEye
    <LocalizedDescription("OpenEyeESeries", GetType(My.Resources.EnumResource))> OpenEyeESeries
    <LocalizedDescription("Avigilon", GetType(My.Resources.EnumResource))> Avigilon
    <LocalizedDescription("i3International", GetType(My.Resources.EnumResource))> i3International
    <LocalizedDescription("ONSSI", GetType(My.Resources.EnumResource))> ONSSI
    <LocalizedDescription("ValvivioSpec", GetType(My.Resources.EnumResource))> ValvivioSpec
    <LocalizedDescription("Salient", GetType(My.Resources.EnumResource))> Salient
    <LocalizedDescription("Toshiba", GetType(My.Resources.EnumResource))> Toshiba
    <LocalizedDescription("ToshibaESeries", GetType(My.Resources.EnumResource))> ToshibaESeries
    <LocalizedDescription("Hikvision", GetType(My.Resources.EnumResource))> Hikvision
    <LocalizedDescription("Wavestore", GetType(My.Resources.EnumResource))> Wavestore
    <LocalizedDescription("OpenEyeOWS", GetType(My.Resources.EnumResource))> OpenEyeOWS
    <LocalizedDescription("MarchNetworks", GetType(My.Resources.EnumResource))> MarchNetworks
    <LocalizedDescription("Vivotek", GetType(My.Resources.EnumResource))> Vivotek
End Enum
End Namespace
