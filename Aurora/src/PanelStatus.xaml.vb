Partial Public Class PanelStatus : Inherits AuroraDeviceStatus

#Region "Constructor"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' First throws if DefaultDeviceImages has no Controller entry, so that entry must exist
        ' before a panel tile is built; its later PropertyChanged events reach
        ' DefaultImageHasChanged.
        AddHandler ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.Panel).PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(Enums.DeviceType.Panel)

    End Sub
#End Region

#Region "View Properties"

#End Region

#Region "Device Property has changed"
    ''' <summary>
    ''' Inhertes the base device and calls all other property changed handlers from their respective class's. This is forcing the PropertyHasChanged code to always be implemented.
    ''' </summary>
    ''' <param name="sender">Always our device</param>
    ''' <param name="e">Contains the property that has changed</param>
    Protected Overrides Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

    End Sub
#End Region

End Class
