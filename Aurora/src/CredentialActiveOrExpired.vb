''' <summary>
''' Lists credentials grouped by SiteName. The site header repeats on every page, and a credential
''' or person is shown red when CredentialActive or PersonActive is False.
''' </summary>
Public Class CredentialActiveOrExpired
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Each row must supply the fields the expressions name: SiteName, PersonName, Number,
    ''' ValidFrom, ValidTo, LimitedUses and both active flags.
    ''' </summary>
    Public Sub New()
        ' This call is required by the telerik Report Designer.
        InitializeComponent()
    End Sub

    '''<summary>
    '''Required method for telerik Reporting designer support. 
    ''' Do not change the method contents inside the source code editor. The Visual Studio Designer 
    '''will generate the contents. 
    '''</summary>
    Private Sub InitializeComponent()
        Dim formattingrule4 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingrule5 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CredentialActiveOrExpired))
        Dim siteGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim stylerule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim stylerule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PersonHeader = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.ReportSites = New Telerik.Reporting.TextBox()
        Me.LimitedUsesHeader = New Telerik.Reporting.TextBox()
        Me.ValidToHeader = New Telerik.Reporting.TextBox()
        Me.ValidFromHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.ValidFrom = New Telerik.Reporting.TextBox()
        Me.ValidTo = New Telerik.Reporting.TextBox()
        Me.LimitedUses = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportPeriod = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0!)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0!)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonHeader, Me.CredentialHeader, Me.ReportSites, Me.LimitedUsesHeader, Me.ValidToHeader, Me.ValidFromHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PageBreak = Telerik.Reporting.PageBreak.None
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'PersonHeader
        '
        Me.PersonHeader.CanGrow = True
        Me.PersonHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0!), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.PersonHeader.Name = "PersonHeader"
        Me.PersonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonHeader.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PersonHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonHeader.StyleName = "Caption"
        Me.PersonHeader.Value = "= My.Localize(""Person"")"
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = True
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0!), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CredentialHeader.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.StyleName = "Caption"
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'ReportSites
        '
        Me.ReportSites.CanGrow = True
        Me.ReportSites.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0!), Telerik.Reporting.Drawing.Unit.Cm(0.5!))
        Me.ReportSites.Name = "ReportSites"
        Me.ReportSites.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportSites.Style.Color = System.Drawing.Color.Navy
        Me.ReportSites.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.ReportSites.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ReportSites.StyleName = "Caption"
        Me.ReportSites.Value = "=Fields.SiteName"
        '
        'LimitedUsesHeader
        '
        Me.LimitedUsesHeader.CanGrow = True
        Me.LimitedUsesHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.5!), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.LimitedUsesHeader.Name = "LimitedUsesHeader"
        Me.LimitedUsesHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LimitedUsesHeader.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.LimitedUsesHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.LimitedUsesHeader.StyleName = "Caption"
        Me.LimitedUsesHeader.Value = "= My.Localize(""UsesNo"")"
        '
        'ValidToHeader
        '
        Me.ValidToHeader.CanGrow = True
        Me.ValidToHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.5!), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.ValidToHeader.Name = "ValidToHeader"
        Me.ValidToHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ValidToHeader.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.ValidToHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ValidToHeader.StyleName = "Caption"
        Me.ValidToHeader.Value = "= My.Localize(""ValidTo"")"
        '
        'ValidFromHeader
        '
        Me.ValidFromHeader.CanGrow = True
        Me.ValidFromHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5!), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.ValidFromHeader.Name = "ValidFromHeader"
        Me.ValidFromHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ValidFromHeader.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.ValidFromHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ValidFromHeader.StyleName = "Caption"
        Me.ValidFromHeader.Value = "= My.Localize(""ValidFrom"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Credential, Me.PersonName, Me.ValidFrom, Me.ValidTo, Me.LimitedUses})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.LineColor = System.Drawing.Color.Black
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        formattingrule4.Filters.Add(New Telerik.Reporting.Filter("= Fields.CredentialActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        formattingrule4.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.Credential.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingrule4})
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0!), Telerik.Reporting.Drawing.Unit.Cm(0.0!))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "= My.CredentialNumber(Fields.Number)"
        '
        'PersonName
        '
        Me.PersonName.CanGrow = True
        formattingrule5.Filters.Add(New Telerik.Reporting.Filter("=Fields.PersonActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        formattingrule5.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.PersonName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingrule5})
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0!), Telerik.Reporting.Drawing.Unit.Cm(0.0!))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'ValidFrom
        '
        Me.ValidFrom.CanGrow = True
        Me.ValidFrom.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5!), Telerik.Reporting.Drawing.Unit.Cm(0.0!))
        Me.ValidFrom.Name = "ValidFrom"
        Me.ValidFrom.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ValidFrom.StyleName = "Data"
        Me.ValidFrom.Value = "= Fields.ValidFrom"
        '
        'ValidTo
        '
        Me.ValidTo.CanGrow = True
        Me.ValidTo.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.5!), Telerik.Reporting.Drawing.Unit.Cm(0.0!))
        Me.ValidTo.Name = "ValidTo"
        Me.ValidTo.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ValidTo.StyleName = "Data"
        Me.ValidTo.Value = "= Fields.ValidTo"
        '
        'LimitedUses
        '
        Me.LimitedUses.CanGrow = True
        Me.LimitedUses.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.5!), Telerik.Reporting.Drawing.Unit.Cm(0.0!))
        Me.LimitedUses.Name = "LimitedUses"
        Me.LimitedUses.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LimitedUses.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.LimitedUses.StyleName = "Data"
        Me.LimitedUses.Value = "= Fields.LimitedUses"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Double
        Me.PageFooter.Style.LineColor = System.Drawing.Color.Black
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0!), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0!), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = ""
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0!), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0!), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.StyleName = ""
        Me.ReportTime.Value = "=NOW()"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0!), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0!), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.8000001907348633R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportPeriod, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0!), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(14.299999237060547R), Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""CredentialActiveOrExpiredReport"")"
        '
        'ReportPeriod
        '
        Me.ReportPeriod.Action = Nothing
        Me.ReportPeriod.CanGrow = True
        Me.ReportPeriod.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0!), Telerik.Reporting.Drawing.Unit.Cm(2.0R))
        Me.ReportPeriod.Name = "ReportPeriod"
        Me.ReportPeriod.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0!), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportPeriod.Style.Color = System.Drawing.Color.Navy
        Me.ReportPeriod.Style.Font.Bold = True
        Me.ReportPeriod.Style.Font.Name = "Arial"
        Me.ReportPeriod.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.ReportPeriod.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportPeriod.StyleName = ""
        Me.ReportPeriod.Value = ""
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0!), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'Group1
        '
        siteGroup.GroupFooter = Me.GroupFooter
        siteGroup.GroupHeader = Me.GroupHeader
        siteGroup.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.SiteName"))
        siteGroup.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {siteGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter})
        Me.Name = "CredentialActiveOrExpired"
        Me.PageSettings.ColumnSpacing = Telerik.Reporting.Drawing.Unit.Cm(0.0!)
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        stylerule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        stylerule1.Style.Font.Bold = True
        stylerule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        stylerule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        stylerule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        stylerule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {stylerule1, stylerule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0!)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Holds one 0.6 cm row per record, and its five boxes sit at the same x offsets as the group
    ''' header captions (0, 6, 9.5, 13.5 and 17.5 cm), so moving one box means moving its caption
    ''' too.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    ''' <summary>
    ''' Passes both the current page and the page count to My.ReportPages to build its text.
    ''' </summary>
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    ''' <summary>
    ''' Zero height, so nothing prints after each site's rows.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PersonHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Prints My.CredentialNumber(Fields.Number) rather than the raw Number field.
    ''' </summary>
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportSites As Telerik.Reporting.TextBox
    Friend WithEvents LimitedUsesHeader As Telerik.Reporting.TextBox
    Friend WithEvents ValidToHeader As Telerik.Reporting.TextBox
    Friend WithEvents ValidFromHeader As Telerik.Reporting.TextBox
    Friend WithEvents ValidFrom As Telerik.Reporting.TextBox
    Friend WithEvents ValidTo As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Right-aligned and 1.3 cm wide, so it ends at 18.8 cm, inside the 19 cm report width, while
    ''' its caption is 1.5 cm wide.
    ''' </summary>
    Friend WithEvents LimitedUses As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its value is empty, so this line stays blank unless it is given one.
    ''' </summary>
    Friend WithEvents ReportPeriod As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Filled from the resource "ReportImage.Value" and stretched to 113 by 34 pixels.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
