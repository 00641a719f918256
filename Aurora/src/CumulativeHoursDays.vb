' Telerik report class; constructing it runs InitializeComponent and does nothing else.
Partial Public Class CumulativeHoursDays
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
