Namespace Enums
''' <summary>The status an intrusion panel reports for a partition, as the intrusion service stores it in DeviceStatus.</summary>
Public Enum IntrusionPartitionStatus
    Disarmed
    Away
    EntryDelay
    ExitDelay
    Home
    MatrixNeedToSetClock
    ProgramMode
    UlAway
    UlHome
    Alarm
    FailToArm
    Instant
    Night
    ForceArmed
    Chime
    NotReady
    PartialArmed
    Disarm
    EventsRequested
    ParametersRequested
    Faulted
    Alarm_and_Unsealed
    Armed_with_Alarm
    Early_Open_Period
    Late_Open_Period
    Late_Close_Period
    Alarm_Late_Close_Period
    Alarm_Early_Open_Period
    Alarm_Processing
    Regular_Walk_Test
    Entering_TestMode
    Exiting_TestMode
    Armed
    SystemArmed
End Enum
End Namespace
