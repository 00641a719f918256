' Refreshes the view's permission-driven enabled state on load. It also ties the during-time-zone
' check box to the selected time zone, forcing the box checked and locked for the all-day zone.
Imports System.Windows
Imports System.Windows.Controls

Public Class MapActionSetup

    Private Sub MapActionSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'First update bindings to permissions
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Re-reads the source of the root's IsEnabled binding so that the permissions current at
        ' load time take effect.
        Me.MapActionSetupRoot.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If TimeZoneComboBox.SelectedItem IsNot Nothing Then
            ' Reads the item's TimeZone member by late binding; an item without a matching value
            ' falls through untouched.
            Dim SelectedTimeZone As TimeZone = TryCast(TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If SelectedTimeZone IsNot Nothing Then
                If Equals(SelectedTimeZone.ID, TimeZone.AllDay.ID) Then
                    If Not DuringTimeZoneCheckBox.IsChecked Then
                        DuringTimeZoneCheckBox.IsChecked = True
                    End If
                    DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    DuringTimeZoneCheckBox.IsEnabled = True
                End If
            End If
        End If
    End Sub
End Class
