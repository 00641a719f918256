''' <summary>
''' The dialog that lists the credentials of an opened BLE mobile credentials file (PersonPage's
''' Open credentials file): the file's credentials and the one chosen for the credential shown.
''' Close confirms (DialogResult True), Cancel drops the choice.
''' </summary>
Friend Class MobileBLESelectionViewModel
    Inherits DialogViewModel

    Private ReadOnly _credentialFile As MobileBLECredentialFile

    Public Sub New(credentialFile As MobileBLECredentialFile)
        _credentialFile = credentialFile
    End Sub

    ''' <summary>The dialog window; its DialogResult is set when the dialog closes.</summary>
    Public Property ParentVisual As Window
        Get
            Return TryCast(Parent, Window)
        End Get
        Set(value As Window)
            Parent = value
        End Set
    End Property

    ''' <summary>The credentials held in the file.</summary>
    Public ReadOnly Property Credentials As ObjectModel.Collection(Of MobileBLECredentialFile.Credential)
        Get
            Return _credentialFile.Credentials
        End Get
    End Property

    ''' <summary>The credential chosen; its OemInfo and RegistrationKey go to the credential shown.</summary>
    Public Property SelectedCredential As MobileBLECredentialFile.Credential
End Class

''' <summary>
''' The dialog that asks how a BLE mobile credential's registration key reaches the phone: shown on
''' screen (ShowKey True) or sent by email to the person. Close confirms, Cancel drops it.
''' </summary>
Friend Class MobileBLESendToPhoneViewModel
    Inherits DialogViewModel

    ''' <summary>The dialog window; its DialogResult is set when the dialog closes.</summary>
    Public Property ParentVisual As Window
        Get
            Return TryCast(Parent, Window)
        End Get
        Set(value As Window)
            Parent = value
        End Set
    End Property

    ''' <summary>True to show the key on screen; False to email it.</summary>
    Public Property ShowKey As Boolean
End Class

''' <summary>
''' The window that shows a BLE mobile credential's registration key.
''' </summary>
Friend Class MobileBLEShowKeyViewModel
    Inherits DialogViewModel

    Public Sub New(key As String)
        Me.Key = key
    End Sub

    ''' <summary>The registration key, upper case.</summary>
    Public ReadOnly Property Key As String
End Class
