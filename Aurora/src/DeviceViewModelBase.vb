''' <summary>
''' View-model base that carries a device Guid and whose Validate accepts every property name.
''' </summary>
Friend Class DeviceViewModelBase
    Inherits ViewModelBase

    Public Property ID As Guid

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Return True
    End Function
End Class
