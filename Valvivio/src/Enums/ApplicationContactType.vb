' Dealer is 0 and Customer is 1, although Customer is declared first.
Imports Valvivio.DAL

Namespace Enums
Public Enum ApplicationContactType
    Customer = 1
    Dealer = 0
End Enum
End Namespace
