' Distinct bit values 1, 2 and 4, which can be combined into one status with Or.
Namespace Enums
    Public Enum EPlexFileStatusFlag
        FileStatus5700_Open = 1
        FileStatus5700_CircFull = 2
        FileStatus5700_WriteProtected = 4
    End Enum
End Namespace
