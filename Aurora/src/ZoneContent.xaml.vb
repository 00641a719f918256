' Zone status view over a ZoneStatusViewModel. A one-second DispatcherTimer refreshes the status
' of each zone of the selected panel. The text-mode check box starts and stops that timer, and
' unloading stops it and disposes the view model. A routed toggle command arms or disarms the
' device behind the clicked element, enabled only while an intrusion panel is selected.
Imports System.Windows
Imports System.Windows.Input
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Partial Public Class ZoneStatusContent

    Private _refreshTimer As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' The timer is created and started on first access. A first call that stops it, as from
    ''' Unloaded, therefore creates it and stops it at once.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As System.Windows.Threading.DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Windows.Threading.DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Runs on the UI thread each tick and does nothing while there is no view model or no selected
    ''' panel.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim myPanelViewModel As ZoneStatusViewModel = TryCast(DataContext, ZoneStatusViewModel)
        If myPanelViewModel IsNot Nothing AndAlso myPanelViewModel.SelectedPanel IsNot Nothing Then
            For Each myZone As IntrusionZone In CType(myPanelViewModel.SelectedPanel, ICU).Zones
                myZone.RefreshStatus()
            Next
        End If
    End Sub

    Public Shared ToggleCommand As New RoutedCommand()

    ''' <summary>
    ''' The command's original source carries the device as its DataContext. A SecurityException
    ''' shows the permission message with the exception detail, and any other failure shows a
    ''' generic message.
    ''' </summary>
    Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As System.Security.SecurityException
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message)), String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotToggle", Nothing), LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToggleCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Enabled only for an intrusion-type panel; with no selected panel, CanExecute is False.
    ''' </summary>
    Private Sub ToggleCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim myPanel As ICU = CType(sender.datacontext.SelectedPanel, ICU)
        If myPanel IsNot Nothing AndAlso myPanel.PanelType = PanelType.Intrusion Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    Private Sub ZoneStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        Dim myPanelViewModel As ZoneStatusViewModel = TryCast(DataContext, ZoneStatusViewModel)
        If myPanelViewModel IsNot Nothing Then
            myPanelViewModel.Dispose()
        End If
    End Sub
End Class
