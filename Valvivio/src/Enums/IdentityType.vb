Namespace Enums
''' <summary>How a ValvivioPrincipal signs in: its own password, a domain account (ADDS) or a local machine account (MSAM).</summary>
Public Enum IdentityType
    Valvivio = 0
    ADDS = 1
    MSAM = 2
End Enum
End Namespace
