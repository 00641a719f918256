''' <summary>
''' Asks for a password in a ValvivioDialogWindow styled with LoginDialogStyle; UserPassword holds
''' what was entered once the dialog is closed.
''' </summary>
Class LoginDialogViewModel
    Inherits DialogViewModel

    Public Property UserPassword As String = String.Empty

    ''' <summary>
    ''' OK of the dialog: takes the password from the PasswordBox handed as the parameter (its
    ''' Password cannot be bound), then closes as Close does.
    ''' </summary>
    Public Property Accept As Commands.RelayCommand = New Commands.RelayCommand(Sub(passwordInput) AcceptPassword(passwordInput))

    Private Sub AcceptPassword(passwordInput As Object)
        Dim box As System.Windows.Controls.PasswordBox = TryCast(passwordInput, System.Windows.Controls.PasswordBox)
        If box IsNot Nothing Then UserPassword = box.Password
        CloseChoice()
    End Sub

End Class
