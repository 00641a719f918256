' File numbers 0 to 10 in one unbroken run, with Unknown as the last value, 10, rather than a
' negative code.
Namespace Enums
    Public Enum EPlexLockFile
        Identity = 0
        Settings = 1
        Holidays = 2
        Schedules = 3
        MasterUser = 4
        UserList = 5
        VoidFile = 6
        AuditList = 7
        BootFile = 8
        Settings2 = 9
        Unknown = 10
    End Enum
End Namespace
