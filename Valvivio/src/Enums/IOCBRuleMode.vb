Namespace Enums
Public Enum IOCBRuleMode
    NotUsed = 0
End Enum
End Namespace
