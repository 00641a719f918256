' Telerik report whose constructor builds its report components by calling InitializeComponent.
Partial Public Class SiteDoorGALs
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
