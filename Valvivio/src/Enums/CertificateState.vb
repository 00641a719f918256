' Implicit values run NotFound 0, Invalid 1 and Valid 2.
Namespace Enums
Public Enum CertificateState
    NotFound = 0
    Invalid
    Valid
End Enum
End Namespace
