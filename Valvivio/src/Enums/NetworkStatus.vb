Namespace Enums
Public Enum NetworkStatus
    Unknown = 0
    NotAvailable = 1
End Enum
End Namespace
