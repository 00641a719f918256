' Constructing an instance runs InitializeComponent and does no other setup.
Partial Public Class SiteAuxiliaryOutputSchedules
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
