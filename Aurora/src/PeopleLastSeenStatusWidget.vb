' Hosts the people-last-seen view in a Widget pane and ties the view model's lifetime to the
' pane's. The view model is the Title and the content's DataContext, and it is disposed along with
' the pane.
Imports System.Windows
Imports System.Windows.Controls

Friend Class PeopleLastSeenStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("PeopleLastSeenStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New PeopleLastSeenStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(PeopleLastSeenContent))
        ' The content is cast only to UserControl, which is all that is needed to set DataContext.
        CType(MyBase.Content, UserControl).DataContext = Me._vm
    End Sub
    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(FindResource("PeopleLastSeenStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New PeopleLastSeenStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(PeopleLastSeenContent))
        CType(MyBase.Content, UserControl).DataContext = Me._vm
    End Sub
    Dim _vm As PeopleLastSeenStatusViewModel

    ''' <summary>
    ''' The view model's timer would keep it reloading after the pane is closed, so it is disposed
    ''' with the pane.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Widget.OnPropertyChanged disposes the pane when IsHidden changes, which reaches this
        ' override. The base Dispose then disposes Content if it is IDisposable.
        If disposing Then Me._vm.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
