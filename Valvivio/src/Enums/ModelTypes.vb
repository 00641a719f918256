Namespace Enums
Public Enum ModelTypes
    Invalid = 0
End Enum
End Namespace
