' Explicit values map Yes to 1 and No to 0.
Namespace Enums
Public Enum YesNo
    Yes = 1
    No = 0
End Enum
End Namespace
