Partial Class PersonReaderAccessCredentials
    Inherits Telerik.Reporting.Report

    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents SubReportReaders As Telerik.Reporting.SubReport
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents Active As Telerik.Reporting.TextBox
    Friend WithEvents SubReportEPlex As Telerik.Reporting.SubReport
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim instanceReportSource7 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim instanceReportSource8 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim reportGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter2 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.SubReportReaders = New Telerik.Reporting.SubReport()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.Active = New Telerik.Reporting.TextBox()
        Me.SubReportEPlex = New Telerik.Reporting.SubReport()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.Style.Visible = False
        '
        'SubReportReaders
        '
        Me.SubReportReaders.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportReaders.Name = "SubReportReaders"
        instanceReportSource7.ReportDocument = Nothing
        Me.SubReportReaders.ReportSource = instanceReportSource7
        Me.SubReportReaders.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999046325684R))
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(1.8999998569488525R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SubReportReaders, Me.Credential, Me.Active, Me.SubReportEPlex})
        Me.Detail.Name = "Detail"
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Credential.Style.Color = System.Drawing.Color.Navy
        Me.Credential.Style.Font.Bold = True
        Me.Credential.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.Credential.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Credential.StyleName = ""
        Me.Credential.Value = "= My.CredentialNumber(Fields.Number)"
        '
        'Active
        '
        Me.Active.CanGrow = True
        Me.Active.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(9.992122068069875E-05R))
        Me.Active.Name = "Active"
        Me.Active.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Active.Style.Color = System.Drawing.Color.Navy
        Me.Active.Style.Font.Bold = True
        Me.Active.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.Active.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.Active.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Active.StyleName = ""
        Me.Active.Value = "= My.ActiveInactive(Fields.IsActive)"
        '
        'SubReportEPlex
        '
        Me.SubReportEPlex.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.9999998807907104R), Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R))
        Me.SubReportEPlex.Name = "SubReportEPlex"
        instanceReportSource8.ReportDocument = Nothing
        Me.SubReportEPlex.ReportSource = instanceReportSource8
        Me.SubReportEPlex.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999046325684R))
        '
        'PersonReaderAccessCredentials
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.SiteID", Telerik.Reporting.FilterOperator.Equal, "=Parameters.SiteID.Value"))
        reportGroup1.GroupFooter = Me.GroupFooter
        reportGroup1.GroupHeader = Me.GroupHeader
        reportGroup1.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {reportGroup1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "PersonReaderAccessCredential"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter2.Name = "SiteID"
        Me.ReportParameters.Add(reportParameter2)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
