Imports System.Windows

''' <summary>
''' Reader diagnostics pane. Its title is the view model (ReaderDiagViewModel), which
''' the title template shows and the layout serializer reads and sets.
''' </summary>
Friend Class ReaderDiagWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("ReaderDiagWidgetTitleTemplate"), DataTemplate)
        Me._vm = New ReaderDiagViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(ReaderDiagContent))
        CType(MyBase.Content, ReaderDiagContent).DataContext = Me._vm
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

    Private _vm As ReaderDiagViewModel

End Class
