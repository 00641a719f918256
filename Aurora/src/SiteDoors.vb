' Constructs a SiteDoors instance, running InitializeComponent before the constructor returns.
Partial Public Class SiteDoors
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
