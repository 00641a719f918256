Imports System.Globalization
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Data
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Friend Class ServerCertificateStateConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing, or a value that is not an X509Certificate2, is reported as NotFound.
        Dim cert As X509Certificate2 = TryCast(value, X509Certificate2)

        If cert IsNot Nothing Then
            Try
                'Check if cert is installed to Personal Cert Store
                Using store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
                    store.Open(OpenFlags.OpenExistingOnly)
                    ' The first search uses validOnly True, so Valid means the certificate is
                    ' present and passes validation. This order matters: if the two searches were
                    ' swapped, every present certificate would be reported as Invalid.
                    Dim foundCertificates = store.Certificates.Find(X509FindType.FindByThumbprint, cert.Thumbprint, True)
                    If foundCertificates.Count >= 1 Then
                        Return Enums.CertificateState.Valid
                    End If
                End Using

                'Check if cert is installed in Personal Cert Store. Not checking for validity
                Using store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
                    store.Open(OpenFlags.OpenExistingOnly)
                    ' Finds the certificate only when it is present but failed the validated
                    ' search.
                    Dim foundCertificates = store.Certificates.Find(X509FindType.FindByThumbprint, cert.Thumbprint, False)
                    If foundCertificates.Count >= 1 Then
                        Return Enums.CertificateState.Invalid
                    End If
                End Using
            Catch ex As Exception
                ' Errors, such as being denied access to the LocalMachine store, are written to
                ' the console and reported as NotFound.
                Console.WriteLine(ex.ToString)
            End Try
        End If

        Return Enums.CertificateState.NotFound
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Friend Class RootCertificateStateConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing, or a value that is not an X509Certificate2, is reported as NotFound.
        Dim cert As X509Certificate2 = TryCast(value, X509Certificate2)

        If cert IsNot Nothing Then
            Try
                'Check if cert is installed in Root Certificate Store
                Using store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
                    store.Open(OpenFlags.OpenExistingOnly)
                    Dim foundCertificates = store.Certificates.Find(X509FindType.FindByThumbprint, cert.Thumbprint, True)
                    If foundCertificates.Count >= 1 Then
                        Return Enums.CertificateState.Valid
                    End If
                End Using
                'Check if cert is installed in Root Certificate Store. Not checking for validity
                Using store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
                    store.Open(OpenFlags.OpenExistingOnly)
                    Dim foundCertificates = store.Certificates.Find(X509FindType.FindByThumbprint, cert.Thumbprint, False)
                    If foundCertificates.Count >= 1 Then
                        Return Enums.CertificateState.Invalid
                    End If
                End Using
            Catch ex As Exception
                ' Errors are written to the console and reported as NotFound.
                Console.WriteLine(ex.ToString)
            End Try
        End If
        Return Enums.CertificateState.NotFound
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
