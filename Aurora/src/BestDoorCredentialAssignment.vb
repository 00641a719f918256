''' <summary>
''' Each data row must expose BestDoorGroupName, Name and CredentialsNo, which the detail boxes bind
''' to. Their column offsets (0, 6.5, 13 cm) match the header captions within the 19 cm width.
''' </summary>
Public Class BestDoorCredentialAssignment
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Only the layout is built here; no data source is assigned.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Required method for telerik Reporting designer support
    ''' - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BestDoorCredentialAssignment))
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.pageHeaderSection = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.BestDoorGroup = New Telerik.Reporting.TextBox()
        Me.BestDoor = New Telerik.Reporting.TextBox()
        Me.NumberOfCredentials = New Telerik.Reporting.TextBox()
        Me.pageFooterSection = New Telerik.Reporting.PageFooterSection()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportHeaderSection = New Telerik.Reporting.ReportHeaderSection()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.BestDoorGroupHeader = New Telerik.Reporting.TextBox()
        Me.BestDoorHeader = New Telerik.Reporting.TextBox()
        Me.NumberOfCredentialsHeader = New Telerik.Reporting.TextBox()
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
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.199999809265137R), Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ReportTitle.Value = "= My.Localize(""BestDoorCredentialAssignmentReport"")"
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60020011663436886R)
        Me.detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BestDoorGroup, Me.BestDoor, Me.NumberOfCredentials})
        Me.detail.Name = "detail"
        '
        'BestDoorGroup
        '
        Me.BestDoorGroup.CanGrow = True
        Me.BestDoorGroup.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.00020024616969749331R))
        Me.BestDoorGroup.Name = "BestDoorGroup"
        Me.BestDoorGroup.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.499800205230713R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BestDoorGroup.StyleName = "Data"
        Me.BestDoorGroup.Value = "= Fields.BestDoorGroupName"
        '
        'BestDoor
        '
        Me.BestDoor.CanGrow = True
        Me.BestDoor.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.00020024616969749331R))
        Me.BestDoor.Name = "BestDoor"
        Me.BestDoor.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BestDoor.StyleName = "Data"
        Me.BestDoor.Value = "= Fields.Name"
        '
        'NumberOfCredentials
        '
        Me.NumberOfCredentials.CanGrow = True
        Me.NumberOfCredentials.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.00020122528076R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.NumberOfCredentials.Name = "NumberOfCredentials"
        Me.NumberOfCredentials.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0000014305114746R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.NumberOfCredentials.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.NumberOfCredentials.StyleName = "Data"
        Me.NumberOfCredentials.Value = "= Fields.CredentialsNo"
        '
        'pageFooterSection
        '
        Me.pageFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.pageFooterSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AuroraVersion, Me.ReportTime, Me.PageNumber})
        Me.pageFooterSection.Name = "pageFooterSection"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.9849996566772461R), Telerik.Reporting.Drawing.Unit.Cm(0.099999949336051941R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.099999949336051941R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.996458053588867R), Telerik.Reporting.Drawing.Unit.Cm(0.099999949336051941R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportHeaderSection
        '
        Me.ReportHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(2.5R)
        Me.ReportHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName, Me.BestDoorGroupHeader, Me.BestDoorHeader, Me.NumberOfCredentialsHeader})
        Me.ReportHeaderSection.Name = "ReportHeaderSection"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.50000017881393433R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.SiteName.Style.Visible = True
        '
        'BestDoorGroupHeader
        '
        Me.BestDoorGroupHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.6999999284744263R))
        Me.BestDoorGroupHeader.Name = "BestDoorGroupHeader"
        Me.BestDoorGroupHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.499800205230713R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BestDoorGroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BestDoorGroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dotted
        Me.BestDoorGroupHeader.Style.Color = System.Drawing.Color.Navy
        Me.BestDoorGroupHeader.Style.Font.Bold = True
        Me.BestDoorGroupHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.BestDoorGroupHeader.Value = "= My.Localize(""BestDoorGroup"")"
        '
        'BestDoorHeader
        '
        Me.BestDoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(1.6999999284744263R))
        Me.BestDoorHeader.Name = "BestDoorHeader"
        Me.BestDoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.5000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BestDoorHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BestDoorHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dotted
        Me.BestDoorHeader.Style.Color = System.Drawing.Color.Navy
        Me.BestDoorHeader.Style.Font.Bold = True
        Me.BestDoorHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.BestDoorHeader.Value = "= My.Localize(""BestDoor"")"
        '
        'NumberOfCredentialsHeader
        '
        Me.NumberOfCredentialsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(1.6999999284744263R))
        Me.NumberOfCredentialsHeader.Name = "NumberOfCredentialsHeader"
        Me.NumberOfCredentialsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.NumberOfCredentialsHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.NumberOfCredentialsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dotted
        Me.NumberOfCredentialsHeader.Style.Color = System.Drawing.Color.Navy
        Me.NumberOfCredentialsHeader.Style.Font.Bold = True
        Me.NumberOfCredentialsHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.NumberOfCredentialsHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.NumberOfCredentialsHeader.Value = "= My.Localize(""NumberOfCredentials"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.39687499403953552R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'BestDoorCredentialAssignment
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.pageHeaderSection, Me.detail, Me.pageFooterSection, Me.ReportHeaderSection})
        Me.Name = "BestDoorCredentialAssignment"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.TextItemBase)), New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.HtmlTextBox))})
        StyleRule1.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        StyleRule1.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Repeats on every page with the title and logo; its 1.7 cm height fits the title, which
    ''' starts at 0.4 cm and is 0.9 cm tall.
    ''' </summary>
    Friend WithEvents pageHeaderSection As Telerik.Reporting.PageHeaderSection
    ''' <summary>
    ''' Rendered once per data row; all three boxes can grow, so a long name makes that row taller.
    ''' </summary>
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    Friend WithEvents pageFooterSection As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Footer boxes sit at 0, about 7 and about 14 cm, each 5 cm wide, so this one ends near the 19
    ''' cm report width.
    ''' </summary>
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Prints once at the start of the report, so the column captions appear only on the first
    ''' page.
    ''' </summary>
    Friend WithEvents ReportHeaderSection As Telerik.Reporting.ReportHeaderSection
    ''' <summary>
    ''' InitializeComponent sets no Value, so this stays blank unless set on the instance.
    ''' </summary>
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents BestDoorGroupHeader As Telerik.Reporting.TextBox
    Friend WithEvents BestDoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents NumberOfCredentialsHeader As Telerik.Reporting.TextBox
    Friend WithEvents BestDoorGroup As Telerik.Reporting.TextBox
    Friend WithEvents BestDoor As Telerik.Reporting.TextBox
    Friend WithEvents NumberOfCredentials As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Loads its picture from the class resources under "ReportImage.Value" and stretches it to 113
    ''' by 34 pixels.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
