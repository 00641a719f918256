''' <summary>
''' Holds a device plus its name, copied from Device.Name at construction.
''' </summary>
Public Class DeviceNamePlaceholder
  Public Property Device As Device
  Public Property DeviceName As String
  Public Sub New()
  End Sub
  Public Sub New(d As Device)
    Me.Device = d
    Me.DeviceName = d.Name
  End Sub
End Class
