Imports System.Windows

''' <summary>
''' Gateway status pane: the gateways (ApplicationSettings.Gateways) with their addresses and
''' status, in a read-only grid.
''' </summary>
Friend Class GatewayStatusWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("GatewayStatusWidgetTitleTemplate"), DataTemplate)
        Me.Title = New GatewayStatusViewModel With {.Title = Me.Title}
        MyBase.Content = New DataGrid With {.ItemsSource = ApplicationSettings.Gateways, .IsReadOnly = True, .AutoGenerateColumns = False}
        For Each column In {"Name", "MACAddress", "IP", "Status"}
            CType(MyBase.Content, DataGrid).Columns.Add(New DataGridTextColumn With {.Header = ResourceTools.GetResource(column), .Binding = New Data.Binding(column)})
        Next
    End Sub

    ''' <summary>
    ''' WidgetDescriptor.GetWidget builds every pane with its description as the title.
    ''' </summary>
    Public Sub New(title As Object)
        Me.New()
        Me.Header = title
        Me.Title.Title = title
    End Sub

End Class

''' <summary>
''' The gateway status pane's title object (the layout serializer sets its Title).
''' </summary>
Friend Class GatewayStatusViewModel
    Inherits StatusViewModel
    Public Property Title
End Class
