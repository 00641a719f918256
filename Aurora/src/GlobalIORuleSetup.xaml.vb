' On load, it re-reads the permission-driven IsEnabled bindings of the global IO dock panel and of
' each generated row in the rules grid. This makes their enabled state reflect the current source
' values.
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

''' <summary>
''' Interaction logic for GlobalIORuleSetup.xaml
''' </summary>
Partial Public Class GlobalIORuleSetup

    Private Sub GlobalIORuleSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        GlobalIOsDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        ' If ItemsSource is not enumerable, the row loop is skipped, but the panel has already
        ' been refreshed.
        Dim itemsSource As IEnumerable = TryCast(GlobalIORules.ItemsSource, IEnumerable)
        If itemsSource Is Nothing Then Return

        For Each item In itemsSource
            ' ContainerFromItem gives Nothing for rows not generated yet. Those rows are skipped
            ' and get their binding value when they are created.
            Dim row As GridViewRow = TryCast(GlobalIORules.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
            If row IsNot Nothing Then
                row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
            End If
        Next
    End Sub


End Class
