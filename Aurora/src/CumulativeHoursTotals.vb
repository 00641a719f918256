' Telerik report class whose constructor only runs the designer-generated InitializeComponent.
Partial Public Class CumulativeHoursTotals
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
