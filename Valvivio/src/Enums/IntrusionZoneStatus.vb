Namespace Enums
''' <summary>The status an intrusion panel reports for a zone, as the intrusion service stores it in DeviceStatus.</summary>
Public Enum IntrusionZoneStatus
    Normal
    Bypassed
    TroubleBypassed
    Violated
    Alarm
    Tampered
    Tamper
    Fault
    ZoneBypass
End Enum
End Namespace
