Namespace Enums
''' <summary>Transaction codes of an IOCB output; the numbers are TransactionType's.</summary>
Public Enum IOCBOutputTransactions
    Pulse = 300
End Enum
End Namespace
