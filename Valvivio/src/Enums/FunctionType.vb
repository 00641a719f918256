Namespace Enums
Public Enum FunctionType
    EntryLock
    DeadlatchLock
    PrivacyLock
    ResidenceLock
    SwingboltLock
End Enum
End Namespace
