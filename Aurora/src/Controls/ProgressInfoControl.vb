Imports System.ComponentModel

''' <summary>
''' Shows the progress of a BackgroundWorker: InitialText until the worker reports, then the text
''' and percentage it reports. A worker that supports cancellation can be cancelled from here.
''' </summary>
Public Class ProgressInfoControl
    Inherits UserControl

    Private ReadOnly _text As New TextBlock With {.Margin = New Thickness(5), .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _progress As New ProgressBar With {.Margin = New Thickness(5), .Height = 18, .IsIndeterminate = True}
    Private ReadOnly _cancel As New Button With {.Margin = New Thickness(5), .Padding = New Thickness(10, 2, 10, 2), .HorizontalAlignment = HorizontalAlignment.Right}
    Private _worker As BackgroundWorker

    Public Sub New()
        _cancel.Content = If(ResourceTools.GetResource("Cancel"), "Cancel")
        AddHandler _cancel.Click, AddressOf CancelClick
        Dim panel As New DockPanel
        DockPanel.SetDock(_cancel, Dock.Right)
        DockPanel.SetDock(_text, Dock.Top)
        panel.Children.Add(_cancel)
        panel.Children.Add(_text)
        panel.Children.Add(_progress)
        Content = panel
    End Sub

    Public Property InitialText As String
        Get
            Return _text.Text
        End Get
        Set(value As String)
            _text.Text = value
        End Set
    End Property

    Public Property Worker As BackgroundWorker
        Get
            Return _worker
        End Get
        Set(value As BackgroundWorker)
            If _worker IsNot Nothing Then RemoveHandler _worker.ProgressChanged, AddressOf WorkerProgressChanged
            _worker = value
            _progress.IsIndeterminate = True
            If _worker IsNot Nothing Then AddHandler _worker.ProgressChanged, AddressOf WorkerProgressChanged
            _cancel.Visibility = If(_worker IsNot Nothing AndAlso _worker.WorkerSupportsCancellation, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    Private Sub WorkerProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        _progress.IsIndeterminate = False
        _progress.Value = e.ProgressPercentage
        If TypeOf e.UserState Is String Then _text.Text = CStr(e.UserState)
    End Sub

    Private Sub CancelClick(sender As Object, e As RoutedEventArgs)
        If _worker IsNot Nothing AndAlso _worker.IsBusy Then _worker.CancelAsync()
    End Sub

End Class
