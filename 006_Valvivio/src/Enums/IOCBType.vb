Namespace Enums
Public Enum IOCBType
    Undefined = 0
    Input = 1
    Output = 2
End Enum
End Namespace
