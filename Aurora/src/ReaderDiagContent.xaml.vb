' Code-behind for a reader diagnostics grid, driven by two independent 5 second DispatcherTimers.
' One timer asks the selected panel to start reader diagnostics. The other rebinds the grid to the
' panel's ReaderDiagnostics so that new results appear. Both timers start when the grid loads and
' stop when it unloads, and unloading also deletes the stored diagnostics. Clear pauses both
' timers, deletes and rebinds, then resumes them. The control's own Unloaded disposes a
' ReaderDiagViewModel context, and all DataContext access is late-bound.
Imports System.Data
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class ReaderDiagContent
    Private ReaderDiagList As List(Of DataRow)
    Private i As Integer

    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Drives SendPackage and ticks on its own schedule, apart from the grid refresh timer.
    ''' </summary>
    Private _sendPackageTimer As DispatcherTimer

    ''' <summary>
    ''' The first read creates the timer, wires RefreshDevice, sets 5 seconds and starts it, so the
    ''' Start in Loaded acts on an already running timer the first time.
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

    ''' <summary>
    ''' Built the same way as RefreshTimer, but wired to SendPackage.
    ''' </summary>
    Private ReadOnly Property SendPackageTimer As DispatcherTimer
        Get
            If _sendPackageTimer Is Nothing Then
                _sendPackageTimer = New DispatcherTimer()
                AddHandler _sendPackageTimer.Tick, AddressOf SendPackage
                _sendPackageTimer.Interval = New TimeSpan(0, 0, 5)
                _sendPackageTimer.Start()
            End If
            Return _sendPackageTimer
        End Get
    End Property

    Private Sub RefreshDevice(sender As Object, e As EventArgs)
        If DataContext.selectedPanel IsNot Nothing Then
            ' Reassigning ItemsSource on each tick makes the grid re-read ReaderDiagnostics and
            ' pick up rows added since the last tick.
            ReaderDiagGridView.ItemsSource = DataContext.SelectedPanel.ReaderDiagnostics
        End If
    End Sub

    Private Sub SendPackage(sender As Object, e As EventArgs)
        If DataContext.selectedPanel IsNot Nothing Then
            ' Only requests a run; its results reach the grid later through RefreshDevice.
            DataContext.SelectedPanel.StartReaderDiagonostics()
        End If
    End Sub

    Private Sub ReaderDiagGridView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles ReaderDiagGridView.DataContextChanged
        If DataContext IsNot Nothing AndAlso DataContext.selectedPanel IsNot Nothing Then
            ' Binding on context change fills the grid before the first refresh tick, which can
            ' come up to 5 seconds later.
            ReaderDiagGridView.ItemsSource = CType(DataContext.SelectedPanel, Panel).ReaderDiagnostics
        End If
    End Sub

    Private Sub ReaderDiagGridView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles ReaderDiagGridView.Loaded
        RefreshTimer.Start()
        SendPackageTimer.Start()
    End Sub

    Private Sub ReaderDiagGridView_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles ReaderDiagGridView.Unloaded
        ' Both timers stop before deletion, and any exception from the delete is swallowed, so
        ' unloading always completes.
        RefreshTimer.Stop()
        SendPackageTimer.Stop()
        If DataContext.selectedPanel IsNot Nothing Then
            Try
                DataContext.selectedPanel.DeleteReaderDiagnostics()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Clear_Click(sender As Object, e As RoutedEventArgs) Handles Clear.Click
        If DataContext.SelectedPanel IsNot Nothing Then
            ' Stopping and later restarting both timers resets their intervals, so the next tick
            ' comes a full 5 seconds after the clear.
            RefreshTimer.Stop()
            SendPackageTimer.Stop()
            Try
                DataContext.selectedPanel.DeleteReaderDiagnostics()
                ' If the delete throws, this rebind is skipped, but the timers still restart.
                ReaderDiagGridView.ItemsSource = DataContext.SelectedPanel.ReaderDiagnostics
            Catch ex As Exception
            End Try
            RefreshTimer.Start()
            SendPackageTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Separate from the grid's Unloaded handler; it disposes only when DataContext is a
    ''' ReaderDiagViewModel.
    ''' </summary>
    Private Sub ReaderDiagContent_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Unloaded
        Dim vm As ReaderDiagViewModel
        vm = TryCast(DataContext, ReaderDiagViewModel)
        If vm IsNot Nothing Then vm.Dispose()
    End Sub

End Class
