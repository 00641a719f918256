' Telerik report whose constructor sets up its layout by calling InitializeComponent.
Partial Public Class SiteBestDoorGroupSchedules
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
