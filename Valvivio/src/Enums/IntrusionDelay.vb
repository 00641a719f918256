Namespace Enums
''' <summary>The intrusion service's delay (ApplicationSettings.DSCDelay); 600 is the value it falls back on.</summary>
Public Enum IntrusionDelay
    [Default] = 600
End Enum
End Namespace
