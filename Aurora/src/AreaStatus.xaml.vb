' Status control for an intrusion area, bound through its DataContext. The constructor wires up
' the base control and follows the shared default image for intrusion areas. Loaded records the
' starting status, and PropertyHasChanged compares each later Status notification with that
' record, so the alarm sound plays only when the status moves into Alarm. Arm and Disarm forward
' the request to the area and report failures in a message box.
Imports System.ComponentModel
Imports System.Security

Public Class AreaStatus
    Inherits AuroraTogglableDeviceStatus

    ''' <summary>
    ''' The last status seen, so repeated notifications with an unchanged status do not replay the
    ''' sound.
    ''' </summary>
    Private oldStatus As [Enum]
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' associates the rootelement with the opacity mask functionality 
        ' and the list of elements that get changed with the source device's status...
        Initialize(RootElement, DeviceImage)

        ' First throws unless ApplicationSettings holds a default image entry of the IntrusionArea
        ' type.
        AddHandler ApplicationSettings.DefaultDeviceImages.Where(Function(x) x.Type = Enums.DeviceType.IntrusionArea).First.PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(Enums.DeviceType.IntrusionArea)

    End Sub

    Private Sub AreaStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the control is visible.
        RefreshTimerEnabled = Me.IsVisible
    End Sub

    Private Sub AreaStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Requires the DataContext to be an IntrusionArea at load, and sets the baseline for the
        ' first comparison.
        oldStatus = CType(Me.DataContext, IntrusionArea).Status
    End Sub

    ''' <summary>
    ''' We've inherited the PropertyHasChanged handler from the base AuroraDeviceStatus control.
    ''' We override it here to play the alarm sound when the area's status changes to alarmed.
    ''' </summary>
    Protected Overrides Sub PropertyHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Select Case e.PropertyName

            Case "Status"  ' capture the property change....
                ' Boxed enum values compare by value here. For example, two Alarm notifications in
                ' a row play the sound only on the first, because the second matches oldStatus.
                If (Not Object.Equals(CType(Me.DataContext, IntrusionArea).Status, oldStatus)) Then
                    If (Object.Equals(CType(Me.DataContext, IntrusionArea).Status, Enums.DeviceStatus.Alarm)) Then
                        ' Background mode returns at once, so the handler does not wait for the
                        ' sound to finish.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = CType(Me.DataContext, IntrusionArea).Status
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Detaches the status handler from the area so an unloaded control no longer reacts to its
    ''' changes.
    ''' </summary>
    Private Sub AreaStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' unhook the device status change event...
        RemoveHandler CType(Me.DataContext, UniqueBase).PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    Private Sub Arm(sender As Object, e As RoutedEventArgs)
        Try
            CType(Me.DataContext, IntrusionArea).Arm()
        Catch secEx As SecurityException
            Dim caption = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), secEx.Message)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim caption As String = ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(caption, ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors Arm, with the same split between permission failures and other errors.
    ''' </summary>
    Private Sub Disarm(sender As Object, e As RoutedEventArgs)
        Try
            CType(Me.DataContext, IntrusionArea).Disarm()
        Catch secEx As SecurityException
            Dim caption = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), secEx.Message)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim caption As String = ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(caption, ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
