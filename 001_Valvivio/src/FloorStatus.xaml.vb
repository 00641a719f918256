Imports Valvivio.Enums
Imports Telerik.Windows.Controls

Partial Public Class FloorStatus
    Private _floorDefaultImage As DefaultDeviceImage

    Public Sub New()
        InitializeComponent()
        Initialize(RootElement, DeviceImage)
        ' Follows changes to the floor default image. First throws if no floor entry exists.
        _floorDefaultImage = (From x As DefaultDeviceImage In ApplicationSettings.DefaultDeviceImages Where x.Type = DeviceType.Floor).First
        AddHandler _floorDefaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
        AddHandler Unloaded, Sub(s, e) RemoveHandler _floorDefaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
        AddHandler Loaded, Sub(s, e)
                               RemoveHandler _floorDefaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
                               AddHandler _floorDefaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
                               DefaultImageHasChanged(Me, Nothing)
                           End Sub
    End Sub
End Class
