Namespace Enums
''' <summary>Transaction codes of a floor (CustomTransactionName.TransactionType).</summary>
Public Enum FloorTransactions
    ValidRelease
End Enum
End Namespace
