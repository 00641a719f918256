Namespace Enums
''' <summary>Transaction codes of an IOCB input (CustomTransactionName.TransactionType).</summary>
Public Enum IOCBInputTransactions
    [Short]
End Enum
End Namespace
