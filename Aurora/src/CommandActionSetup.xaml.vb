' Code-behind for a setup view that refreshes its root's enabled-state binding once on load and
' ties a "during time zone" check box to the chosen time zone. Picking the all-day zone forces the
' box checked and locks it, and any other zone re-enables it while leaving its checked state as it
' was.
Partial Public Class CommandActionSetup
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub CommandActionSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' This needs IsEnabled on the root to be bound in XAML, because GetBindingExpression
        ' returns Nothing when there is no binding.
        CommandActionSetupRoot.GetBindingExpression(System.Windows.UIElement.IsEnabledProperty).UpdateTarget()
    End Sub



    Private Sub TimeZoneComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If TimeZoneComboBox.SelectedItem IsNot Nothing Then
            ' SelectedItem is Object, so .TimeZone is resolved late-bound at run time, and TryCast
            ' gives Nothing when the value is not a TimeZone.
            Dim selectedTimeZone As TimeZone = TryCast(TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If selectedTimeZone IsNot Nothing Then
                If Equals(selectedTimeZone.ID, TimeZone.AllDay.ID) Then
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
