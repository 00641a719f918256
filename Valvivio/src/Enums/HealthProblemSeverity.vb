Namespace Enums
Public Enum HealthProblemSeverity
    Normal = 0
    Warning = 1
    Critical = 2
    Unregistered = 3
End Enum
End Namespace
