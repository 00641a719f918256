Namespace Enums
Public Enum TransactionStatus
    ''' <summary>Stored as N, H, C and R in Transaction.Status.</summary>
    [New] = 0
    Hold = 1
    Completed = 2
    RecordOnly = 3
    OnHold = Hold
    Complete = Completed
End Enum
End Namespace
