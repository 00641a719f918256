' Code-behind for a panel card-count view. It stamps the time of the last refresh, polls the
' selected device's status every five seconds through a lazily created DispatcherTimer, and writes
' the selected site's active and inactive credential counts into two labels found by name. The
' timer starts on Loaded and stops on Unloaded, and Unloaded also disposes the view model when
' DataContext is a PanelCardCountViewModel. The buttons run a manual card-count refresh or a full
' person upload on the selected panel. DataContext is reached through late binding, so
' SelectedPanel and SelectedSite are resolved at run time.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading


Partial Public Class PanelCardCountContent

    ''' <summary>
    ''' Backing field for RefreshTimer; it stays Nothing until the property is first read.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    Private Sub CardCountGrid_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles CardCountGrid.DataContextChanged
        ' DataContext is typed Object, so selectedPanel is late-bound; checking DataContext first
        ' lets AndAlso stop before the member lookup.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.selectedPanel IsNot Nothing Then
            LastRefreshed.Content = Now()
        End If
    End Sub

    ''' <summary>
    ''' The first read creates the timer, hooks RefreshDevice to Tick, sets a 5 second interval and
    ''' starts it, so any first access leaves a running timer until Stop is called.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDevice
                _refreshTimer.Interval = New TimeSpan(0, 0, 5)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Sub CardCountGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles CardCountGrid.Loaded
        ' On later loads this resumes the timer that Unloaded stopped.
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread each tick: it refreshes the device status and then rewrites the
    ''' credential counts.
    ''' </summary>
    Private Sub RefreshDevice(sender As Object, e As EventArgs)
        If Me.DataContext.selectedPanel IsNot Nothing Then
            CType(Me.DataContext.SelectedPanel, Device).RefreshStatus()
            GetSiteCredentialNumbers()
        End If
    End Sub

    Private Sub PanelCardCountContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        ' Stopping first keeps further ticks away from a context that is about to be disposed.
        RefreshTimer.Stop()

        Dim vm As PanelCardCountViewModel
        ' TryCast yields Nothing for any other DataContext type, so Dispose is skipped instead of
        ' throwing.
        vm = TryCast(DataContext, PanelCardCountViewModel)
        If vm IsNot Nothing Then vm.Dispose()
    End Sub

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs) Handles Refresh.Click
        If DataContext.SelectedPanel IsNot Nothing Then
            CType(DataContext.SelectedPanel, Panel).RefreshCardCount()
            LastRefreshed.Content = Now()
            GetSiteCredentialNumbers()
        End If
    End Sub

    Private Sub Synchronize_Click(sender As Object, e As RoutedEventArgs) Handles Synchronize.Click
        If DataContext.SelectedPanel IsNot Nothing Then
            CType(DataContext.SelectedPanel, Panel).FullPersonUpload()
        End If
    End Sub

    Private Sub GetSiteCredentialNumbers()
        Dim currentSite As Site
        Dim content1 As Object
        Dim content2 As Object
        currentSite = DataContext.SelectedSite
        ' FindName returns Object, so the Content assignments below are late-bound.
        content1 = FindName("TotalActiveCred")
        content2 = FindName("TotalInactiveCred")
        content1.content = currentSite.NumberOfActiveCredentials
        content2.content = currentSite.NumberOfInactiveCredentials
    End Sub

End Class
