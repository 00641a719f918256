Imports System.Windows

''' <summary>
''' Reset anti-passback pane. Its title is the view model (ResetAntiPassbackViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class ResetAntiPassbackWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("ResetAntiPassbackWidgetTitleTemplate"), DataTemplate)
        Me._vm = New ResetAntiPassbackViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(ResetAntiPassbackContent))
        CType(MyBase.Content, ResetAntiPassbackContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As ResetAntiPassbackViewModel

End Class
