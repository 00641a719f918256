' Shows and controls one intrusion partition, which it reads from DataContext. The constructor
' sets up the base control and subscribes to the shared default image for partitions. Loaded
' records the current status. After that, each "Status" change is compared with that record, and
' the alarm sound plays for a fixed set of statuses before the record is updated. Unloaded
' detaches PropertyHasChanged from the partition. The Arm, ArmWithMaster and Disarm handlers call
' the partition and turn failures into localized message boxes.
Imports Valvivio.Enums, System.ComponentModel
Imports System.Windows

Partial Public Class PartitionStatus
    Inherits AuroraTogglableDeviceStatus

    ''' <summary>
    ''' Last status handled, held as a boxed [Enum], so Equals matches only the same enum type and
    ''' value. It is Nothing until Loaded runs, so any status counts as a change before then.
    ''' </summary>
    Private oldStatus As [Enum]

    Sub New()

        InitializeComponent()

        Me.Initialize(Me.RootElement, DeviceImage)

        ' First throws InvalidOperationException if settings hold no default image entry for
        ' DeviceType.IntrusionPartition, so the control cannot be built without one.
        AddHandler ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = DeviceType.IntrusionPartition).PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(DeviceType.IntrusionPartition)
    End Sub
    Private Sub PartitionStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the control is visible.
        Me.RefreshTimerEnabled = Me.IsVisible
    End Sub

    Private Sub PartitionStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' DirectCast throws if DataContext is not an IntrusionPartition. A Nothing DataContext
        ' fails on .Status.
        Me.oldStatus = DirectCast(Me.DataContext, IntrusionPartition).Status
    End Sub


    Protected Overrides Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Status"
                ' Example: a "Status" notification with Armed while oldStatus is already Armed
                ' does nothing. A change from Disarmed to Armed passes this test.
                If Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, Me.oldStatus).Equals(False) Then

                    ' The sound plays for these 13 statuses. Or evaluates every operand, so
                    ' DataContext is cast and read once per listed status.
                    If Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Alarm_and_Unsealed).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Armed_with_Alarm).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Disarmed).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Early_Open_Period).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Late_Open_Period).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Late_Close_Period).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Alarm_Late_Close_Period).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Alarm_Early_Open_Period).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Alarm_Processing).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Regular_Walk_Test).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Entering_TestMode).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Exiting_TestMode).Equals(True) _
                            Or Equals(DirectCast(Me.DataContext, IntrusionPartition).Status, IntrusionPartitionStatus.Armed).Equals(True) Then

                        ' Background mode returns at once. A later Play replaces a sound still
                        ' playing, so quick status changes do not queue up.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    ' The record is updated on every real change, including ones with no sound, so
                    ' the next comparison is against the latest status.
                    Me.oldStatus = DirectCast(Me.DataContext, IntrusionPartition).Status
                End If
        End Select
    End Sub

    Private Sub PartitionStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' This uses the DataContext present at unload. If DataContext was swapped earlier, only
        ' the current object is detached.
        RemoveHandler DirectCast(Me.DataContext, IntrusionPartition).PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    ''' <summary>
    ''' Calls Arm(False). ArmWithMaster differs only by passing True.
    ''' </summary>
    Private Sub Arm(sender As Object, e As RoutedEventArgs)
        Try

            DirectCast(Me.DataContext, IntrusionPartition).Arm(False)

        Catch exSec As System.Security.SecurityException
            ' The title carries the security exception's message, and the same title is placed
            ' into the NoPermission format as {0}.
            Dim Title As String = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), exSec.Message)
            Dim Body As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), Title)
            MessageBox.Show(Body, Title, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            Dim Message As String = ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ' The log entry is a fixed header, a newline, ex.ToString, another newline and the
            ' stack trace. The user sees only the localized message.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(Message, ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Same error handling as Arm, but calls Arm(True).
    ''' </summary>
    Private Sub ArmWithMaster(sender As Object, e As RoutedEventArgs)
        Try

            DirectCast(Me.DataContext, IntrusionPartition).Arm(True)

        Catch exSec As System.Security.SecurityException
            Dim Title As String = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), exSec.Message)
            Dim Body As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), Title)
            MessageBox.Show(Body, Title, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            Dim Message As String = ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(Message, ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Same error handling as Arm, but calls Disarm with no arguments.
    ''' </summary>
    Private Sub Disarm(sender As Object, e As RoutedEventArgs)
        Try

            DirectCast(Me.DataContext, IntrusionPartition).Disarm()

        Catch exSec As System.Security.SecurityException
            Dim Title As String = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), exSec.Message)
            Dim Body As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), Title)
            MessageBox.Show(Body, Title, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            Dim Message As String = ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(Message, ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
End Class
