Namespace Enums
''' <summary>Transaction codes of an intrusion panel (CustomTransactionName.TransactionType).</summary>
Public Enum IntrusionPanelTransactions
    AcFailure
End Enum
End Namespace
