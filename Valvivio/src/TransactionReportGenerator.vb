''' <summary>
''' Report width is 19.5 cm, which is the Letter portrait width (21.59 cm) minus the 1.32 cm and
''' 0.77 cm side margins, so wider items exceed the printable width.
''' </summary>
Public Class TransactionReportGenerator
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Every section and item field stays Nothing until InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Required method for telerik Reporting designer support - do not change
    ''' the contents of this method with the code editor.
    ''' </summary>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TransactionReportGenerator))
        Dim GraphGroup1 As Telerik.Reporting.GraphGroup = New Telerik.Reporting.GraphGroup()
        Dim ColorPalette1 As Telerik.Reporting.Drawing.ColorPalette = New Telerik.Reporting.Drawing.ColorPalette()
        Dim NumericalScale1 As Telerik.Reporting.NumericalScale = New Telerik.Reporting.NumericalScale()
        Dim CategoryScale1 As Telerik.Reporting.CategoryScale = New Telerik.Reporting.CategoryScale()
        Dim GraphGroup2 As Telerik.Reporting.GraphGroup = New Telerik.Reporting.GraphGroup()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule5 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.SiteHeader = New Telerik.Reporting.TextBox()
        Me.ACUHeader = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.PersonHeader = New Telerik.Reporting.TextBox()
        Me.TransactionHeader = New Telerik.Reporting.TextBox()
        Me.DeviceHeader = New Telerik.Reporting.TextBox()
        Me.DateHeader = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.SoftwareVersion = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportFooter = New Telerik.Reporting.ReportFooterSection()
        Me.Graph1 = New Telerik.Reporting.Graph()
        Me.PolarCoordinateSystem1 = New Telerik.Reporting.PolarCoordinateSystem()
        Me.GraphAxis2 = New Telerik.Reporting.GraphAxis()
        Me.GraphAxis1 = New Telerik.Reporting.GraphAxis()
        Me.BarSeries1 = New Telerik.Reporting.BarSeries()
        Me.ReportSettings = New Telerik.Reporting.TextBox()
        Me.ReportSettingsHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.OptionalField1TextBox = New Telerik.Reporting.TextBox()
        Me.OptionalField2TextBox = New Telerik.Reporting.TextBox()
        Me.PersonTypeTextBox = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.3R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.SiteHeader, Me.ACUHeader, Me.CredentialHeader, Me.PersonHeader, Me.TransactionHeader, Me.DeviceHeader, Me.DateHeader, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.5R), Telerik.Reporting.Drawing.Unit.Cm(0.9R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = "Title"
        Me.ReportTitle.Value = "= My.Localize(""TransactionReport"")"
        '
        'SiteHeader
        '
        Me.SiteHeader.CanGrow = True
        Me.SiteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.6999002695083618R))
        Me.SiteHeader.Name = "SiteHeader"
        Me.SiteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SiteHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SiteHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.SiteHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.SiteHeader.Style.Visible = False
        Me.SiteHeader.StyleName = "Caption"
        Me.SiteHeader.Value = "= My.Localize(""Site"")"
        '
        'ACUHeader
        '
        Me.ACUHeader.CanGrow = True
        Me.ACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(1.6999000310897827R))
        Me.ACUHeader.Name = "ACUHeader"
        Me.ACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ACUHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ACUHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ACUHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ACUHeader.Style.Visible = False
        Me.ACUHeader.StyleName = "Caption"
        Me.ACUHeader.Value = "= My.Localize(""ACU1"")"
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = True
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.CredentialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.CredentialHeader.Style.Visible = False
        Me.CredentialHeader.StyleName = "Caption"
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'PersonHeader
        '
        Me.PersonHeader.CanGrow = True
        Me.PersonHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R))
        Me.PersonHeader.Name = "PersonHeader"
        Me.PersonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.PersonHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonHeader.Style.Visible = False
        Me.PersonHeader.StyleName = "Caption"
        Me.PersonHeader.Value = "= My.Localize(""Person"")"
        '
        'TransactionHeader
        '
        Me.TransactionHeader.CanGrow = True
        Me.TransactionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R))
        Me.TransactionHeader.Name = "TransactionHeader"
        Me.TransactionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TransactionHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TransactionHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TransactionHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.TransactionHeader.StyleName = "Caption"
        Me.TransactionHeader.Value = "= My.Localize(""Transaction"")"
        '
        'DeviceHeader
        '
        Me.DeviceHeader.CanGrow = True
        Me.DeviceHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R))
        Me.DeviceHeader.Name = "DeviceHeader"
        Me.DeviceHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.DeviceHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DeviceHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.DeviceHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.DeviceHeader.StyleName = "Caption"
        Me.DeviceHeader.Value = "= My.Localize(""Device"")"
        '
        'DateHeader
        '
        Me.DateHeader.CanGrow = True
        Me.DateHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R))
        Me.DateHeader.Name = "DateHeader"
        Me.DateHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.DateHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DateHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.DateHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.DateHeader.StyleName = "Caption"
        Me.DateHeader.Value = "= My.Localize(""Date1"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.0R), Telerik.Reporting.Drawing.Unit.Pixel(34.0R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.SoftwareVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.1R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(0.1R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'SoftwareVersion
        '
        Me.SoftwareVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.1R))
        Me.SoftwareVersion.Name = "SoftwareVersion"
        Me.SoftwareVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.SoftwareVersion.Style.Font.Name = "Arial"
        Me.SoftwareVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.SoftwareVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SoftwareVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SoftwareVersion.StyleName = ""
        Me.SoftwareVersion.Value = "= My.SoftwareVersion()"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.ReportHeader.KeepTogether = False
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.Visible = False
        '
        'ReportFooter
        '
        Me.ReportFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(2.1R)
        Me.ReportFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Graph1, Me.ReportSettings, Me.ReportSettingsHeader})
        Me.ReportFooter.KeepTogether = False
        Me.ReportFooter.Name = "ReportFooter"
        '
        'Graph1
        '
        GraphGroup1.Name = "CategoryGroup1"
        Me.Graph1.CategoryGroups.Add(GraphGroup1)
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(150, Byte), Integer), CType(CType(50, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(175, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(175, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(200, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(125, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer)))
        ColorPalette1.Colors.Add(System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(0, Byte), Integer)))
        Me.Graph1.ColorPalette = ColorPalette1
        Me.Graph1.CoordinateSystems.Add(Me.PolarCoordinateSystem1)
        Me.Graph1.Filters.Add(New Telerik.Reporting.Filter("=Fields.TransNo", Telerik.Reporting.FilterOperator.GreaterOrEqual, "=10"))
        Me.Graph1.Legend.Height = Telerik.Reporting.Drawing.Unit.Empty
        Me.Graph1.Legend.IsInsidePlotArea = False
        Me.Graph1.Legend.Left = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.Graph1.Legend.Style.LineColor = System.Drawing.Color.LightGray
        Me.Graph1.Legend.Style.LineWidth = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.Graph1.Legend.TitleStyle.Font.Bold = True
        Me.Graph1.Legend.Top = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.Graph1.Legend.Width = Telerik.Reporting.Drawing.Unit.Cm(9.0R)
        Me.Graph1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Graph1.Name = "Graph1"
        Me.Graph1.PlotAreaStyle.LineColor = System.Drawing.Color.LightGray
        Me.Graph1.PlotAreaStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.Graph1.Series.Add(Me.BarSeries1)
        Me.Graph1.SeriesGroups.Add(GraphGroup2)
        Me.Graph1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.5R), Telerik.Reporting.Drawing.Unit.Cm(0.1R))
        Me.Graph1.Style.Visible = False
        '
        'PolarCoordinateSystem1
        '
        Me.PolarCoordinateSystem1.AngularAxis = Me.GraphAxis2
        Me.PolarCoordinateSystem1.InnerRadiusRatio = 0.0R
        Me.PolarCoordinateSystem1.Name = "PolarCoordinateSystem1"
        Me.PolarCoordinateSystem1.RadialAxis = Me.GraphAxis1
        '
        'GraphAxis2
        '
        Me.GraphAxis2.MajorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis2.MajorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1.0R)
        Me.GraphAxis2.MinorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis2.MinorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1.0R)
        Me.GraphAxis2.MinorGridLineStyle.Visible = False
        Me.GraphAxis2.Name = "GraphAxis2"
        Me.GraphAxis2.Scale = NumericalScale1
        Me.GraphAxis2.Style.Visible = False
        '
        'GraphAxis1
        '
        Me.GraphAxis1.MajorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis1.MajorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1.0R)
        Me.GraphAxis1.MinorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis1.MinorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1.0R)
        Me.GraphAxis1.MinorGridLineStyle.Visible = False
        Me.GraphAxis1.Name = "GraphAxis1"
        CategoryScale1.SpacingSlotCount = 0.0R
        Me.GraphAxis1.Scale = CategoryScale1
        Me.GraphAxis1.Style.Visible = False
        '
        'BarSeries1
        '
        Me.BarSeries1.ArrangeMode = Telerik.Reporting.GraphSeriesArrangeMode.Stacked100
        Me.BarSeries1.CategoryGroup = GraphGroup1
        Me.BarSeries1.CoordinateSystem = Me.PolarCoordinateSystem1
        Me.BarSeries1.DataPointLabel = "=Fields.TransNo"
        Me.BarSeries1.Legend = "= My.TransactionType(Fields.TransType)"
        Me.BarSeries1.LegendFormat = ""
        GraphGroup2.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.TransType"))
        GraphGroup2.Name = "SeriesGroup1"
        GraphGroup2.Sortings.Add(New Telerik.Reporting.Sorting("=Fields.TransNo", Telerik.Reporting.SortDirection.Asc))
        Me.BarSeries1.SeriesGroup = GraphGroup2
        Me.BarSeries1.X = "=Fields.TransNo"
        '
        'ReportSettings
        '
        Me.ReportSettings.KeepTogether = False
        Me.ReportSettings.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R))
        Me.ReportSettings.Name = "ReportSettings"
        Me.ReportSettings.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.5R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportSettings.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.ReportSettings.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.ReportSettings.Value = ""
        '
        'ReportSettingsHeader
        '
        Me.ReportSettingsHeader.KeepTogether = False
        Me.ReportSettingsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.599999725818634R))
        Me.ReportSettingsHeader.Name = "ReportSettingsHeader"
        Me.ReportSettingsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportSettingsHeader.Style.BorderColor.[Default] = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ReportSettingsHeader.Style.BorderStyle.[Default] = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportSettingsHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        Me.ReportSettingsHeader.Style.Font.Bold = True
        Me.ReportSettingsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.ReportSettingsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportSettingsHeader.Value = "= My.Localize(""ReportSettings"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.8000001907348633R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.OptionalField1TextBox, Me.OptionalField2TextBox, Me.PersonTypeTextBox})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'OptionalField1TextBox
        '
        Me.OptionalField1TextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.OptionalField1TextBox.Name = "OptionalField1TextBox"
        Me.OptionalField1TextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.1R))
        Me.OptionalField1TextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8.0R)
        Me.OptionalField1TextBox.Value = "= Fields.OptionalField1"
        '
        'OptionalField2TextBox
        '
        Me.OptionalField2TextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.699999988079071R))
        Me.OptionalField2TextBox.Name = "OptionalField2TextBox"
        Me.OptionalField2TextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.1R))
        Me.OptionalField2TextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8.0R)
        Me.OptionalField2TextBox.Value = "= Fields.OptionalField2"
        '
        'PersonTypeTextBox
        '
        Me.PersonTypeTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonTypeTextBox.Name = "PersonTypeTextBox"
        Me.PersonTypeTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.1R))
        Me.PersonTypeTextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8.0R)
        Me.PersonTypeTextBox.Value = "= My.Localize(""PersonType"", Fields.PersonType)"
        '
        'TransactionReportGenerator
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageHeader, Me.PageFooter, Me.ReportHeader, Me.ReportFooter, Me.Detail})
        Me.Name = "TransactionReportGenerator"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(0.76999998092651367R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(1, Byte), Integer))
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
        StyleRule1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule2.Style.Color = System.Drawing.Color.Black
        StyleRule2.Style.Font.Bold = True
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule3.Style.Font.Name = "Arial"
        StyleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        StyleRule4.Style.Font.Name = "Arial"
        StyleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        StyleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule5.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        StyleRule5.Style.Color = System.Drawing.Color.Navy
        StyleRule5.Style.Font.Bold = True
        StyleRule5.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        StyleRule5.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3, StyleRule4, StyleRule5})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.5R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Captions sit at 1.7 cm and are 0.6 cm tall, so they end at 2.3 cm, flush with the bottom of
    ''' this header.
    ''' </summary>
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    ''' <summary>
    ''' Zero height and hidden, so the report header adds no space before the first detail row.
    ''' </summary>
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    ''' <summary>
    ''' Holds the graph at 0 cm, the settings caption at 0.6 cm and the settings text at 1.3 cm,
    ''' which ends at 1.7 cm inside the 2.1 cm footer.
    ''' </summary>
    Friend WithEvents ReportFooter As Telerik.Reporting.ReportFooterSection
    ''' <summary>
    ''' Person type, optional field 1 and optional field 2 are 0.1 cm lines at 0.5, 0.6 and 0.7 cm,
    ''' so the last one ends at the 0.8 cm section height.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Spans 14.5 to 19.5 cm, so its right-aligned text ends at the report's right edge.
    ''' </summary>
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents SoftwareVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportSettings As Telerik.Reporting.TextBox
    Friend WithEvents ReportSettingsHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Graph1 starts hidden and 0.1 cm tall, and charts only rows whose TransNo is at least 10.
    ''' </summary>
    Friend WithEvents Graph1 As Telerik.Reporting.Graph
    Friend WithEvents GraphAxis1 As Telerik.Reporting.GraphAxis
    Friend WithEvents GraphAxis2 As Telerik.Reporting.GraphAxis
    Friend WithEvents PolarCoordinateSystem1 As Telerik.Reporting.PolarCoordinateSystem
    ''' <summary>
    ''' Stacked100 bars in a polar system with zero inner radius draw one slice per TransType group.
    ''' </summary>
    Friend WithEvents BarSeries1 As Telerik.Reporting.BarSeries
    ''' <summary>
    ''' Captions sit on a 2.5 cm grid from 0 to 15 cm; the site, ACU, person and credential captions
    ''' start hidden.
    ''' </summary>
    Friend WithEvents SiteHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Of the seven captions, only Device (5 cm), Transaction (7.5 cm) and Date (15 cm) start
    ''' visible.
    ''' </summary>
    Friend WithEvents TransactionHeader As Telerik.Reporting.TextBox
    Friend WithEvents DeviceHeader As Telerik.Reporting.TextBox
    Friend WithEvents DateHeader As Telerik.Reporting.TextBox
    Friend WithEvents OptionalField1TextBox As Telerik.Reporting.TextBox
    Friend WithEvents OptionalField2TextBox As Telerik.Reporting.TextBox
    Friend WithEvents PersonTypeTextBox As Telerik.Reporting.TextBox
    ''' <summary>
    ''' A 113 by 34 pixel image loaded from the class resources, stretched to fit; the title starts
    ''' at 3 cm to clear it.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
