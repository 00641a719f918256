' On load, refreshes the enabled state that the root grid takes from its permission binding. On
' each time-zone selection, it locks the during-time-zone check box checked for the all-day zone
' and unlocks it for any other zone.
Imports System.Windows
Imports System.Windows.Controls

Public Class VideoActionSetup

    Private Sub VideoActionSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'First update bindings to permissions
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' UpdateTarget pulls the current source value into IsEnabled, so the grid reflects
        ' permissions as they stand at load.
        Me.RootGrid.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If TimeZoneComboBox.SelectedItem IsNot Nothing Then
            Dim SelectedTimeZone As TimeZone = TryCast(TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If SelectedTimeZone IsNot Nothing Then
                If Equals(SelectedTimeZone.ID, TimeZone.AllDay.ID) Then
                    If Not DuringTimeZoneCheckBox.IsChecked Then
                        DuringTimeZoneCheckBox.IsChecked = True
                    End If
                    DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    ' Picking another zone only re-enables the box and keeps its checked state, so
                    ' a forced check stays until the user clears it.
                    DuringTimeZoneCheckBox.IsEnabled = True
                End If
            End If
        End If
    End Sub
End Class
