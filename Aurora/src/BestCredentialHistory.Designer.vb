Partial Class BestCredentialHistory
    Inherits Telerik.Reporting.Report

    Private Sub InitializeComponent()
        Dim CredentialActiveRule As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim PersonActiveRule As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim IssueCodeActiveRule As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BestCredentialHistory))
        Dim TextStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.pageHeaderSection = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.BestCredential = New Telerik.Reporting.TextBox()
        Me.IssueCodeHeader = New Telerik.Reporting.TextBox()
        Me.RemovedHeader = New Telerik.Reporting.TextBox()
        Me.AssignedHeader = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.PersonHeader = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.CredentialNumber = New Telerik.Reporting.TextBox()
        Me.Removed = New Telerik.Reporting.TextBox()
        Me.Assigned = New Telerik.Reporting.TextBox()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.IssueCode = New Telerik.Reporting.TextBox()
        Me.pageFooterSection = New Telerik.Reporting.PageFooterSection()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'pageHeaderSection
        '
        Me.pageHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(4.199999809265137R)
        Me.pageHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.BestCredential, Me.IssueCodeHeader, Me.RemovedHeader, Me.AssignedHeader, Me.CredentialHeader, Me.PersonHeader, Me.SiteName, Me.ReportImage})
        Me.pageHeaderSection.Name = "pageHeaderSection"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.5R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Value = "= My.Localize(""BestCredentialHistoryReport"")"
        '
        'BestCredential
        '
        Me.BestCredential.CanGrow = True
        Me.BestCredential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.BestCredential.Name = "BestCredential"
        Me.BestCredential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.49834156036377R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.BestCredential.Style.Color = System.Drawing.Color.Navy
        Me.BestCredential.Style.Font.Bold = True
        Me.BestCredential.Style.Font.Name = "Arial"
        Me.BestCredential.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.BestCredential.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.BestCredential.Style.Visible = True
        '
        'IssueCodeHeader
        '
        Me.IssueCodeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.900000095367432R), Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R))
        Me.IssueCodeHeader.Name = "IssueCodeHeader"
        Me.IssueCodeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.6001001000404358R))
        Me.IssueCodeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.IssueCodeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.IssueCodeHeader.Style.Color = System.Drawing.Color.Navy
        Me.IssueCodeHeader.Style.Font.Bold = True
        Me.IssueCodeHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.IssueCodeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IssueCodeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.IssueCodeHeader.Value = "= My.Localize(""IssueCode"")"
        '
        'RemovedHeader
        '
        Me.RemovedHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R))
        Me.RemovedHeader.Name = "RemovedHeader"
        Me.RemovedHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.RemovedHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.RemovedHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.RemovedHeader.Style.Color = System.Drawing.Color.Navy
        Me.RemovedHeader.Style.Font.Bold = True
        Me.RemovedHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.RemovedHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.RemovedHeader.Value = "= My.Localize(""Removed"")"
        '
        'AssignedHeader
        '
        Me.AssignedHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R))
        Me.AssignedHeader.Name = "AssignedHeader"
        Me.AssignedHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.AssignedHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.AssignedHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.AssignedHeader.Style.Color = System.Drawing.Color.Navy
        Me.AssignedHeader.Style.Font.Bold = True
        Me.AssignedHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.AssignedHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AssignedHeader.Value = "= My.Localize(""Assigned"")"
        '
        'CredentialHeader
        '
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.000200271606445R), Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CredentialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.CredentialHeader.Style.Color = System.Drawing.Color.Navy
        Me.CredentialHeader.Style.Font.Bold = True
        Me.CredentialHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.CredentialHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'PersonHeader
        '
        Me.PersonHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.499999761581421R))
        Me.PersonHeader.Name = "PersonHeader"
        Me.PersonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.PersonHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.PersonHeader.Style.Color = System.Drawing.Color.Navy
        Me.PersonHeader.Style.Font.Bold = True
        Me.PersonHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.PersonHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonHeader.Value = "= My.Localize(""Person"")"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.498541831970215R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.SiteName.Style.Visible = True
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.CredentialNumber, Me.Removed, Me.Assigned, Me.PersonName, Me.IssueCode})
        Me.detail.KeepTogether = True
        Me.detail.Name = "detail"
        '
        'CredentialNumber
        '
        CredentialActiveRule.Filters.Add(New Telerik.Reporting.Filter("=Fields.CredentialActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        CredentialActiveRule.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        Me.CredentialNumber.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {CredentialActiveRule})
        Me.CredentialNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.00010012308484874666R))
        Me.CredentialNumber.Name = "CredentialNumber"
        Me.CredentialNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.900200843811035R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.CredentialNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.CredentialNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialNumber.Value = "=Fields.Number"
        '
        'Removed
        '
        Me.Removed.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Removed.Name = "Removed"
        Me.Removed.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.300000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.Removed.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.Removed.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Removed.Value = "=Fields.Removed"
        '
        'Assigned
        '
        Me.Assigned.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Assigned.Name = "Assigned"
        Me.Assigned.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.300000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.Assigned.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.Assigned.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Assigned.Value = "=Fields.Assigned"
        '
        'PersonName
        '
        Me.PersonName.CanGrow = True
        PersonActiveRule.Filters.Add(New Telerik.Reporting.Filter("=Fields.PersonActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        PersonActiveRule.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        Me.PersonName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {PersonActiveRule})
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'IssueCode
        '
        IssueCodeActiveRule.Filters.Add(New Telerik.Reporting.Filter("=Fields.CredentialActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        IssueCodeActiveRule.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        Me.IssueCode.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {IssueCodeActiveRule})
        Me.IssueCode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.100000381469727R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.IssueCode.Name = "IssueCode"
        Me.IssueCode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.500000238418579R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.IssueCode.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.IssueCode.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.IssueCode.Value = "=Fields.IssueCode"
        '
        'pageFooterSection
        '
        Me.pageFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.pageFooterSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AuroraVersion, Me.ReportTime, Me.PageNumber})
        Me.pageFooterSection.Name = "pageFooterSection"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.984999656677246R), Telerik.Reporting.Drawing.Unit.Cm(0.09999994933605194R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.09999994933605194R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.996458053588867R), Telerik.Reporting.Drawing.Unit.Cm(0.09999994933605194R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4399999976158142R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'BestCredentialHistory
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.pageHeaderSection, Me.detail, Me.pageFooterSection})
        Me.Name = "BestCredentialHistory"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        TextStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.TextItemBase)), New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.HtmlTextBox))})
        TextStyleRule.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        TextStyleRule.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {TextStyleRule})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Friend WithEvents pageHeaderSection As Telerik.Reporting.PageHeaderSection
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    Friend WithEvents pageFooterSection As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents CredentialNumber As Telerik.Reporting.TextBox
    Friend WithEvents Removed As Telerik.Reporting.TextBox
    Friend WithEvents Assigned As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents IssueCode As Telerik.Reporting.TextBox
    Friend WithEvents BestCredential As Telerik.Reporting.TextBox
    Friend WithEvents IssueCodeHeader As Telerik.Reporting.TextBox
    Friend WithEvents RemovedHeader As Telerik.Reporting.TextBox
    Friend WithEvents AssignedHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonHeader As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
