Namespace Enums
''' <summary>The role of a stored X509 certificate in its chain (X509Certificate.CertificateType).</summary>
Public Enum X509CertificateType
    RootCa = 0
    Intermediary = 1
    EndEntity = 2
End Enum
End Namespace
