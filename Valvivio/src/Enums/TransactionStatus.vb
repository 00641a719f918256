Namespace Enums
Public Enum TransactionStatus
    ''' <summary>Stored as N, H, C and R in Transaction.Status.</summary>
    [New] = 0
    Hold = 1
    Completed = 2
    RecordOnly = 3
    OnHold = Hold
    Complete = Completed
    Closed = Completed
    ''' <summary>Not a stored status: the response window hides it from the status choices.</summary>
    Disabled = 4
End Enum
End Namespace
