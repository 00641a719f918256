Namespace Enums
''' <summary>Transaction codes of an input (CustomTransactionName.TransactionType).</summary>
Public Enum InputTransactions
    Shunted
End Enum
End Namespace
