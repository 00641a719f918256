Namespace Enums
''' <summary>
''' What a disaster recovery reads back from a panel besides its setup, as the option bits the
''' comms services test (Options "2" schedules and holidays, "4" credentials, "6" both).
''' </summary>
<Flags>
Public Enum DRFlags As Byte
    DRSchedules = 2
    DRCredentials = 4
End Enum
End Namespace
