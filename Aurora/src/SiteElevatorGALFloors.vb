' Defines a Telerik report class whose constructor runs InitializeComponent on creation.
Partial Public Class SiteElevatorGALFloors
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
