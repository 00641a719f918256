' Builds the floor status control, wiring up its device image and following changes to the floor's
' default device image.
Imports Valvivio.Enums
Imports Telerik.Windows.Controls

Partial Public Class FloorStatus
    Public Sub New()
        InitializeComponent()
        Initialize(RootElement, DeviceImage)
        AddHandler (From x As DefaultDeviceImage In ApplicationSettings.DefaultDeviceImages Where x.Type = DeviceType.Floor).First.PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(DeviceType.Floor)
    End Sub
End Class
