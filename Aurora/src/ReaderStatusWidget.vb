' Shows reader status in a Widget pane. A ReaderStatusViewModel serves as the pane's Title and as
' the content's DataContext; SelectedPanel and TextMode forward to it.
Imports System.Windows

Friend Class ReaderStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("ReaderStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New ReaderStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(ReaderStatusContent))
        CType(MyBase.Content, ReaderStatusContent).DataContext = Me._vm
    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(FindResource("ReaderStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New ReaderStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(ReaderStatusContent))
        ' The view model was built before this binding, so the title template and content share
        ' one instance.
        CType(MyBase.Content, ReaderStatusContent).DataContext = Me._vm

    End Sub

    Private _vm As ReaderStatusViewModel

    Public ReadOnly Property SelectedPanel As Panel
        Get
            Return Me._vm.SelectedPanel
        End Get
    End Property

    ''' <summary>
    ''' Setting TextMode writes to the view model, so any refresh of the view depends on the view
    ''' model raising a change.
    ''' </summary>
    Public Property TextMode As Boolean
        Get
            Return Me._vm.TextMode
        End Get
        Set(value As Boolean)
            Me._vm.TextMode = value
        End Set
    End Property

End Class
