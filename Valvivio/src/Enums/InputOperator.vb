Namespace Enums
Public Enum InputOperator
    NotUsed = 0
    Clear = 1
End Enum
End Namespace
