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
    ''' <summary>
    ''' Every value after Exacq depends on its position, so inserting, removing or reordering a
    ''' member renumbers every member below it, and any value kept as a plain number would then read
    ''' as a different member.
    ''' </summary>
    <LocalizedDescription("Milestone", GetType(My.Resources.EnumResource))> Milestone
    ''' <summary>
    ''' OpenEye is 104, and its variants OpenEyeESeries 105, OpenEyeOWS 115, OpenEyeCompatible 136,
    ''' OpenEyeBRS 146 and the two HD members 147 and 148 are separate values, not bit flags, so
    ''' they cannot be combined.
    ''' </summary>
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
    <LocalizedDescription("Siqura_SIP", GetType(My.Resources.EnumResource))> Siqura_SIP
    ''' <summary>
    ''' Milestone_XProtectCorporate is 119, a value distinct from Milestone at 103.
    ''' </summary>
    <LocalizedDescription("Milestone_XProtectCorporate", GetType(My.Resources.EnumResource))> Milestone_XProtectCorporate
    <LocalizedDescription("Pelco_D_Client", GetType(My.Resources.EnumResource))> Pelco_D_Client
    ''' <summary>
    ''' PlaceHolder_Pelco_D_Client holds 121, which keeps Pelco_DMP_Client at 122; deleting it would
    ''' move Pelco_DMP_Client to 121 and shift every later member down by one.
    ''' </summary>
    <LocalizedDescription("PlaceHolder_Pelco_D_Client", GetType(My.Resources.EnumResource))> PlaceHolder_Pelco_D_Client
    <LocalizedDescription("Pelco_DMP_Client", GetType(My.Resources.EnumResource))> Pelco_DMP_Client
    <LocalizedDescription("Pelco_DMP_PS_Client", GetType(My.Resources.EnumResource))> Pelco_DMP_PS_Client
    <LocalizedDescription("Arecont_Client", GetType(My.Resources.EnumResource))> Arecont_Client
    <LocalizedDescription("AxisCameraStation", GetType(My.Resources.EnumResource))> AxisCameraStation
    <LocalizedDescription("OSSI_DVS_CV", GetType(My.Resources.EnumResource))> OSSI_DVS_CV
    <LocalizedDescription("Symelor", GetType(My.Resources.EnumResource))> Symelor
    <LocalizedDescription("KECK_Client", GetType(My.Resources.EnumResource))> KECK_Client
    <LocalizedDescription("Easy_Video", GetType(My.Resources.EnumResource))> Easy_Video
    <LocalizedDescription("AvigilonControlCenter_Client", GetType(My.Resources.EnumResource))> AvigilonControlCenter_Client
    <LocalizedDescription("Pelco_VideoXpert_Client", GetType(My.Resources.EnumResource))> Pelco_VideoXpert_Client
    <LocalizedDescription("BCT_Enterprise_Network_Go", GetType(My.Resources.EnumResource))> BCT_Enterprise_Network_Go
    <LocalizedDescription("OMNIALogix", GetType(My.Resources.EnumResource))> OMNIALogix
    <LocalizedDescription("Nuuo", GetType(My.Resources.EnumResource))> Nuuo
    <LocalizedDescription("Paragon", GetType(My.Resources.EnumResource))> Paragon
    ''' <summary>
    ''' OpenEyeCompatible, at 136, is the last member with a LocalizedDescription, and each of those
    ''' attributes uses a key spelled exactly like its member name.
    ''' </summary>
    <LocalizedDescription("OpenEyeCompatible", GetType(My.Resources.EnumResource))> OpenEyeCompatible
    ''' <summary>
    ''' DVTel (137) through OpenEye_HD_NVR are the twelve members with no LocalizedDescription
    ''' attribute, so nothing on them names a resource key.
    ''' </summary>
    DVTel
    Honeywell
    LiLIN
    Nice_Digital
    Panasonic
    Pelco
    Verint
    AmericanDynamics
    OpenEyeBRS
    VSR2
    OpenEye_HD_DVR
    ''' <summary>
    ''' OpenEye_HD_NVR has the highest value, 148, so the 47 members fill 102 to 148 with no gaps.
    ''' </summary>
    OpenEye_HD_NVR
End Enum
End Namespace
