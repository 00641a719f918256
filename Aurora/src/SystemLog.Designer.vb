Partial Class SystemLog
    Inherits Telerik.Reporting.Report
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents LogDateHeader As Telerik.Reporting.TextBox
    Friend WithEvents ObjectNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents UpdatedByHeader As Telerik.Reporting.TextBox
    Friend WithEvents LogActionHeader As Telerik.Reporting.TextBox
    Friend WithEvents LogTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents LogType As Telerik.Reporting.TextBox
    Friend WithEvents ObjectName As Telerik.Reporting.TextBox
    Friend WithEvents LogAction As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents ActionDetails As Telerik.Reporting.TextBox
    Friend WithEvents UpdatedBy As Telerik.Reporting.TextBox
    Friend WithEvents LogDate As Telerik.Reporting.TextBox
    Friend WithEvents SiteNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ActionDetailsHeader As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooter As Telerik.Reporting.ReportFooterSection
    Friend WithEvents ReportSettingsHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportSettings As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SystemLog))
        Dim ReportGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.LogDateHeader = New Telerik.Reporting.TextBox()
        Me.ObjectNameHeader = New Telerik.Reporting.TextBox()
        Me.UpdatedByHeader = New Telerik.Reporting.TextBox()
        Me.LogActionHeader = New Telerik.Reporting.TextBox()
        Me.LogTypeHeader = New Telerik.Reporting.TextBox()
        Me.SiteNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.LogType = New Telerik.Reporting.TextBox()
        Me.ObjectName = New Telerik.Reporting.TextBox()
        Me.LogAction = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.ActionDetails = New Telerik.Reporting.TextBox()
        Me.UpdatedBy = New Telerik.Reporting.TextBox()
        Me.LogDate = New Telerik.Reporting.TextBox()
        Me.ActionDetailsHeader = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportFooter = New Telerik.Reporting.ReportFooterSection()
        Me.ReportSettingsHeader = New Telerik.Reporting.TextBox()
        Me.ReportSettings = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.1!)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.LogDateHeader, Me.ObjectNameHeader, Me.UpdatedByHeader, Me.LogActionHeader, Me.LogTypeHeader, Me.SiteNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'LogDateHeader
        '
        Me.LogDateHeader.CanGrow = True
        Me.LogDateHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.LogDateHeader.Name = "LogDateHeader"
        Me.LogDateHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.LogDateHeader.StyleName = "Caption"
        Me.LogDateHeader.Value = "= My.Localize(""Date1"")"
        '
        'ObjectNameHeader
        '
        Me.ObjectNameHeader.CanGrow = True
        Me.ObjectNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ObjectNameHeader.Name = "ObjectNameHeader"
        Me.ObjectNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.ObjectNameHeader.StyleName = "Caption"
        Me.ObjectNameHeader.Value = "= My.Localize(""Name"")"
        '
        'UpdatedByHeader
        '
        Me.UpdatedByHeader.CanGrow = True
        Me.UpdatedByHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.UpdatedByHeader.Name = "UpdatedByHeader"
        Me.UpdatedByHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.UpdatedByHeader.StyleName = "Caption"
        Me.UpdatedByHeader.Value = "= My.Localize(""UpdatedBy"")"
        '
        'LogActionHeader
        '
        Me.LogActionHeader.CanGrow = True
        Me.LogActionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.LogActionHeader.Name = "LogActionHeader"
        Me.LogActionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.LogActionHeader.StyleName = "Caption"
        Me.LogActionHeader.Value = "= My.Localize(""Action"")"
        '
        'LogTypeHeader
        '
        Me.LogTypeHeader.CanGrow = True
        Me.LogTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.LogTypeHeader.Name = "LogTypeHeader"
        Me.LogTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.LogTypeHeader.StyleName = "Caption"
        Me.LogTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'SiteNameHeader
        '
        Me.SiteNameHeader.CanGrow = True
        Me.SiteNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.SiteNameHeader.Name = "SiteNameHeader"
        Me.SiteNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.SiteNameHeader.StyleName = "Caption"
        Me.SiteNameHeader.Value = "= My.Localize(""Site"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(1.6320909!)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.LogType, Me.ObjectName, Me.LogAction, Me.SiteName, Me.ActionDetails, Me.UpdatedBy, Me.LogDate, Me.ActionDetailsHeader})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.LineColor = System.Drawing.Color.Black
        '
        'LogType
        '
        Me.LogType.CanGrow = True
        Me.LogType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.LogType.Name = "LogType"
        Me.LogType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.LogType.StyleName = "Data"
        Me.LogType.Value = "=My.ObjectType(Fields.ObjectType)"
        '
        'ObjectName
        '
        Me.ObjectName.CanGrow = True
        Me.ObjectName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ObjectName.Name = "ObjectName"
        Me.ObjectName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.ObjectName.StyleName = "Data"
        Me.ObjectName.Value = "=Fields.ObjectString"
        '
        'LogAction
        '
        Me.LogAction.CanGrow = True
        Me.LogAction.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.LogAction.Name = "LogAction"
        Me.LogAction.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.LogAction.StyleName = "Data"
        Me.LogAction.Value = "= My.SystemTransactionType(Fields.Type)"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.SiteName.StyleName = "Data"
        Me.SiteName.Value = "= Fields.SiteName"
        '
        'ActionDetails
        '
        Me.ActionDetails.CanGrow = True
        Me.ActionDetails.CanShrink = True
        Me.ActionDetails.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2999996!))
        Me.ActionDetails.Name = "ActionDetails"
        Me.ActionDetails.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13229166!))
        Me.ActionDetails.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.ActionDetails.StyleName = "Data"
        Me.ActionDetails.Value = "= Fields.DescriptionFormat"
        '
        'UpdatedBy
        '
        Me.UpdatedBy.CanGrow = True
        Me.UpdatedBy.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.UpdatedBy.Name = "UpdatedBy"
        Me.UpdatedBy.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.UpdatedBy.StyleName = "Data"
        Me.UpdatedBy.Value = "=Fields.UserName"
        '
        'LogDate
        '
        Me.LogDate.CanGrow = True
        Me.LogDate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.LogDate.Name = "LogDate"
        Me.LogDate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.LogDate.StyleName = "Data"
        Me.LogDate.Value = "=My.ConvertDateFromUTCDate(Fields.TransactionDate)"
        '
        'ActionDetailsHeader
        '
        Me.ActionDetailsHeader.CanGrow = True
        Me.ActionDetailsHeader.CanShrink = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("= Fields.DescriptionFormat.Length", Telerik.Reporting.FilterOperator.Equal, "= 0"))
        FormattingRule1.Style.Visible = False
        Me.ActionDetailsHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.ActionDetailsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6999996!))
        Me.ActionDetailsHeader.Name = "ActionDetailsHeader"
        Me.ActionDetailsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.ActionDetailsHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ActionDetailsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ActionDetailsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ActionDetailsHeader.StyleName = "Caption"
        Me.ActionDetailsHeader.Value = "= My.Localize(""ActionDetails"")"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6!)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PageFooter.Style.LineColor = System.Drawing.Color.Black
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.1!))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = ""
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.1!))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.StyleName = ""
        Me.ReportTime.Value = "=NOW()"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.1!))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7!)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4!))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.9!))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""SystemLogReport"")"
        '
        'ReportFooter
        '
        Me.ReportFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportSettingsHeader, Me.ReportSettings})
        Me.ReportFooter.Name = "ReportFooter"
        '
        'ReportSettingsHeader
        '
        Me.ReportSettingsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.ReportSettingsHeader.Name = "ReportSettingsHeader"
        Me.ReportSettingsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6!))
        Me.ReportSettingsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.ReportSettingsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportSettingsHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.Font.Bold = True
        Me.ReportSettingsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.ReportSettingsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportSettingsHeader.Value = "= My.Localize(""ReportSettings"")"
        '
        'ReportSettings
        '
        Me.ReportSettings.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3!))
        Me.ReportSettings.Name = "ReportSettings"
        Me.ReportSettings.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4!))
        Me.ReportSettings.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.ReportSettings.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.ReportSettings.Value = ""
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.396875!))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37827!), Telerik.Reporting.Drawing.Unit.Pixel(34.015747!))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'Group1
        '
        ReportGroup.GroupFooter = Me.GroupFooter
        ReportGroup.GroupHeader = Me.GroupHeader
        ReportGroup.Name = "Group1"
        '
        'SystemLog
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {ReportGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter, Me.ReportFooter})
        Me.Name = "SystemLog"
        Me.PageSettings.ColumnSpacing = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.32!), Telerik.Reporting.Drawing.Unit.Cm(1.27!), Telerik.Reporting.Drawing.Unit.Cm(1.27!), Telerik.Reporting.Drawing.Unit.Cm(1.27!))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
