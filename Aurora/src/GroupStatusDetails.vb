''' <summary>
''' Rows are kept only where CStr(Fields.SiteID) equals the SiteID parameter, so the parameter is
''' compared as text.
''' </summary>
Public Class GroupStatusDetails
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Builds the whole layout: one group whose header is reprinted on every page, one detail row
    ''' per data row, and a footer that holds the active count and a chart.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim categoryGroup1 As Telerik.Reporting.GraphGroup = New Telerik.Reporting.GraphGroup()
        Dim colorPalette1 As Telerik.Reporting.Drawing.ColorPalette = New Telerik.Reporting.Drawing.ColorPalette()
        Dim numericalScale1 As Telerik.Reporting.NumericalScale = New Telerik.Reporting.NumericalScale()
        Dim categoryScale1 As Telerik.Reporting.CategoryScale = New Telerik.Reporting.CategoryScale()
        Dim seriesGroup1 As Telerik.Reporting.GraphGroup = New Telerik.Reporting.GraphGroup()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.TotalActiveGroups = New Telerik.Reporting.TextBox()
        Me.ActiveGroupsCounter = New Telerik.Reporting.TextBox()
        Me.Graph1 = New Telerik.Reporting.Graph()
        Me.PolarCoordinateSystem1 = New Telerik.Reporting.PolarCoordinateSystem()
        Me.GraphAxis2 = New Telerik.Reporting.GraphAxis()
        Me.GraphAxis1 = New Telerik.Reporting.GraphAxis()
        Me.BarSeries1 = New Telerik.Reporting.BarSeries()
        Me.BarSeries2 = New Telerik.Reporting.BarSeries()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.GroupNameHeader = New Telerik.Reporting.TextBox()
        Me.IntrusionUserCaption = New Telerik.Reporting.TextBox()
        Me.StatusHeader = New Telerik.Reporting.TextBox()
        Me.VisitorHeader = New Telerik.Reporting.TextBox()
        Me.TextBox2 = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.IntrusionUser = New Telerik.Reporting.TextBox()
        Me.Status = New Telerik.Reporting.TextBox()
        Me.Visitor = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.NumberHeader = New Telerik.Reporting.TextBox()
        Me.GroupNumber = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(6.5R)
        Me.GroupFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TotalActiveGroups, Me.ActiveGroupsCounter, Me.Graph1})
        Me.GroupFooter.KeepTogether = False
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = True
        '
        'TotalActiveGroups
        '
        Me.TotalActiveGroups.CanGrow = True
        Me.TotalActiveGroups.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.25R))
        Me.TotalActiveGroups.Name = "TotalActiveGroups"
        Me.TotalActiveGroups.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TotalActiveGroups.Style.BackgroundColor = System.Drawing.Color.Empty
        Me.TotalActiveGroups.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TotalActiveGroups.Style.Color = System.Drawing.Color.Navy
        Me.TotalActiveGroups.Style.Font.Bold = True
        Me.TotalActiveGroups.Style.Font.Name = "Arial"
        Me.TotalActiveGroups.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.TotalActiveGroups.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.TotalActiveGroups.StyleName = "Caption"
        Me.TotalActiveGroups.Value = "= My.Localize(""TotalActiveGroups"")"
        '
        'ActiveGroupsCounter
        '
        Me.ActiveGroupsCounter.CanGrow = True
        Me.ActiveGroupsCounter.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.25R))
        Me.ActiveGroupsCounter.Name = "ActiveGroupsCounter"
        Me.ActiveGroupsCounter.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.4999996423721313R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ActiveGroupsCounter.Style.BackgroundColor = System.Drawing.Color.Empty
        Me.ActiveGroupsCounter.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ActiveGroupsCounter.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        Me.ActiveGroupsCounter.Style.Font.Bold = True
        Me.ActiveGroupsCounter.Style.Font.Name = "Arial"
        Me.ActiveGroupsCounter.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ActiveGroupsCounter.Style.LineColor = System.Drawing.Color.Black
        Me.ActiveGroupsCounter.StyleName = "Caption"
        Me.ActiveGroupsCounter.Value = "= Count(My.ActiveGroupCount(Fields.Active))"
        '
        'Graph1
        '
        categoryGroup1.Name = "CategoryGroup1"
        Me.Graph1.CategoryGroups.Add(categoryGroup1)
        colorPalette1.Colors.Add(System.Drawing.Color.FromArgb(140, 181, 116))
        colorPalette1.Colors.Add(System.Drawing.Color.FromArgb(249, 1, 1))
        Me.Graph1.ColorPalette = colorPalette1
        Me.Graph1.CoordinateSystems.Add(Me.PolarCoordinateSystem1)
        Me.Graph1.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.SiteID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.SiteID.Value"))
        Me.Graph1.Legend.IsInsidePlotArea = False
        Me.Graph1.Legend.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Graph1.Legend.Position = Telerik.Reporting.GraphItemPosition.BottomCenter
        Me.Graph1.Legend.Style.LineColor = System.Drawing.Color.LightGray
        Me.Graph1.Legend.Style.LineWidth = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Graph1.Legend.Title = "= My.Localize(""TotalGroups"")"
        Me.Graph1.Legend.TitleStyle.Font.Bold = True
        Me.Graph1.Legend.TitleStyle.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R)
        Me.Graph1.Legend.TitleStyle.Padding.Right = Telerik.Reporting.Drawing.Unit.Cm(1R)
        Me.Graph1.Legend.Top = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Graph1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.Graph1.Name = "Graph1"
        Me.Graph1.PlotAreaStyle.LineColor = System.Drawing.Color.LightGray
        Me.Graph1.PlotAreaStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Graph1.Series.Add(Me.BarSeries1)
        Me.Graph1.Series.Add(Me.BarSeries2)
        Me.Graph1.SeriesGroups.Add(seriesGroup1)
        Me.Graph1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(5R))
        Me.Graph1.Style.Visible = False
        '
        'PolarCoordinateSystem1
        '
        Me.PolarCoordinateSystem1.AngularAxis = Me.GraphAxis2
        Me.PolarCoordinateSystem1.InnerRadiusRatio = 0R
        Me.PolarCoordinateSystem1.Name = "PolarCoordinateSystem1"
        Me.PolarCoordinateSystem1.RadialAxis = Me.GraphAxis1
        '
        'GraphAxis2
        '
        Me.GraphAxis2.MajorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis2.MajorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        Me.GraphAxis2.MinorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis2.MinorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        Me.GraphAxis2.MinorGridLineStyle.Visible = False
        Me.GraphAxis2.Name = "GraphAxis2"
        Me.GraphAxis2.Scale = numericalScale1
        Me.GraphAxis2.Style.Visible = False
        '
        'GraphAxis1
        '
        Me.GraphAxis1.MajorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis1.MajorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        Me.GraphAxis1.MinorGridLineStyle.LineColor = System.Drawing.Color.LightGray
        Me.GraphAxis1.MinorGridLineStyle.LineWidth = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        Me.GraphAxis1.MinorGridLineStyle.Visible = False
        Me.GraphAxis1.Name = "GraphAxis1"
        categoryScale1.SpacingSlotCount = 0R
        Me.GraphAxis1.Scale = categoryScale1
        Me.GraphAxis1.Style.Visible = False
        '
        'BarSeries1
        '
        Me.BarSeries1.ArrangeMode = Telerik.Reporting.GraphSeriesArrangeMode.Stacked100
        Me.BarSeries1.CategoryGroup = categoryGroup1
        Me.BarSeries1.CoordinateSystem = Me.PolarCoordinateSystem1
        Me.BarSeries1.DataPointLabel = "=Fields.ActiveNo"
        Me.BarSeries1.Legend = "= My.Localize(""TotalActiveGroups"")"
        Me.BarSeries1.LegendFormat = ""
        seriesGroup1.Name = "SeriesGroup1"
        Me.BarSeries1.SeriesGroup = seriesGroup1
        Me.BarSeries1.X = "=Fields.ActiveNo"
        '
        'BarSeries2
        '
        Me.BarSeries2.ArrangeMode = Telerik.Reporting.GraphSeriesArrangeMode.Stacked100
        Me.BarSeries2.CategoryGroup = categoryGroup1
        Me.BarSeries2.CoordinateSystem = Me.PolarCoordinateSystem1
        Me.BarSeries2.DataPointLabel = "=Fields.InactiveNo"
        Me.BarSeries2.Legend = "= My.Localize(""TotalInactiveGroups"")"
        Me.BarSeries2.LegendFormat = ""
        Me.BarSeries2.SeriesGroup = seriesGroup1
        Me.BarSeries2.X = "=Fields.InactiveNo"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6499999761581421R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupNameHeader, Me.IntrusionUserCaption, Me.StatusHeader, Me.VisitorHeader, Me.TextBox2, Me.NumberHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Double
        Me.GroupHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'GroupNameHeader
        '
        Me.GroupNameHeader.CanGrow = True
        Me.GroupNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.800000011920929R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupNameHeader.Name = "GroupNameHeader"
        Me.GroupNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.29979944229126R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupNameHeader.StyleName = "Caption"
        Me.GroupNameHeader.Value = "= My.Localize(""Group"")"
        '
        'IntrusionUserCaption
        '
        Me.IntrusionUserCaption.CanGrow = True
        Me.IntrusionUserCaption.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.300000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IntrusionUserCaption.Name = "IntrusionUserCaption"
        Me.IntrusionUserCaption.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.IntrusionUserCaption.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IntrusionUserCaption.StyleName = "Caption"
        Me.IntrusionUserCaption.Value = "= My.Localize(""IntrusionUser"")"
        '
        'StatusHeader
        '
        Me.StatusHeader.CanGrow = True
        Me.StatusHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.StatusHeader.Name = "StatusHeader"
        Me.StatusHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.StatusHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.StatusHeader.StyleName = "Caption"
        Me.StatusHeader.Value = "= My.Localize(""Active"")"
        '
        'VisitorHeader
        '
        Me.VisitorHeader.CanGrow = True
        Me.VisitorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.09999942779541R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.VisitorHeader.Name = "VisitorHeader"
        Me.VisitorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.VisitorHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.VisitorHeader.StyleName = "Caption"
        Me.VisitorHeader.Value = "= My.Localize(""VisitorGroup"")"
        '
        'TextBox2
        '
        Me.TextBox2.CanGrow = True
        formattingRule1.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        formattingRule1.Style.Visible = False
        Me.TextBox2.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1})
        Me.TextBox2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0.02645833231508732R))
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TextBox2.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox2.StyleName = "Caption"
        Me.TextBox2.Value = "= My.Localize(""EPlexGroup"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.IntrusionUser, Me.Status, Me.Visitor, Me.TextBox1, Me.GroupNumber})
        Me.Detail.Name = "Detail"
        '
        'GroupName
        '
        Me.GroupName.CanGrow = True
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.800000011920929R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.29979944229126R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupName.StyleName = "Data"
        Me.GroupName.Value = "=Fields.Name"
        '
        'IntrusionUser
        '
        Me.IntrusionUser.CanGrow = True
        Me.IntrusionUser.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.300000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IntrusionUser.Name = "IntrusionUser"
        Me.IntrusionUser.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.IntrusionUser.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IntrusionUser.StyleName = "Data"
        Me.IntrusionUser.Value = "= My.GroupIntrusionUser(Fields.IntrusionUserNumber)"
        '
        'Status
        '
        Me.Status.CanGrow = True
        formattingRule2.Filters.Add(New Telerik.Reporting.Filter("=Fields.Active", Telerik.Reporting.FilterOperator.Equal, "=""False"""))
        formattingRule2.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        formattingRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        formattingRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        formattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.Active", Telerik.Reporting.FilterOperator.Equal, "=""True"""))
        formattingRule3.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        formattingRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        formattingRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Status.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule2, formattingRule3})
        Me.Status.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Status.Name = "Status"
        Me.Status.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Status.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Status.StyleName = "Data"
        Me.Status.Value = "= My.YesNo(Fields.Active)"
        '
        'Visitor
        '
        Me.Visitor.CanGrow = True
        Me.Visitor.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.09999942779541R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Visitor.Name = "Visitor"
        Me.Visitor.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Visitor.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Visitor.StyleName = "Data"
        Me.Visitor.Value = "= My.YesNothing(Fields.IsVisitor)"
        '
        'TextBox1
        '
        Me.TextBox1.CanGrow = True
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TextBox1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox1.StyleName = "Data"
        Me.TextBox1.Value = "= My.YesNothing(Fields.IsEPlex)"
        '
        'NumberHeader
        '
        Me.NumberHeader.CanGrow = True
        Me.NumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.NumberHeader.Name = "NumberHeader"
        Me.NumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(0.800000011920929R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.NumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.NumberHeader.StyleName = "Caption"
        Me.NumberHeader.Value = "#"
        '
        'GroupNumber
        '
        Me.GroupNumber.CanGrow = True
        Me.GroupNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupNumber.Name = "GroupNumber"
        Me.GroupNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(0.800000011920929R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GroupNumber.StyleName = "Data"
        Me.GroupNumber.Value = "=Fields.Number"
        '
        'GroupStatusDetails
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.SiteID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.SiteID.Value"))
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "GroupStatusDetails"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "SiteID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(17R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents IntrusionUser As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The Status colour rules match Active only against the strings "True" and "False"; any other
    ''' value keeps the plain Data style.
    ''' </summary>
    Friend WithEvents Status As Telerik.Reporting.TextBox
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents TotalActiveGroups As Telerik.Reporting.TextBox
    Friend WithEvents GroupNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents IntrusionUserCaption As Telerik.Reporting.TextBox
    Friend WithEvents StatusHeader As Telerik.Reporting.TextBox
    Friend WithEvents VisitorHeader As Telerik.Reporting.TextBox
    Friend WithEvents Visitor As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows a Count aggregate of My.ActiveGroupCount(Fields.Active) over the group's rows, in the
    ''' same green used for the active status colour.
    ''' </summary>
    Friend WithEvents ActiveGroupsCounter As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Graph1 repeats the report's SiteID filter, so change both together. It starts hidden.
    ''' </summary>
    Friend WithEvents Graph1 As Telerik.Reporting.Graph
    Friend WithEvents PolarCoordinateSystem1 As Telerik.Reporting.PolarCoordinateSystem
    Friend WithEvents GraphAxis2 As Telerik.Reporting.GraphAxis
    Friend WithEvents GraphAxis1 As Telerik.Reporting.GraphAxis
    ''' <summary>
    ''' Both series are Stacked100 in a polar system with zero inner radius, so ActiveNo and
    ''' InactiveNo draw as shares of one pie.
    ''' </summary>
    Friend WithEvents BarSeries1 As Telerik.Reporting.BarSeries
    Friend WithEvents BarSeries2 As Telerik.Reporting.BarSeries
    ''' <summary>
    ''' This caption hides whenever My.EPlexVisible() returns False.
    ''' </summary>
    Friend WithEvents TextBox2 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The number column spans 0 to 0.8 cm, just left of the name column.
    ''' </summary>
    Friend WithEvents NumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupNumber As Telerik.Reporting.TextBox
End Class
