' A Telerik report that is set up by calling InitializeComponent when constructed.
Partial Public Class SiteIOCBRules
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Each new instance builds its report definition here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
