' Declares a Telerik report whose constructor sets it up through InitializeComponent.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Partial Public Class SiteSchedules
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
