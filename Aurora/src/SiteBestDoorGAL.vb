' Telerik report whose constructor sets the report up by calling InitializeComponent.
Public Partial Class SiteBestDoorGAL
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
