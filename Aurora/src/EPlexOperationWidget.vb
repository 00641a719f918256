Imports System.Windows

''' <summary>
''' Wireless operations pane. Its title is the view model (EPlexOperationViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class EPlexOperationWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("EPlexOperationWidgetTitleTemplate"), DataTemplate)
        Me._vm = New EPlexOperationViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(EPlexOperationContent))
        CType(MyBase.Content, EPlexOperationContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As EPlexOperationViewModel

End Class
