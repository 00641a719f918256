' Checks whether the root certificate kept in application settings is installed in the local
' machine's trusted root store, and whether it passes validation there. The state is worked out
' once in the constructor and cached. Refresh works it out again and raises change notifications
' so that bound views read both properties afresh.
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports Valvivio.Enums

Friend Class RootCertificateViewModel
    Implements INotifyPropertyChanged

    Private _cert As X509Certificate2
    Private _state As CertificateState

    ''' <summary>
    ''' Read from settings on every access rather than cached, so it reflects whatever certificate
    ''' the settings currently hold.
    ''' </summary>
    Public ReadOnly Property Certificate As X509Certificate2
        Get
            Return ApplicationSettings.AppSettings.RootCertificate
        End Get
    End Property

    Public ReadOnly Property State As CertificateState
        Get
            Return _state
        End Get
    End Property

    Public Sub New()
        _state = GetState()
    End Sub

    Private Function GetState() As CertificateState
        If Not Certificate Is Nothing Then
            Try
                Using store As New System.Security.Cryptography.X509Certificates.X509Store(StoreName.Root, StoreLocation.LocalMachine)
                    ' OpenExistingOnly makes Open fail instead of creating the store if it is
                    ' missing.
                    store.Open(OpenFlags.OpenExistingOnly)
                    ' Passing True limits matches to certificates that validate.
                    Dim collection = store.Certificates.Find(X509FindType.FindByThumbprint, Certificate.Thumbprint, True)
                    If collection.Count >= 1 Then
                        Return CertificateState.Valid
                    End If
                End Using

                ' Runs only after the valid-only search finds nothing, so a certificate that is
                ' present but fails validation reports Invalid rather than Valid.
                Using store As New System.Security.Cryptography.X509Certificates.X509Store(StoreName.Root, StoreLocation.LocalMachine)
                    store.Open(OpenFlags.OpenExistingOnly)
                    Dim collection = store.Certificates.Find(X509FindType.FindByThumbprint, Certificate.Thumbprint, False)
                    If collection.Count >= 1 Then
                        Return CertificateState.Invalid
                    End If
                End Using
            Catch ex As Exception
                ' After logging, execution falls through to NotFound, so a store error reports the
                ' same as absence.
                Console.WriteLine(ex.ToString())
            End Try
        End If

        ' Also the result when settings hold no certificate.
        Return CertificateState.NotFound
    End Function

    Public Sub Refresh()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Certificate)))
        _state = GetState()
        ' Raised only after _state is reassigned, so listeners read the new value.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(State)))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
