' Shows software connection status in a Widget pane. A SoftwareConnectionsViewModel is both the
' rendered Title and the content's DataContext, and no properties are exposed.
Imports System.Windows

Friend Class SoftwareConnectionsWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("SoftwareConnectionsWidgetTitleTemplate"), DataTemplate)
        Me._vm = New SoftwareConnectionsViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(SoftwareConnectionsContent))
        ' Without this, the content would have no DataContext for its bindings.
        CType(MyBase.Content, SoftwareConnectionsContent).DataContext = Me._vm
    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(FindResource("SoftwareConnectionsWidgetTitleTemplate"), DataTemplate)
        Me._vm = New SoftwareConnectionsViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(SoftwareConnectionsContent))
        CType(MyBase.Content, SoftwareConnectionsContent).DataContext = Me._vm

    End Sub

    Private _vm As SoftwareConnectionsViewModel

End Class
