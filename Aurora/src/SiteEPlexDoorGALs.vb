' Telerik report whose constructor builds its report layout by calling InitializeComponent.
Partial Public Class SiteEPlexDoorGALs
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
