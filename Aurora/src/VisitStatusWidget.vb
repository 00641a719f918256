Imports System.Windows

''' <summary>
''' Visit status pane. TodaysVisitsOnly and PendingVisitsOnly only pass through to the view model. Its title is the view model (VisitStatusViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class VisitStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("VisitStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New VisitStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(VisitStatusContent))
        CType(MyBase.Content, VisitStatusContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As VisitStatusViewModel

    Public Property TodaysVisitsOnly As Boolean
        Get
            Return Me._vm.TodaysVisitsOnly
        End Get
        Set(value As Boolean)
            Me._vm.TodaysVisitsOnly = value
        End Set
    End Property

    Public Property PendingVisitsOnly As Boolean
        Get
            Return Me._vm.PendingVisitsOnly
        End Get
        Set(value As Boolean)
            Me._vm.PendingVisitsOnly = value
        End Set
    End Property

End Class
