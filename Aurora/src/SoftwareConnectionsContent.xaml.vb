' Clears each selection in the grid, queued through the dispatcher so it runs after the current
' selection change finishes.
Imports System.Windows.Controls

Partial Public Class SoftwareConnectionsContent
    Private Sub SoftwareConnectionsGridView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Me.Dispatcher.BeginInvoke(Sub() SoftwareConnectionsGridView.UnselectAll())
    End Sub
End Class
