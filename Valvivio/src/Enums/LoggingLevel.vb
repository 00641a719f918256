Namespace Enums
Public Enum LoggingLevel
    Standard = 0
    Enhanced = 1
End Enum
End Namespace
