' Tracks the chosen channel number for a video device, starting at 1, and reports through
' IDataErrorInfo whether it lies between 1 and the device's camera count. Every set raises
' PropertyChanged, so a bound view asks Item for the channel's error again.
Imports System.ComponentModel
Imports Valvivio.ResourceTools

Friend Class HikvisionChannelSelectionViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged, IDataErrorInfo

    Private _channelNumber As Integer
    Private _vdevice As VideoDevice

    Sub New(vdevice As VideoDevice)
        _vdevice = vdevice
        ' Assigned after the device is stored, because the check in Item reads that device's
        ' camera count.
        ChannelNumber = 1
    End Sub

    Public Property ChannelNumber As Integer
        Get
            Return _channelNumber
        End Get
        Set(value As Integer)
            _channelNumber = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChannelNumber"))
        End Set
    End Property

    Public ReadOnly Property ChannelsAvailable As CameraList
        Get
            Return _vdevice.Cameras
        End Get
    End Property

#Region "IDataErrorInfo"
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' No whole-object error is reported; the check is made only per property.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Select Case columnName
                Case "ChannelNumber"
                    ' The upper bound follows the camera count: with 8 cameras, 1 to 8 pass and 9
                    ' fails; with an empty list nothing passes.
                    If _channelNumber >= 1 AndAlso _channelNumber <= _vdevice.Cameras.Count Then
                        Return String.Empty
                    Else
                        ' The message template is filled with 1 and the camera count as its
                        ' bounds.
                        Return String.Format(GetResource("ChannelRange"), 1, _vdevice.Cameras.Count)
                    End If
                Case Else
                    ' Names other than ChannelNumber are not checked.
                    Return Nothing
            End Select
        End Get
    End Property
#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class
