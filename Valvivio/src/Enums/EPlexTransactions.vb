Namespace Enums
''' <summary>Transaction codes of a wireless lock (CustomTransactionName.TransactionType).</summary>
Public Enum EPlexTransactions
    ValidUnlock
End Enum
End Namespace
