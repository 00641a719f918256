' Shows camera status in a dockable Widget pane. A CameraStatusViewModel is both the rendered
' Title and the DataContext of the CameraStatusContent control.
Imports System.Windows

Friend Class CameraStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("CameraStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New CameraStatusViewModel With {.Title = Me.Title}
        ' From here on, Title holds the view model; the original title survives only in the view
        ' model's Title.
        Me.Title = Me._vm
        SetContent(GetType(CameraStatusContent))
        CType(MyBase.Content, CameraStatusContent).DataContext = Me._vm
    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(FindResource("CameraStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New CameraStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(CameraStatusContent))
        CType(MyBase.Content, CameraStatusContent).DataContext = Me._vm

    End Sub

    Private _vm As CameraStatusViewModel


End Class
