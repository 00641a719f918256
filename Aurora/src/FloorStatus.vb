' Status control for a floor device that adds a timed-unlock command and an armed-state sound to
' the shared togglable device behaviour. The timed-unlock menu holds a date-time picker. Its range
' is reset whenever its visibility changes. Both its selection and its typed text feed a stored
' date, which the command handler passes to the floor unless the command carries its own
' parameter. On load the control sets menu visibility from the current principal's roles and
' records the floor's armed status, which PropertyHasChanged compares against.
Imports System.ComponentModel
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls

Public Class FloorStatus : Inherits AuroraTogglableDeviceStatus

    ''' <summary>
    ''' Command to do a timed unlock.
    ''' </summary>
    Public Shared TimedUnlockCommand As RoutedCommand = New RoutedCommand

    Private Sub CommandBinding_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' A command parameter, when present, is converted to an integer and used instead of
            ' the picker's date; the menu closes only if the unlock call returns without throwing.
            DirectCast(DataContext, Floor).TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CInt(e.Parameter)))
            RootElementMenu.IsOpen = False
        Catch ex As SecurityException
            ' A SecurityException is shown as a permission message, with the caption filled into
            ' the NoPermission format string, and is not logged.
            Dim caption As String = GetResource("TimedUnlock", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As InvalidOperationException
            ' InvalidOperationException gets its own message about a bad value but is logged the
            ' same way as any other failure.
            Dim message As String = GetResource("BadTimedUnlockValue", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = GetResource("TimedUnlockError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Always enabled; permission failures surface instead as a SecurityException in the
        ' Executed handler.
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Holds the last date selected in the picker and is used as the unlock target when the command
    ''' has no parameter.
    ''' </summary>
    Private unlockUntilValue As Date

    Private Sub UnlockUntil_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim s As RadDateTimePicker = DirectCast(e.OriginalSource, RadDateTimePicker)
        ' A cleared selection is ignored, so the previously stored date stays.
        If Not s.SelectedValue.HasValue Then Return
        s.DateTimeText = s.SelectedValue.Value
        unlockUntilValue = s.SelectedValue.Value
    End Sub

    Private Sub UnlockUntil_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Dim timeNow As Date = Date.Now
        ' The window is reset relative to now on every visibility change: at 10:00 it spans 10:05
        ' today to 10:00 seven days later, and the selection defaults to 10:05.
        UnlockUntil.DisplayDateStart = timeNow.AddMinutes(5)
        UnlockUntil.DisplayDateEnd = timeNow.AddDays(7)
        UnlockUntil.SelectedValue = UnlockUntil.DisplayDateStart
    End Sub

    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, e As RoutedEventArgs)
        Dim textBox As RadDateTimePicker = TryCast(e.Source, RadDateTimePicker)
        If textBox IsNot Nothing Then
            Try
                ' Typed text is parsed into the selected value when focus leaves; text that will
                ' not parse falls back to five minutes from now, the picker's earliest allowed
                ' time.
                textBox.SetValue(RadDateTimePicker.SelectedValueProperty, Date.Parse(CStr(textBox.GetValue(RadDateTimePicker.DateTimeTextProperty))))
            Catch ex As Exception
                textBox.SetValue(RadDateTimePicker.SelectedValueProperty, Date.Now.AddMinutes(5))
            End Try
        End If
    End Sub

    Private Sub UpdatePermissionBindings()
        ' The toggle item needs either the CanArm or the CanDisarm role; the timed-unlock item
        ' keeps its own binding, which is only re-evaluated here.
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Visibility.Collapsed
        End If
        TimedUnlockMenuItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

    Private Sub FloorStatus_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles MyBase.IsVisibleChanged
        RefreshTimerEnabled = Me.IsVisible
    End Sub

    Private Sub FloorStatus_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        UpdatePermissionBindings()
        ' Recording the initial status means the sound plays only on a later change, not for the
        ' state the floor already had when loaded.
        oldArmedStatus = DirectCast(Me.DataContext, Floor).ArmedStatus
    End Sub

    Private oldArmedStatus As [Enum]
    Protected Overrides Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "ArmedStatus"
                ' Repeated ArmedStatus notifications with an unchanged value are filtered out, so
                ' entering Armed or PartArmed plays the sound once; any real change updates the
                ' stored value.
                If Not Object.Equals(DirectCast(Me.DataContext, Floor).ArmedStatus, oldArmedStatus) Then
                    If Object.Equals(DirectCast(Me.DataContext, Floor).ArmedStatus, ArmedStatus.Armed) Or Object.Equals(DirectCast(Me.DataContext, Floor).ArmedStatus, ArmedStatus.PartArmed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.elevatording, AudioPlayMode.Background)
                    End If
                    oldArmedStatus = DirectCast(Me.DataContext, Floor).ArmedStatus
                End If
        End Select
    End Sub

    Private Sub FloorStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        ' Detaches the floor's change handler so its notifications stop reaching this control
        ' after unload.
        RemoveHandler DirectCast(DataContext, Floor).PropertyChanged, AddressOf PropertyHasChanged
    End Sub
End Class
