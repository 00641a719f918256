' Defines a Telerik report class whose constructor only calls InitializeComponent when created.
Partial Public Class SitePresent3Schedules
    Inherits Telerik.Reporting.Report

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
