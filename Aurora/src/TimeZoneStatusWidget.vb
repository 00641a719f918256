Imports System.Windows

''' <summary>
''' Time zone (schedule) status pane. Its title is the view model (TimeZoneStatusViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class TimeZoneStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("TimeZoneStatusWidgetTitleTemplate"), DataTemplate)
        Me._vm = New TimeZoneStatusViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(TimeZoneStatusContent))
        CType(MyBase.Content, TimeZoneStatusContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As TimeZoneStatusViewModel

End Class
