Imports System.Windows

''' <summary>
''' Elevator floor status pane. TextMode only pass through to the view model. Its title is the view model (FloorStatusViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class FloorStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("FloorStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New FloorStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(FloorStatusContent))
        CType(MyBase.Content, FloorStatusContent).DataContext = Me._vm
    End Sub

    Private _vm As FloorStatusViewModel

    Public Property TextMode As Boolean
        Get
            Return Me._vm.TextMode
        End Get
        Set(value As Boolean)
            Me._vm.TextMode = value
        End Set
    End Property

End Class
