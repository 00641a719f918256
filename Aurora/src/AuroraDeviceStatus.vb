' A WPF base tile for a device that polls its Device each second through a DispatcherTimer,
' counter-rotates its root element and device image, and exposes a read-only ShownImage produced
' by a multi-value converter. The RefreshTimerEnabled dependency property drives the timer: its
' change callback starts or stops it, Loaded sets it true and Unloaded sets it false. A
' DataContext change moves the PropertyChanged subscription to the new device, forwards those
' events to the subclass's PropertyHasChanged and recomputes ShownImage. Subclasses call
' FollowDefaultImage so that changes to a shared default image also recompute ShownImage while the
' tile is loaded.
Option Strict On

Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public MustInherit Class AuroraDeviceStatus
    Inherits System.Windows.Controls.UserControl

    Private _rootElement As FrameworkElement
    Private _deviceImage As System.Windows.Controls.Image
    Private _angle As Double
    Private _refreshTimer As DispatcherTimer
    Private _defaultImage As DefaultDeviceImage
    Protected WithEvents clickTimer As Timers.Timer
    Protected MustOverride Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
    ''' <summary>
    ''' Defaults to True; WPF does not run the change callback for the default value, so the
    ''' constructor starts the timer itself.
    ''' </summary>
    Public Shared ReadOnly RefreshTimerEnabledProperty As DependencyProperty = _
        DependencyProperty.Register("RefreshTimerEnabled", GetType(Boolean), GetType(AuroraDeviceStatus), _
                                    New UIPropertyMetadata(True, New PropertyChangedCallback(AddressOf RefreshTimerEnabledPropertyChanged)))

    Private Sub AuroraDeviceStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' After an Unloaded this is False; setting it True runs the change callback, which starts
        ' the timer.
        If Not RefreshTimerEnabled Then
            RefreshTimerEnabled = True
            RefreshTimer.Start()
        End If
        ' The shared default image is followed again, and a change made while unloaded is shown.
        If _defaultImage IsNot Nothing Then
            ' Removing before adding keeps a repeated Loaded from attaching a second handler.
            RemoveHandler _defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
            AddHandler _defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
            ' DefaultImageHasChanged casts DataContext to Device, so it is only called once a
            ' context exists.
            If DataContext IsNot Nothing Then DefaultImageHasChanged(Me, Nothing)
        End If
    End Sub

    Private Sub AuroraTogglableDeviceStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' The timer is stopped and the shared image unhooked so an unloaded tile neither polls nor
        ' stays referenced by the shared image.
        RefreshTimer.Stop()
        RefreshTimerEnabled = False
        If _defaultImage IsNot Nothing Then RemoveHandler _defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
    End Sub

    ''' <summary>
    ''' The shared default image of the given type that this tile follows while it is loaded, so an
    ''' unloaded tile is not kept alive by it.
    ''' </summary>
    Protected Sub FollowDefaultImage(deviceType As Enums.DeviceType)
        ' FirstOrDefault gives Nothing when no default image matches, and Loaded and Unloaded then
        ' skip the subscription.
        _defaultImage = ApplicationSettings.DefaultDeviceImages.FirstOrDefault(Function(x) x.Type = deviceType)
    End Sub


    ''' <summary>
    ''' Created lazily on first use, which is the constructor or the change callback; it ticks every
    ''' second and starts at once if RefreshTimerEnabled is True.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                If RefreshTimerEnabled Then
                    _refreshTimer.Start()
                End If
            End If
            Return _refreshTimer
        End Get
    End Property


    Public Property RefreshTimerEnabled As Boolean
        Get
            Return DirectCast(GetValue(RefreshTimerEnabledProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(RefreshTimerEnabledProperty, value)
        End Set
    End Property

  
    ''' <summary>
    ''' Reading c.RefreshTimer creates the timer if needed, and the IsEnabled checks avoid
    ''' restarting a running timer.
    ''' </summary>
    Private Shared Sub RefreshTimerEnabledPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c As AuroraDeviceStatus = DirectCast(sender, AuroraDeviceStatus)
        If c.RefreshTimerEnabled Then
            If Not c.RefreshTimer.IsEnabled Then
                c.RefreshTimer.Start()
            End If
        Else
            If c.RefreshTimer.IsEnabled Then
                c.RefreshTimer.Stop()
            End If
        End If
    End Sub


    Protected conv As IMultiValueConverter = New DeviceBitmapConverter

    Public Sub New()
        If RefreshTimerEnabled Then
            RefreshTimer.Start()
        End If
    End Sub

    Public Sub Initialize(rootElement As FrameworkElement, image As System.Windows.Controls.Image)
        _rootElement = rootElement
        _deviceImage = image
        ' Reapplies any angle given before Initialize, since ChangeRotation only stores the angle
        ' while the elements are Nothing.
        ChangeRotation(_angle)
    End Sub

    Public Sub ChangeRotation(a As Double)
        _angle = a
        If _rootElement IsNot Nothing AndAlso _deviceImage IsNot Nothing Then
            ' Any transform that is not a RotateTransform is replaced by one centred on the
            ' element, so the DirectCasts below cannot fail.
            If _rootElement.RenderTransform Is Nothing OrElse _rootElement.RenderTransform.GetType IsNot GetType(RotateTransform) Then
                _rootElement.RenderTransform = New RotateTransform
                _rootElement.RenderTransformOrigin = New Point(0.5, 0.5)
            End If
            If _deviceImage.RenderTransform Is Nothing OrElse _deviceImage.RenderTransform.GetType IsNot GetType(RotateTransform) Then
                _deviceImage.RenderTransform = New RotateTransform
                _deviceImage.RenderTransformOrigin = New Point(0.5, 0.5)
            End If
            ' The root turns by the negated angle and the image by the angle itself, so for a = 30
            ' the root gets -30 and the image 30.
            Dim rt As RotateTransform = DirectCast(_rootElement.RenderTransform, RotateTransform)
            rt.Angle = _angle * -1
            Dim it As RotateTransform = DirectCast(_deviceImage.RenderTransform, RotateTransform)
            it.Angle = _angle
        End If
    End Sub

    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        ' Needs a Device as DataContext whenever the timer ticks while enabled.
        If RefreshTimerEnabled Then
            DirectCast(DataContext, Device).RefreshStatus()
        End If
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        ' A DataContext that is not Nothing must be a Device that is also a UniqueBase; subclasses
        ' get its PropertyChanged events.
        If e.OldValue IsNot Nothing Then
            ' Casts through Device to UniqueBase, so a DataContext of any other type throws here
            ' or below.
            RemoveHandler DirectCast(DirectCast(e.OldValue, Device), UniqueBase).PropertyChanged, AddressOf PropertyHasChanged
        End If
        If DataContext Is Nothing Then Return
        AddHandler DirectCast(DirectCast(DataContext, Device), UniqueBase).PropertyChanged, AddressOf PropertyHasChanged
        ' Recomputes ShownImage for the new device.
        DefaultImageHasChanged(Me, Nothing)

    End Sub

    ''' <summary>
    ''' The key is protected, so only this class and subclasses can set ShownImage; everyone else
    ''' reads it through ShownImageProperty.
    ''' </summary>
    Protected Shared ReadOnly ShownImageKey As DependencyPropertyKey = _
             DependencyProperty.RegisterReadOnly("ShownImage", GetType(BitmapImage), GetType(AuroraDeviceStatus), New UIPropertyMetadata(Nothing))

    Public Shared ReadOnly ShownImageProperty As DependencyProperty = ShownImageKey.DependencyProperty

    Public ReadOnly Property ShownImage As BitmapImage
        Get
            Return DirectCast(GetValue(ShownImageProperty), BitmapImage)
        End Get
    End Property

    Protected Sub DefaultImageHasChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Passes the device's Photo and the device itself as the converter's two values, asking
        ' for a BitmapImage in the current UI culture.
        SetValue(ShownImageKey, conv.Convert(New Object() {DirectCast(DataContext, Device).Photo, DataContext}, GetType(BitmapImage), Nothing, Globalization.CultureInfo.CurrentUICulture))
    End Sub

End Class
