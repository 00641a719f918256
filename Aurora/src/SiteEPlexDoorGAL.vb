' Telerik report whose constructor's only step is calling InitializeComponent.
Partial Public Class SiteEPlexDoorGAL
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
