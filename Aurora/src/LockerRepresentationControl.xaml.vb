' When the control loads, each generated row of the grid re-reads its IsEnabled binding, so row
' enablement reflects current permission values.
Imports System.Windows
Imports System.Windows.Controls

Public Class AuxiliaryOutputsSetup
    Inherits UserControl

    Private Sub AuxiliaryOutputsSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        Dim items = TryCast(AuxiliaryOutputsSetupGrid.ItemsSource, System.Collections.IEnumerable)

        If items IsNot Nothing Then
            For Each item In items
                ' ContainerFromItem returns Nothing for rows not yet generated, and those rows are
                ' skipped.
                Dim row = TryCast(AuxiliaryOutputsSetupGrid.ItemContainerGenerator.ContainerFromItem(item), Telerik.Windows.Controls.GridView.GridViewRow)

                If row IsNot Nothing Then
                    Dim be = row.GetBindingExpression(IsEnabledProperty)
                    be.UpdateTarget()
                End If
            Next
        End If


    End Sub

End Class
