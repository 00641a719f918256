Imports System.Security

''' <summary>
''' The certificate export dialog for a certificate with its private key (PKCS #12): the file and
''' the password that protects it.
''' </summary>
Friend Class ExportPrivateCertificateViewModel
    Inherits ExportPublicCertificateViewModel

    Public Property Password As SecureString

    Protected Overrides ReadOnly Property FileFilter As String
        Get
            Return "PKCS #12 (*.pfx)|*.pfx|*.*|*.*"
        End Get
    End Property

End Class
