' Shows panel status in a Widget pane. A PanelStatusViewModel is both the rendered Title and the
' PanelStatusContent control's DataContext; only the selected site is exposed.
Imports System.Windows

Friend Class PanelStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("PanelStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New PanelStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(PanelStatusContent))
        CType(MyBase.Content, PanelStatusContent).DataContext = Me._vm
    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(FindResource("PanelStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New PanelStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(PanelStatusContent))
        CType(MyBase.Content, PanelStatusContent).DataContext = Me._vm
    End Sub

    Private _vm As PanelStatusViewModel

    ''' <summary>
    ''' Unlike the other status widgets, this one exposes a Site rather than a Panel, and has no
    ''' TextMode.
    ''' </summary>
    Public ReadOnly Property SelectedSite As Site
        Get
            Return Me._vm.SelectedSite
        End Get
    End Property

End Class
