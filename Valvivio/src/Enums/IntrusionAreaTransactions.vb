Namespace Enums
''' <summary>Transaction codes of an intrusion area (CustomTransactionName.TransactionType).</summary>
Public Enum IntrusionAreaTransactions
    IntrusionAreaAlarm
End Enum
End Namespace
