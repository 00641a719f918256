Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace Certificates

    ''' <summary>
    ''' Creates the system's ECDSA (P-384) certificates: a self-signed root and end-entity
    ''' certificates signed by it, both with exportable private keys; puts them into and takes
    ''' them out of the local machine certificate store.
    ''' </summary>
    Public NotInheritable Class X509Certificate

        Private Const RootSubject As String = "CN=Access Control Root Certificate Authority"

        Private Sub New()
        End Sub

        Public Shared Function CreateRootCertificate() As X509Certificate2
            Dim key = NewKey()
            Dim request As New CertificateRequest(RootSubject, key, HashAlgorithmName.SHA384)
            request.CertificateExtensions.Add(New X509BasicConstraintsExtension(True, False, 0, True))
            request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign Or X509KeyUsageFlags.CrlSign, True))
            request.CertificateExtensions.Add(New X509SubjectKeyIdentifierExtension(request.PublicKey, False))
            Return request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(20))
        End Function

        Public Shared Function CreateEndEntityCertificate(rootCertificate As X509Certificate2, commonName As String) As X509Certificate2
            If rootCertificate Is Nothing OrElse Not rootCertificate.HasPrivateKey Then Return Nothing

            Dim key = NewKey()
            Dim request As New CertificateRequest(commonName, key, HashAlgorithmName.SHA384)
            request.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, False))
            request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyAgreement, False))
            request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1"), New Oid("1.3.6.1.5.5.7.3.2")}, False))

            Dim notAfter = DateTimeOffset.UtcNow.AddYears(5)
            If notAfter > rootCertificate.NotAfter Then notAfter = rootCertificate.NotAfter
            Dim serial = Guid.NewGuid().ToByteArray()
            serial(0) = CByte(serial(0) And &H7F)

            Using signed = request.Create(rootCertificate, DateTimeOffset.UtcNow.AddDays(-1), notAfter, serial)
                Return signed.CopyWithPrivateKey(key)
            End Using
        End Function

        '''<summary>Imports the certificate into the store: a self-signed root into the trusted roots, any other into the personal store.</summary>
        Public Shared Sub Export(certificate As X509Certificate2)
            Using store As New X509Store(StoreFor(certificate), StoreLocation.LocalMachine)
                store.Open(OpenFlags.ReadWrite)
                store.Add(certificate)
            End Using
        End Sub

        Public Shared Sub RemoveFromStore(certificate As X509Certificate2)
            Using store As New X509Store(StoreFor(certificate), StoreLocation.LocalMachine)
                store.Open(OpenFlags.ReadWrite)
                For Each stored In store.Certificates.Find(X509FindType.FindByThumbprint, certificate.Thumbprint, False)
                    store.Remove(stored)
                Next
            End Using
        End Sub

        Private Shared Function StoreFor(certificate As X509Certificate2) As StoreName
            Return If(certificate.Subject = certificate.Issuer, StoreName.Root, StoreName.My)
        End Function

        Private Shared Function NewKey() As ECDsaCng
            Dim parameters As New CngKeyCreationParameters With {.ExportPolicy = CngExportPolicies.AllowPlaintextExport}
            Return New ECDsaCng(CngKey.Create(CngAlgorithm.ECDsaP384, Nothing, parameters))
        End Function

    End Class

End Namespace
