Namespace Enums
''' <summary>
''' The general kinds of transaction the transaction response page filters by: its type list reads
''' All 0, Alarms 1 and Events 2 (the values it passes on); TransactionRequest, a panel request
''' rather than a response, is kept out of that list.
''' </summary>
Public Enum GeneralTransactionType
    <LocalizedDescription("All", GetType(My.Resources.EnumResource))> All = 0
    <LocalizedDescription("Alarms", GetType(My.Resources.EnumResource))> Alarms = 1
    <LocalizedDescription("Events", GetType(My.Resources.EnumResource))> Events = 2
    <LocalizedDescription("TransactionRequest", GetType(My.Resources.EnumResource))> TransactionRequest = 3
End Enum
End Namespace
