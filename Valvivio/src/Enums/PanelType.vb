' Gives each panel model a number. Values 0 to 17 and 50 repeat, value for value, the models split
' across PanelACUType, PanelECUType and PanelICUType. Later members run from 18 to 107, partly by
' counting on from the line above.
Namespace Enums
Public Enum PanelType
    ''' <summary>
    ''' CA8000 is 0 and therefore the default value of a PanelType variable.
    ''' </summary>
    <LocalizedDescription("CA8000", GetType(My.Resources.EnumResource))> CA8000 = 0
    <LocalizedDescription("CA4000", GetType(My.Resources.EnumResource))> CA4000 = 1
    <LocalizedDescription("CA200", GetType(My.Resources.EnumResource))> CA200 = 2
    <LocalizedDescription("CA100", GetType(My.Resources.EnumResource))> CA100 = 3
    <LocalizedDescription("CA8WLS", GetType(My.Resources.EnumResource))> CA8WLS = 10
    <LocalizedDescription("CA150WLN", GetType(My.Resources.EnumResource))> CA150WLN = 12
    ''' <summary>
    ''' Members are not in numeric order: EC1000 (4) comes after CA150WLN (12), so only the explicit
    ''' values fix the numbers in this block.
    ''' </summary>
    <LocalizedDescription("EC1000", GetType(My.Resources.EnumResource))> EC1000 = 4
    <LocalizedDescription("EC2000", GetType(My.Resources.EnumResource))> EC2000 = 5
    <LocalizedDescription("DSCPC1616", GetType(My.Resources.EnumResource))> DSCPC1616 = 6
    <LocalizedDescription("DSCPC1832", GetType(My.Resources.EnumResource))> DSCPC1832 = 7
    <LocalizedDescription("DSCPC1864", GetType(My.Resources.EnumResource))> DSCPC1864 = 8
    <LocalizedDescription("DSCMaxsys", GetType(My.Resources.EnumResource))> DSCMaxsys = 9
    <LocalizedDescription("DMPXR550", GetType(My.Resources.EnumResource))> DMPXR550 = 11
    <LocalizedDescription("CA150EVKX", GetType(My.Resources.EnumResource))> CA150EVKX = 13
    <LocalizedDescription("CA150EVTX", GetType(My.Resources.EnumResource))> CA150EVTX = 14
    <LocalizedDescription("Jalvaro", GetType(My.Resources.EnumResource))> Jalvaro = 50
    <LocalizedDescription("KC2A", GetType(My.Resources.EnumResource))> KC2A = 15
    <LocalizedDescription("KC4A", GetType(My.Resources.EnumResource))> KC4A = 16
    <LocalizedDescription("KC8A", GetType(My.Resources.EnumResource))> KC8A = 17
    ''' <summary>Types that the comms package code names and this version's panels do not report.</summary>
    <LocalizedDescription("ECU_303", GetType(My.Resources.EnumResource))> ECU_303 = 18
    <LocalizedDescription("ECU_304", GetType(My.Resources.EnumResource))> ECU_304 = 19
    <LocalizedDescription("KC7", GetType(My.Resources.EnumResource))> KC7 = 20
    <LocalizedDescription("KC8", GetType(My.Resources.EnumResource))> KC8 = 21
    <LocalizedDescription("CA4500E", GetType(My.Resources.EnumResource))> CA4500E = 22
    ACM96 = 51
    ACU150 = 52
    ACU250 = 53
    ACU3000 = 54
    ACU4000 = 55
    ACU4500 = 56
    ACU5000 = 57
    ACU8500 = 58
    ACU_ACE8000 = 59
    ACU_Acuity = 60
    APC = 61
    Advanced = 62
    AdvancedMK2 = 63
    CompassCOP = 64
    DMPXR100 = 65
    DoorIOCB = 66
    ECU1500 = 67
    ECU2500 = 68
    EliteCOP = 69
    EliteReader = 70
    ICU150 = 71
    ICU150EvKX = 72
    ICU150EvTX = 73
    ICU150N = 74
    ICU16 = 75
    ICU2X8 = 76
    ICU4 = 77
    ICU8 = 78
    Intellireader = 79
    Intrepid_ACU = 80
    KDC210 = 81
    KDC400 = 82
    KDC410 = 83
    KONE = 84
    KoneCOP = 85
    OtisCOP = 86
    Reader = 87
    SoftwareHouse = 88
    Spectra = 89
    TKE = 90
    TouchAccs = 91
    eIOCB = 92
    eWeb = 93
    uPass = 94
    eFlex = 95
    EdgeFlex = 96
    Unknown = 97
    Microglobal = 98
    Infiniti1 = 99
    Infiniti1Qty12 = 100
    ''' <summary>Panel families that Aurora's status screens test PanelType against.</summary>
    ACU = 94
    ECU = 95
    LCU = 96
    Intrusion = 97
    Aurora16 = 98
    BACnet = 99
    DMP = 100
    ''' <summary>
    ''' i1 through Generic_Ethernet count on from DMP and take 101 to 107, numbers no earlier member
    ''' uses.
    ''' </summary>
    i1
    i3
    ZKAXPanel
    ZKAXII
    KC
    ARC
    Generic_Ethernet
End Enum
End Namespace
