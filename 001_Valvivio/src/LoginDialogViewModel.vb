''' <summary>
''' Asks for a password in a ValvivioDialogWindow styled with LoginDialogStyle; UserPassword holds
''' what was entered once the dialog is closed.
''' </summary>
Class LoginDialogViewModel
    Inherits DialogViewModel

    Public Property UserPassword As String = String.Empty

End Class
