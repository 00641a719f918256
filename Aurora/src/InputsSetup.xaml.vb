' Code-behind for the inputs setup view. On load it refreshes the IsEnabled binding of each
' generated row in the inputs grid. It also filters a collection view down to auxiliary outputs
' numbered below 9.
Imports System.Windows
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Public Class InputsSetup
    Private Sub InputsSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        Dim itemsSource As IEnumerable = TryCast(InputsSetupGrid.ItemsSource, IEnumerable)
        If itemsSource Is Nothing Then Return

        For Each item In itemsSource
            ' Rows not yet generated give Nothing and are skipped.
            Dim row As GridViewRow = TryCast(InputsSetupGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
            If row IsNot Nothing Then
                row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
            End If
        Next
    End Sub

    Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        ' CType throws if the view holds anything other than an AuxiliaryOutput. For example,
        ' Number 8 is accepted and Number 9 is rejected.
        If CType(e.Item, AuxiliaryOutput).Number < 9 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If

    End Sub

End Class
