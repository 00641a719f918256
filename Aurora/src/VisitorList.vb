''' <summary>
''' Letter width 21.59 cm less the 1.32 and 1.27 cm margins leaves the 19 cm report width. Each
''' caption must keep its data column's position.
''' </summary>
Public Class VisitorList
    Inherits Telerik.Reporting.Report

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim filter1 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim filter2 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VisitorList))
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.groupFooterSection = New Telerik.Reporting.GroupFooterSection()
        Me.groupHeaderSection = New Telerik.Reporting.GroupHeaderSection()
        Me.PersonActiveHeader = New Telerik.Reporting.TextBox()
        Me.PersonTypeHeader = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.PersonNameHeader = New Telerik.Reporting.TextBox()
        Me.pageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.PersonType = New Telerik.Reporting.TextBox()
        Me.PersonActive = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'groupFooterSection
        '
        Me.groupFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.groupFooterSection.Name = "groupFooterSection"
        Me.groupFooterSection.Style.Visible = False
        '
        'groupHeaderSection
        '
        Me.groupHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.64999997615814209R)
        Me.groupHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonActiveHeader, Me.PersonTypeHeader, Me.CredentialHeader, Me.PersonNameHeader})
        Me.groupHeaderSection.Name = "groupHeaderSection"
        Me.groupHeaderSection.PrintOnEveryPage = True
        '
        'PersonActiveHeader
        '
        Me.PersonActiveHeader.CanGrow = True
        Me.PersonActiveHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonActiveHeader.Name = "PersonActiveHeader"
        Me.PersonActiveHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonActiveHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonActiveHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonActiveHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.PersonActiveHeader.StyleName = "Caption"
        Me.PersonActiveHeader.Value = "= My.Localize(""Status"")"
        '
        'PersonTypeHeader
        '
        Me.PersonTypeHeader.CanGrow = True
        Me.PersonTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonTypeHeader.Name = "PersonTypeHeader"
        Me.PersonTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonTypeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonTypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.PersonTypeHeader.StyleName = "Caption"
        Me.PersonTypeHeader.Value = "= My.Localize(""Type"")" & Global.Microsoft.VisualBasic.ChrW(9)
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = True
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CredentialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.StyleName = "Caption"
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'PersonNameHeader
        '
        Me.PersonNameHeader.CanGrow = True
        Me.PersonNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonNameHeader.Name = "PersonNameHeader"
        Me.PersonNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonNameHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonNameHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonNameHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonNameHeader.StyleName = "Caption"
        Me.PersonNameHeader.Value = "= My.Localize(""PersonName"")"
        '
        'pageFooter
        '
        Me.pageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.pageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.AuroraVersion})
        Me.pageFooter.Name = "pageFooter"
        Me.pageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000008344650269R)
        Me.detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonName, Me.Credential, Me.PersonType, Me.PersonActive})
        Me.detail.KeepTogether = False
        Me.detail.Name = "detail"
        Me.detail.PageBreak = Telerik.Reporting.PageBreak.None
        Me.detail.Style.BackgroundColor = System.Drawing.Color.Transparent
        '
        'PersonName
        '
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "=iif(Substr(Fields.CredentialNumber,0,1) = ""."", Substr(Fields.CredentialNumber,1" &
    ", Len(Fields.CredentialNumber) - 1), Fields.CredentialNumber)"
        '
        'PersonType
        '
        Me.PersonType.CanGrow = True
        Me.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonType.Name = "PersonType"
        Me.PersonType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonType.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.PersonType.StyleName = "Data"
        Me.PersonType.Value = "=My.Localize(Fields.PersonType)"
        '
        'PersonActive
        '
        Me.PersonActive.CanGrow = True
        filter1.Expression = "=Fields.IsActive"
        filter1.Operator = Telerik.Reporting.FilterOperator.Equal
        filter1.Values.Add("=False")
        formattingRule1.Filters.Add(filter1)
        formattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        filter2.Expression = "=Fields.IsActive"
        filter2.Operator = Telerik.Reporting.FilterOperator.Equal
        filter2.Values.Add("=True")
        formattingRule2.Filters.Add(filter2)
        formattingRule2.Style.Color = System.Drawing.Color.ForestGreen
        Me.PersonActive.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1, formattingRule2})
        Me.PersonActive.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonActive.Name = "PersonActive"
        Me.PersonActive.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonActive.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.PersonActive.StyleName = "Data"
        Me.PersonActive.Value = "=My.ActiveInactive(Fields.IsActive)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.Visible = False
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(0.89990001916885376R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""VisitorInformationReport"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'group1
        '
        group1.GroupFooter = Me.groupFooterSection
        group1.GroupHeader = Me.groupHeaderSection
        group1.Name = "group"
        '
        'VisitorList
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.groupHeaderSection, Me.groupFooterSection, Me.pageFooter, Me.ReportHeader, Me.detail, Me.PageHeader})
        Me.Name = "VisitorList"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.Transparent
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Centimeter
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Holds ReportTime at 0 cm, AuroraVersion at 7 cm and PageNumber at 14 cm, each 5 cm wide, so
    ''' PageNumber ends at the 19 cm report width.
    ''' </summary>
    Friend WithEvents pageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    ''' <summary>
    ''' Columns run name 0–6 cm, type 6–10, status 10–14 and credential 14–19, and each header
    ''' caption uses its column's same left edge and width.
    ''' </summary>
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Drops one leading "." from CredentialNumber, so ".1234" prints as "1234".
    ''' </summary>
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents PersonType As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shown red when IsActive is False and green when True; any other value keeps the default
    ''' colour.
    ''' </summary>
    Friend WithEvents PersonActive As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The title starts at 3 cm and is 16 cm wide, reaching 19 cm beside the image.
    ''' </summary>
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents groupFooterSection As Telerik.Reporting.GroupFooterSection
    Friend WithEvents PersonNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonActiveHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' PrintOnEveryPage repeats these captions at the top of each page.
    ''' </summary>
    Friend WithEvents groupHeaderSection As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Loaded from the class resources and stretched to a 113.38 by 34.02 pixel box.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox

    ''' <summary>
    ''' Sections and items exist only after InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
