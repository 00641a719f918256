Imports System.Security

''' <summary>
''' The certificate export dialog for a certificate with its private key (PKCS #12): the file and
''' the password that protects it.
''' </summary>
Friend Class ExportPrivateCertificateViewModel
    Inherits ExportPublicCertificateViewModel

    Public Property Password As SecureString

    ''' <summary>
    ''' OK of the dialog: takes the password from the PasswordBox handed as the parameter (its
    ''' password cannot be bound), then closes as Close does.
    ''' </summary>
    Public Property Accept As Commands.RelayCommand = New Commands.RelayCommand(Sub(passwordInput) AcceptPassword(passwordInput))

    Private Sub AcceptPassword(passwordInput As Object)
        Dim box As System.Windows.Controls.PasswordBox = TryCast(passwordInput, System.Windows.Controls.PasswordBox)
        If box IsNot Nothing Then Password = box.SecurePassword
        CloseChoice()
    End Sub

    Protected Overrides ReadOnly Property FileFilter As String
        Get
            Return "PKCS #12 (*.pfx)|*.pfx|*.*|*.*"
        End Get
    End Property

End Class
