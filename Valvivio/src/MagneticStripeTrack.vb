''' <summary>
''' One track of a magnetic stripe card format: its elements in order.
''' </summary>
Public Class MagneticStripeTrack

End Class
