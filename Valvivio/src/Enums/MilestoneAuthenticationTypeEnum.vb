Namespace Enums
Public Enum MilestoneAuthenticationTypeEnum
    Basic = 0
    WindowsActiveDirectory = 1
End Enum
End Namespace
