Namespace Enums
''' <summary>Transaction codes of an intrusion partition; the numbers are TransactionType's.</summary>
Public Enum IntrusionPartitionTransactions
    Armed = 117
End Enum
End Namespace
