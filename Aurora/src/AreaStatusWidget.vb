Imports System.Windows

''' <summary>
''' Intrusion area status pane. TextMode only pass through to the view model. Its title is the view model (AreaStatusViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class AreaStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("AreaStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New AreaStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(AreaStatusContent))
        CType(MyBase.Content, AreaStatusContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As AreaStatusViewModel

    Public Property TextMode As Boolean
        Get
            Return Me._vm.TextMode
        End Get
        Set(value As Boolean)
            Me._vm.TextMode = value
        End Set
    End Property

End Class
