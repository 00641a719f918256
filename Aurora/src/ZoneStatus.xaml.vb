' Shows an intrusion zone and plays an alarm sound when the zone's status changes to Alarm, Tamper
' or Fault. The last seen status is seeded on Loaded, so repeated notifications with the same
' status stay silent. The refresh timer follows visibility, and unloading detaches the zone's
' PropertyChanged handler.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports Valvivio.Enums

Public Class ZoneStatus : Inherits AuroraTogglableDeviceStatus

    Dim oldStatus As System.Enum


    Protected Overrides Sub PropertyHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

        Select Case e.PropertyName
            Case "Status"

                ' For example, a move from Fault to Alarm plays the sound again, but a second
                ' Alarm notification does not.
                If Not Object.Equals(CType(DataContext, IntrusionZone).Status, oldstatus) Then
                    If Object.Equals(CType(DataContext, IntrusionZone).Status, IntrusionZoneStatus.Alarm) Or Object.Equals(CType(DataContext, IntrusionZone).Status, IntrusionZoneStatus.Tamper) Or Object.Equals(CType(DataContext, IntrusionZone).Status, IntrusionZoneStatus.Fault) Then
                        ' Background play is asynchronous, so the UI thread does not wait for the
                        ' sound to finish.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = CType(DataContext, IntrusionZone).Status
                End If
        End Select

    End Sub
    Private Sub ZoneStatus_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        RefreshTimerEnabled = IsVisible
    End Sub

    Private Sub ZoneStatus_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        oldStatus = CType(DataContext, IntrusionZone).Status
    End Sub
    Private Sub ZoneStatus_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Detaching the handler stops the zone model from calling back into this unloaded control.
        RemoveHandler CType(DataContext, IntrusionZone).PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize(RootElement, DeviceImage)
        ' First throws InvalidOperationException if the defaults contain no IntrusionZone image.
        AddHandler (From Img In ApplicationSettings.DefaultDeviceImages Where Img.Type = Valvivio.Enums.DeviceType.IntrusionZone Select Img).First.PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(Valvivio.Enums.DeviceType.IntrusionZone)

    End Sub

End Class
