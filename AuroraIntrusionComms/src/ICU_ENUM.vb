''' <summary>
''' Intrusion panel connection types held in ICUListType.Type (Panel.Type). 11 is the DMP XR550,
''' which is reached through its network module and is sent "!V2" straight after connecting.
''' </summary>
Public Enum ICU_ENUM As Integer
    ETHERNET_NET232_UDM = 11
End Enum
