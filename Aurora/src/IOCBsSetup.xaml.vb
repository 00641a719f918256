' When the view loads, it makes each generated row in the three grids (IOCB inputs, outputs and
' rules) re-read its IsEnabled binding, so enabled states follow the current permissions. Each
' grid is handled on its own: a grid whose ItemsSource is not enumerable is passed over, and the
' other grids are still refreshed.
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

''' <summary>
''' Interaction logic for IOCBsSetup.xaml
''' </summary>
Partial Public Class IOCBsSetup
    Private Sub IOCBsSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        Dim inputsSource As IEnumerable = TryCast(IOCBInputsGrid.ItemsSource, IEnumerable)
        If inputsSource IsNot Nothing Then
            For Each item In inputsSource
                ' Only rows the grid has already created come back as GridViewRow. Other items
                ' give Nothing and bind normally once their rows are realised.
                Dim row As GridViewRow = TryCast(IOCBInputsGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        Dim outputsSource As IEnumerable = TryCast(IOCBOutputsGrid.ItemsSource, IEnumerable)
        If outputsSource IsNot Nothing Then
            For Each item In outputsSource
                Dim row As GridViewRow = TryCast(IOCBOutputsGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        ' The rules grid follows the same pattern as the inputs and outputs grids.
        Dim rulesSource As IEnumerable = TryCast(IOCBRules.ItemsSource, IEnumerable)
        If rulesSource IsNot Nothing Then
            For Each item In rulesSource
                Dim row As GridViewRow = TryCast(IOCBRules.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub
End Class
