' Window that hosts a DialogViewModel. It centres itself on a black background, closes when the
' current view model raises CloseWindow, and on closing saves and disposes its content if that
' content is a StatusDock. Handlers follow DataContext changes, so only the current view model can
' close it.
Imports System.Windows

''' <summary>
''' Interaction logic for ValvivioDialogWindow.xaml
''' </summary>
Partial Public Class ValvivioDialogWindow
    Private Sub ValvivioDialogWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = Media.Brushes.Black
    End Sub

    Private Sub ValvivioDialogWindow_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldViewModel As DialogViewModel = TryCast(e.OldValue, DialogViewModel)
        ' Unsubscribing stops a replaced view model from closing this window.
        If oldViewModel IsNot Nothing Then RemoveHandler oldViewModel.CloseWindow, AddressOf CloseWindow
        Dim viewModel As DialogViewModel = TryCast(DataContext, DialogViewModel)
        If viewModel Is Nothing Then Return

        ' A DataContext that is not a DialogViewModel leaves the window with no close
        ' subscription.
        AddHandler DirectCast(DataContext, DialogViewModel).CloseWindow, AddressOf CloseWindow
    End Sub
    Protected Overridable Sub CloseWindow()
        Close()
    End Sub

    Private Sub ValvivioDialogWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim dock = TryCast(Content, StatusDock)
        If dock Is Nothing Then Return

        ' The layout is serialized before Dispose, while the dock is still usable.
        dock.SerializeLayout()
        dock.Dispose()
    End Sub
End Class
