Namespace Enums
''' <summary>Transaction codes of an intrusion zone (CustomTransactionName.TransactionType).</summary>
Public Enum IntrusionZoneTransactions
    Active
End Enum
End Namespace
