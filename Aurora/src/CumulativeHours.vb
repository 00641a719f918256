''' <summary>
''' Class whose constructor only runs InitializeComponent to set up its components.
''' </summary>
Public Class CumulativeHours

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
