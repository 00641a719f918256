' A WPF page that hosts a card format setup control and passes save, exit-confirmation and refresh
' calls through to it. On load it hooks the navigation service's Navigating event, updates the
' control's Visibility binding and reports a missing database. The handler cancels navigation when
' the database is unreachable or the control declines to exit, and unhooks itself once leaving is
' allowed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Public Class CardFormatSetupPage

    Private Sub CustomFormatSetupPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        UpdatePermissionBindings()
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Else

        End If
    End Sub

    Private Sub UpdatePermissionBindings()
        CardFormatSetupControl.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

    Public Function Save() As Boolean
        Return CardFormatSetupControl.Save()
    End Function

    Public Function ConfirmExit() As Boolean
        Return CardFormatSetupControl.ConfirmExit()
    End Function

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If DatabaseState.CanConnect() Then
            If ConfirmExit() Then
                ' Unhooking once the exit is confirmed stops later navigations from asking this
                ' page's control again.
                RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
            Else
                e.Cancel = True
            End If
        Else
            MessageBox.Show(LocalizationExtension.GetResource("NavigationCancelledDBConnection"))
            e.Cancel = True
        End If
    End Sub

    Public Sub Refresh()
        CardFormatSetupControl.Refresh()
    End Sub

End Class
