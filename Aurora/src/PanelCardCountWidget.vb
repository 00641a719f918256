Imports System.Windows

''' <summary>
''' Panel card count pane. Its title is the view model (PanelCardCountViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class PanelCardCountWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("PanelCardCountWidgetTitleTemplate"), DataTemplate)
        Me._vm = New PanelCardCountViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(PanelCardCountContent))
        CType(MyBase.Content, PanelCardCountContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As PanelCardCountViewModel

End Class
