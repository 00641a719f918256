' Telerik report class whose constructor only calls InitializeComponent to set up the report.
Partial Public Class CumulativeHoursDayDetails
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
