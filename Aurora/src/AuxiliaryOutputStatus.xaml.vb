' A WPF status control for an auxiliary output that flips the device's relay from a menu item and
' shows that item only to users in the arm or disarm role. Refresh runs only while the control is
' visible, and it follows the default auxiliary output image as that setting changes. On load it
' records the device's status; each later Status notification is compared with it, an alarm sound
' plays in the background on a change to Alarm, and the record is then updated.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Partial Public Class AuxiliaryOutputStatus
  Inherits AuroraTogglableDeviceStatus
#Region "Private Members"
  ''' <summary>
  ''' Last status seen, so repeated Status notifications with an unchanged value play no sound
  ''' twice.
  ''' </summary>
  Private oldStatus As [Enum]
#End Region
#Region "Constructors"
  ''' <summary>
  ''' Creates a new instance for the class <see cref="AuxiliaryOutputStatus"/>.
  ''' </summary>
  Public Sub New()
    Me.InitializeComponent()
    Me.Initialize(Me.RootElement, Me.DeviceImage)

    ' First throws if the settings hold no default image of type AuxiliaryOutput.
    AddHandler (From x In ApplicationSettings.DefaultDeviceImages
                Where x.Type = DeviceType.AuxiliaryOutput).First.PropertyChanged, AddressOf Me.DefaultImageHasChanged
    FollowDefaultImage(DeviceType.AuxiliaryOutput)
  End Sub
#End Region

  Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
    Try
      DirectCast(Me.DataContext, AuxiliaryOutput).FlipRelay()
    Catch ex As Security.SecurityException
      ' A security exception is shown as a permission message, the NoPermission text formatted
      ' with the Toggle text, and is not logged.
      Dim message As String = LocalizationExtension.GetResource("Toggle")
      MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), message),
                      message,
                      MessageBoxButton.OK,
                      MessageBoxImage.Error)
    Catch ex As Exception
      Dim errorMsg As String = LocalizationExtension.GetResource("ToggleDeviceError")
      ' Logs a header, the exception text and its stack trace, each on its own line.
      ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", System.Environment.NewLine, ex.ToString, ex.StackTrace))
      MessageBox.Show(errorMsg, LocalizationExtension.GetResource("Toggle"), MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
  End Sub

  Private Sub AuxiliaryOutputStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
    Me.RefreshTimerEnabled = Me.IsVisible
  End Sub

  Private Sub AuxiliaryOutputStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Me.UpdatePermissionBindings()

    Me.oldStatus = CType(CType(Me.DataContext, AuxiliaryOutput).Status, [Enum])
  End Sub

  Private Sub UpdatePermissionBindings()
    ' The current principal must be a ValvivioPrincipal; either role is enough to show Toggle.
    If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
      Me.ToggleDeviceMenuItem.Visibility = Visibility.Visible
    Else
      Me.ToggleDeviceMenuItem.Visibility = Visibility.Collapsed
    End If
  End Sub

  Protected Overrides Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
    Select Case e.PropertyName
      Case "Status"
        If Not Equals(CType(Me.DataContext, AuxiliaryOutput).Status, Me.oldStatus) Then
          ' Sound plays only on a change into Alarm, not on leaving it.
          If Equals(CType(Me.DataContext, AuxiliaryOutput).Status, DeviceStatus.Alarm) Then
            My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
          End If

          Me.oldStatus = CType(CType(Me.DataContext, AuxiliaryOutput).Status, [Enum])
        End If
    End Select
  End Sub

  Private Sub AuxiliaryOutputStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    RemoveHandler CType(Me.DataContext, UniqueBase).PropertyChanged, New PropertyChangedEventHandler(AddressOf Me.PropertyHasChanged)
  End Sub

End Class
