Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Controls
Imports Valvivio.Controls.Panels.BaseClasses
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.Button
Imports System.Windows.Controls.Control
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' Interaction logic for DoorStatus.xaml
''' </summary>
Public Class DoorStatus
    Inherits AuroraTogglableDeviceStatus

    Public Shared TimedUnlockCommand As New System.Windows.Input.RoutedCommand
    ''' <summary>
    ''' Value for unlock until to hold on to when opening menu.
    ''' </summary>
    ''' <remarks></remarks>
    Private unlockUntilValue As Date
    ''' <summary>
    ''' The values are held boxed so that Object.Equals compares both enum type and value.
    ''' </summary>
    Private oldArmedStatus As System.Enum
    Private oldStatus As System.Enum

#Region "Initialization"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        '***INITIALIZATION MUST BE THE FIRST CODE**********************
        ' the initialize method requires the DeviceImage Object
        ' to be constructed so it must come after InitializeComponent for the 
        ' control xaml to execute
        ' it also requires the root element of this control for the binding to 
        ' layout height
        Initialize(RootElement, DeviceImage)

        ' First throws if no default image of type Door exists, which stops construction.
        Dim doorDefaultImage = ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = DeviceType.Door)
        AddHandler doorDefaultImage.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf DefaultImageHasChanged)
        FollowDefaultImage(DeviceType.Door)

    End Sub

    Private Sub DoorStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the tile is visible.
        RefreshTimerEnabled = IsVisible
    End Sub

    Private Sub DoorStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' Taking the baseline at load keeps the first notification from sounding for the state
        ' the door already had. DataContext must already be a Door here.
        oldArmedStatus = CType(DataContext, Door).ArmedStatus
        oldStatus = CType(DataContext, Door).Status
    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "ArmedStatus"
                ' Comparing with the last seen value plays a sound only on a real change, not
                ' on every repeated notification.
                If Not Object.Equals(CType(DataContext, Door).ArmedStatus, oldArmedStatus) Then
                    If Object.Equals(CType(DataContext, Door).ArmedStatus, ArmedStatus.Armed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorLock, AudioPlayMode.Background)
                    ElseIf Object.Equals(CType(DataContext, Door).ArmedStatus, ArmedStatus.Disarmed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorUnlock, AudioPlayMode.Background)
                    End If
                    oldArmedStatus = CType(DataContext, Door).ArmedStatus
                End If
            Case "Status"
                If Not Object.Equals(CType(DataContext, Door).Status, oldStatus) Then
                    If Object.Equals(CType(DataContext, Door).Status, DeviceStatus.Alarm) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = CType(DataContext, Door).Status
                End If
        End Select
    End Sub

#End Region

#Region "Context Menu"

    Private Sub UpdatePermissionBindings()
        ' Either role shows the item, since the one item both locks and unlocks depending on
        ' the armed state.
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse
            TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Collapsed
        End If

        'update the visibility of all the permission elements
        PulseMenuItem.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        TimedUnlockMenuItem.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Handle Pulse Context Menu option
    ''' </summary>
    Private Sub PulseDevice(sender As Object, e As RoutedEventArgs)
        Try

            Dim currentDoor As Door = CType(DataContext, Door)
            currentDoor.Pulse()

        Catch ex As System.Security.SecurityException
            Dim Title As String = LocalizationExtension.GetResource("Pulse", Nothing)
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Title)
            MessageBox.Show(Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim Message As String = LocalizationExtension.GetResource("PulseError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Pulse Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(Message, LocalizationExtension.GetResource("Pulse", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Handle Timed Unlock Context Menu option
    ''' </summary>
    Private Sub CommandBinding_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try

            ' With no command parameter the time last taken from the picker is used; otherwise
            ' the parameter is converted to Integer, and a failed conversion ends in the
            ' general error handler.
            CType(DataContext, Door).TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CType(e.Parameter, Integer)))

            'close the menu
            RootElementMenu.IsOpen = False

        Catch ex As System.Security.SecurityException
            Dim Title As String = LocalizationExtension.GetResource("TimedUnlock", Nothing)
            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Title)
            MessageBox.Show(Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As InvalidOperationException
            Dim Message As String = LocalizationExtension.GetResource("BadTimedUnlockValue", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(Message, LocalizationExtension.GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim Message As String = LocalizationExtension.GetResource("TimedUnlockError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(Message, LocalizationExtension.GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Always executable; permission is enforced by the item's visibility and by the
        ' SecurityException handler.
        e.CanExecute = True
    End Sub

    Private Sub UnlockUntil_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim picker = CType(e.OriginalSource, RadDateTimePicker)
        If picker.SelectedValue.HasValue Then
            picker.DateTimeText = CStr(picker.SelectedValue.Value)
            unlockUntilValue = picker.SelectedValue.Value
        End If
    End Sub

    Private Sub UnlockUntil_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Capturing the time once keeps both bounds on the same instant. Opened at 14:00, the
        ' range runs from 14:05 to 14:00 seven days later, and 14:05 is preselected.
        Dim now As Date = Date.Now
        UnlockUntil.DisplayDateStart = now.AddMinutes(5)
        UnlockUntil.DisplayDateEnd = now.AddDays(7)
        ' This runs every time the item is shown, so the window and the default move forward
        ' with each opening.
        UnlockUntil.SelectedValue = UnlockUntil.DisplayDateStart
    End Sub

    Private Sub UnlockUntil_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim picker = TryCast(e.Source, RadDateTimePicker)

        If picker IsNot Nothing Then
            ' Typed text is committed only when focus leaves, and it is parsed in the current
            ' culture. Unparsable text resets the value to five minutes from now, the earliest
            ' time allowed.
            Try
                picker.SetValue(RadDateTimePicker.SelectedValueProperty, Date.Parse(CStr(picker.GetValue(RadDateTimePicker.DateTimeTextProperty))))
            Catch ex As Exception
                'If the text entered in the date time text is invalid, the selectedvalue will automatically revert to the last valid text.
                'But, the date is displayed as formatted, and not how the user typed it. Setting the control to a valid formatted date text will fix the display of the 
                'last selectedValue. This needs to be done after the change date is done which is on SE = ChangeDate Completed.
                picker.SetValue(RadDateTimePicker.SelectedValueProperty, Date.Now.AddMinutes(5))
            End Try
        End If
    End Sub

#End Region

    Private Sub DoorStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' A new delegate to the same method on this instance matches the one that was added,
        ' so this removes it. DataContext must still be a Door here.
        RemoveHandler CType(DataContext, Door).PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf PropertyHasChanged)
    End Sub

End Class
