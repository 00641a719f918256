Imports System.Windows

''' <summary>
''' Credential transaction photos pane. Its title is the view model (CredentialTransactionPhotosViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class CredentialTransactionPhotosWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("CredentialTransactionPhotosWidgetTitleTemplate"), DataTemplate)
        Me._vm = New CredentialTransactionPhotosViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(CredentialTransactionPhotosContent))
        CType(MyBase.Content, CredentialTransactionPhotosContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As CredentialTransactionPhotosViewModel

End Class
