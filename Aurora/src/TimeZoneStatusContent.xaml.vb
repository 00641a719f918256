' Shows a grid of time-zone statuses for the selected panel, polls them once a second while the
' grid is loaded, and lets the user toggle the selected time zones. The timer is created lazily,
' started when the grid loads and stopped when it unloads, and the view model is disposed when the
' whole control unloads.
Imports System.Windows
Imports System.Windows.Threading
Imports Telerik.Windows
Imports Telerik.Windows.Controls

Public Class TimeZoneStatusContent

    Private _refreshTimer As DispatcherTimer

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The first access builds the timer, wires its tick and starts it, so the Loaded handler's
    ''' Start call reaches a timer that is already running.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshTimeZoneStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Sub RefreshTimeZoneStatus(sender As Object, e As EventArgs)
        ' DataContext is read late-bound, and only ACU or ECU panels are refreshed on each tick.
        If Me.DataContext.selectedPanel IsNot Nothing Then
            If TypeOf Me.DataContext.selectedPanel Is ACU Then
                CType(Me.DataContext.selectedPanel, ACU).TimeZonesStatus.RefreshStatus()
            ElseIf TypeOf Me.DataContext.selectedPanel Is ECU Then
                CType(Me.DataContext.selectedPanel, ECU).TimeZonesStatus.RefreshStatus()
            End If
        End If
    End Sub

    Private Sub TimeZoneGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles TimeZoneGridView.Loaded
        RefreshTimer.Start()
    End Sub

    Private Sub TimeZoneGridView_Unloaded(sender As Object, e As RoutedEventArgs) Handles TimeZoneGridView.Unloaded
        RefreshTimer.Stop()
    End Sub

    Private Sub Toggle_Click(sender As Object, e As RoutedEventArgs) Handles Toggle.Click
        Dim timezones As New List(Of Integer)
        ' Each selected row adds its time-zone number, so rows for zones 3 and 5 give {3, 5}.
        For Each status As TimeZoneStatus In TimeZoneGridView.SelectedItems
            timezones.Add(status.TimeZoneSetting.Number)
        Next

        If Me.DataContext.selectedPanel IsNot Nothing And timezones.Count > 0 Then
            If Not TypeOf Me.DataContext.selectedPanel Is ICU Then
                CType(TimeZoneGridView.DataContext.SelectedPanel, Panel).ToggleTimeZones(timezones)
            End If

        End If
        ' The selection is cleared even when nothing was toggled, such as for an ICU panel or an
        ' empty selection.
        TimeZoneGridView.SelectedItems.Clear()

    End Sub

    Private Sub TimeZoneStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Only a TimeZoneStatusViewModel context is disposed, and any other context is left alone.
        Dim ViewModel = TryCast(Me.DataContext, TimeZoneStatusViewModel)
        If ViewModel IsNot Nothing Then
            ViewModel.Dispose()
        End If
    End Sub
End Class
