''' <summary>
''' Picks a camera channel on a Vivotek device: the same picker as the other recorders' (1 to the
''' device's camera count), under the name the video menu uses.
''' </summary>
Friend Class VivotekChannelSelectionViewModel
    Inherits HikvisionChannelSelectionViewModel

    Sub New(vdevice As VideoDevice)
        MyBase.New(vdevice)
    End Sub

End Class
