''' <summary>
''' Width is 19 cm so it fits Letter paper: 21.59 cm wide less two 1.27 cm margins leaves 19.05 cm.
''' </summary>
Public Class BestAvailableGuestCredentials
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Builds every section and box through InitializeComponent; the data source bound later must
    ''' supply the Number, BestNumber, ValidTo and CardFormat fields that the detail row reads.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BestAvailableGuestCredentials))
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.pageHeaderSection = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.BestNumber = New Telerik.Reporting.TextBox()
        Me.ValidTo = New Telerik.Reporting.TextBox()
        Me.CardFormat = New Telerik.Reporting.TextBox()
        Me.pageFooterSection = New Telerik.Reporting.PageFooterSection()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportHeaderSection = New Telerik.Reporting.ReportHeaderSection()
        Me.DoorName = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.BestCredentialHeader = New Telerik.Reporting.TextBox()
        Me.ValidToHeader = New Telerik.Reporting.TextBox()
        Me.DoorGroupName = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.CardFormatHeader = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'pageHeaderSection
        '
        Me.pageHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(1.6999999284744263R)
        Me.pageHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.pageHeaderSection.Name = "pageHeaderSection"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanShrink = False
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.19999885559082R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Value = "= My.Localize(""BestAvailableGuestCredentialsReport"")"
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60020011663436891R)
        Me.detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Credential, Me.BestNumber, Me.ValidTo, Me.CardFormat})
        Me.detail.Name = "detail"
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.00020024616969749331R))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Credential.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.Credential.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "= Fields.Number"
        '
        'BestNumber
        '
        Me.BestNumber.CanGrow = True
        Me.BestNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.00020024616969749331R))
        Me.BestNumber.Name = "BestNumber"
        Me.BestNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.4999995231628418R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BestNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.BestNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.BestNumber.StyleName = "Data"
        Me.BestNumber.Value = "= Fields.BestNumber"
        '
        'ValidTo
        '
        Me.ValidTo.CanGrow = True
        Me.ValidTo.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ValidTo.Name = "ValidTo"
        Me.ValidTo.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.3000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ValidTo.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.ValidTo.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ValidTo.StyleName = "Data"
        Me.ValidTo.Value = "= Fields.ValidTo"
        '
        'CardFormat
        '
        Me.CardFormat.CanGrow = True
        Me.CardFormat.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.CardFormat.Name = "CardFormat"
        Me.CardFormat.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.9964566230773926R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CardFormat.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.CardFormat.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CardFormat.StyleName = "Data"
        Me.CardFormat.Value = "= Fields.CardFormat"
        '
        'pageFooterSection
        '
        Me.pageFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.pageFooterSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AuroraVersion, Me.ReportTime, Me.PageNumber})
        Me.pageFooterSection.Name = "pageFooterSection"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.984999656677246R), Telerik.Reporting.Drawing.Unit.Cm(0.099999949336051941R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.099999949336051941R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.996458053588867R), Telerik.Reporting.Drawing.Unit.Cm(0.099999949336051941R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportHeaderSection
        '
        Me.ReportHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(3.5R)
        Me.ReportHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.DoorName, Me.CredentialHeader, Me.BestCredentialHeader, Me.ValidToHeader, Me.DoorGroupName, Me.SiteName, Me.CardFormatHeader})
        Me.ReportHeaderSection.Name = "ReportHeaderSection"
        '
        'DoorName
        '
        Me.DoorName.CanGrow = True
        Me.DoorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.50000017881393433R))
        Me.DoorName.Name = "DoorName"
        Me.DoorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorName.Style.Color = System.Drawing.Color.Navy
        Me.DoorName.Style.Font.Bold = True
        Me.DoorName.Style.Font.Name = "Arial"
        Me.DoorName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.DoorName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.DoorName.Style.Visible = True
        '
        'CredentialHeader
        '
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CredentialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.Style.Color = System.Drawing.Color.Navy
        Me.CredentialHeader.Style.Font.Bold = True
        Me.CredentialHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.CredentialHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.CredentialHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'BestCredentialHeader
        '
        Me.BestCredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R))
        Me.BestCredentialHeader.Name = "BestCredentialHeader"
        Me.BestCredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BestCredentialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BestCredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.BestCredentialHeader.Style.Color = System.Drawing.Color.Navy
        Me.BestCredentialHeader.Style.Font.Bold = True
        Me.BestCredentialHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.BestCredentialHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.BestCredentialHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.BestCredentialHeader.Value = "= My.Localize(""BestCredential"")"
        '
        'ValidToHeader
        '
        Me.ValidToHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R))
        Me.ValidToHeader.Name = "ValidToHeader"
        Me.ValidToHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ValidToHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ValidToHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ValidToHeader.Style.Color = System.Drawing.Color.Navy
        Me.ValidToHeader.Style.Font.Bold = True
        Me.ValidToHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.ValidToHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ValidToHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ValidToHeader.Value = "= My.Localize(""ValidTo"")"
        '
        'DoorGroupName
        '
        Me.DoorGroupName.CanGrow = True
        Me.DoorGroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.4552083015441895R))
        Me.DoorGroupName.Name = "DoorGroupName"
        Me.DoorGroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorGroupName.Style.Color = System.Drawing.Color.Navy
        Me.DoorGroupName.Style.Font.Bold = True
        Me.DoorGroupName.Style.Font.Name = "Arial"
        Me.DoorGroupName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.DoorGroupName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.DoorGroupName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DoorGroupName.Style.Visible = True
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(2.1000001430511475R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.SiteName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SiteName.Style.Visible = True
        '
        'CardFormatHeader
        '
        Me.CardFormatHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(2.89989972114563R))
        Me.CardFormatHeader.Name = "CardFormatHeader"
        Me.CardFormatHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CardFormatHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CardFormatHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CardFormatHeader.Style.Color = System.Drawing.Color.Navy
        Me.CardFormatHeader.Style.Font.Bold = True
        Me.CardFormatHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.CardFormatHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.CardFormatHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CardFormatHeader.Value = "= My.Localize(""CardFormat"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.39687499403953552R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'BestAvailableGuestCredentials
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.pageHeaderSection, Me.detail, Me.pageFooterSection, Me.ReportHeaderSection})
        Me.Name = "BestAvailableGuestCredentials"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.TextItemBase)), New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.HtmlTextBox))})
        styleRule1.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        styleRule1.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1})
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
    ''' <summary>
    ''' Prints once at the start of the report, unlike the page header and footer, which repeat on
    ''' each page.
    ''' </summary>
    Friend WithEvents ReportHeaderSection As Telerik.Reporting.ReportHeaderSection
    ''' <summary>
    ''' No Value is set for this box in InitializeComponent, so it prints blank unless other code
    ''' sets it through this Friend field; likewise DoorGroupName and SiteName.
    ''' </summary>
    Friend WithEvents DoorName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The header left edges at 0, 4.5, 8.5 and 13 cm match the detail boxes below them, so moving
    ''' one means moving its partner.
    ''' </summary>
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents BestCredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents ValidToHeader As Telerik.Reporting.TextBox
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents BestNumber As Telerik.Reporting.TextBox
    Friend WithEvents ValidTo As Telerik.Reporting.TextBox
    Friend WithEvents DoorGroupName As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents CardFormat As Telerik.Reporting.TextBox
    Friend WithEvents CardFormatHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its picture comes from the class's resource file under the key "ReportImage.Value" and is
    ''' stretched to 113 by 34 pixels.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
