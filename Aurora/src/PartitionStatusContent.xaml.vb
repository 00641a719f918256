Imports System.Security
Imports System.Threading
Imports System.Windows.Threading
Imports Valvivio.ResourceTools

Partial Public Class PartitionStatusContent

    ''' <summary>
    ''' Shared routed commands bound from the markup. Each handler acts on the IntrusionPartition
    ''' that is the data context of the element that raised the command.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand
    Public Shared ArmWithMasterCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand

    ''' <summary>
    ''' Stays Nothing until RefreshTimer is first read.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    Public Sub New()
        InitializeComponent()
    End Sub


    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            ' The timer is created lazily and started at once, so the first read always returns a
            ' running timer. TextMode_Unchecked and the Unloaded handler therefore stop it right
            ' after that read.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                ' Ticks every second on the dispatcher thread, so RefreshDeviceStatus can touch
                ' bound objects directly.
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        ' A tick does nothing unless the data context is a PartitionStatusViewModel with a
        ' selected panel.
        Dim vm As PartitionStatusViewModel = TryCast(Me.DataContext, PartitionStatusViewModel)
        If vm IsNot Nothing Then
            If vm.SelectedPanel IsNot Nothing Then
                ' The cast to ICU throws inside the tick handler if the selected panel is of
                ' another type.
                For Each icuPartition In CType(vm.SelectedPanel, ICU).Partitions
                    icuPartition.RefreshStatus()
                Next
            End If
        End If
    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' OriginalSource is typed Object, so DataContext and the cast are resolved at run
            ' time. False requests a plain arm; ArmWithMasterCommand passes True.
            CType(e.OriginalSource.DataContext, IntrusionPartition).Arm(False)
        Catch ex As SecurityException
            ' On a permission failure, the exception message goes into the title, and that title
            ' is also substituted into the NoPermission text. Any other failure shows a fixed
            ' message with no details.
            Dim title As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Enabled only when the principal has CanArm, the source element has a data context, and
        ' its Number is below 9. For example, partition 8 qualifies and partition 9 does not.
        ' AndAlso skips the cast when the context is Nothing.
        If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso _
            e.OriginalSource.DataContext IsNot Nothing AndAlso
            CType(e.OriginalSource.DataContext, IntrusionPartition).Number < 9 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub ArmWithMasterCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' True requests arming with master; errors are handled as in ArmCommand_Executed.
            CType(e.OriginalSource.DataContext, IntrusionPartition).Arm(True)
        Catch ex As SecurityException
            Dim title As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ArmWithMasterCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Same role, context and number checks as ArmCommand_CanExecute.
        If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso _
            e.OriginalSource.DataContext IsNot Nothing AndAlso
            CType(e.OriginalSource.DataContext, IntrusionPartition).Number < 9 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, IntrusionPartition).Disarm()
        Catch ex As SecurityException
            Dim title As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Same context and number checks as arming, but requires the CanDisarm role instead.
        If Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso _
            e.OriginalSource.DataContext IsNot Nothing AndAlso
            CType(e.OriginalSource.DataContext, IntrusionPartition).Number < 9 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' If the timer does not exist yet, this read creates and starts it, and Stop then halts
        ' it.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        ' Resumes one-second polling while text mode is on.
        RefreshTimer.Start()
    End Sub

    Private Sub PartitionStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        ' Polling is stopped before the view model is disposed, so no later tick reaches a
        ' disposed view model.
        RefreshTimer.Stop()
        Dim vm As PartitionStatusViewModel = TryCast(DataContext, PartitionStatusViewModel)
        If vm IsNot Nothing Then
            vm.Dispose()
        End If
    End Sub
End Class
