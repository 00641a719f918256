''' <summary>
''' The credential transaction photos widget: the online transactions of the chosen site and panel
''' (OnlineTransactionsViewModel), shown with the credential holders' photos.
''' </summary>
Friend Class CredentialTransactionPhotosViewModel
    Inherits OnlineTransactionsViewModel
End Class
