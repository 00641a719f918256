Namespace Controls.Status

    ''' <summary>
    ''' The layout all device-status tiles share: DeviceStatus.Instance.Height is the height of a tile's
    ''' image row, in device-independent units.
    ''' </summary>
    Public NotInheritable Class DeviceStatus

        Public Shared ReadOnly Property Instance As New DeviceStatus()

        Public Property Height As Double = 64

        Private Sub New()
        End Sub

    End Class

End Namespace
