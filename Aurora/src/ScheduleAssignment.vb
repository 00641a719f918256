''' <summary>
''' Layout-only report. Its Name is set to TimeZoneAssignment, so the runtime report name differs
''' from the class name.
''' </summary>
Public Class ScheduleAssignment
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Builds every section, formatting rule and the single group through InitializeComponent; no
    ''' data source is set here, so the Fields expressions resolve only once one is assigned.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Required by the Telerik Reporting designer
    Private Sub InitializeComponent()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule7 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule8 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule9 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule10 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ScheduleAssignment))
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.groupFooterSection = New Telerik.Reporting.GroupFooterSection()
        Me.groupHeaderSection = New Telerik.Reporting.GroupHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.AssignedTo = New Telerik.Reporting.TextBox()
        Me.DeviceName = New Telerik.Reporting.TextBox()
        Me.OptionalField = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.TimeZoneName = New Telerik.Reporting.TextBox()
        Me.TimeZoneType = New Telerik.Reporting.TextBox()
        Me.FirstPersonIn = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'groupFooterSection
        '
        Me.groupFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.49999934434890747R)
        Me.groupFooterSection.Name = "groupFooterSection"
        '
        'groupHeaderSection
        '
        Me.groupHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.groupHeaderSection.Name = "groupHeaderSection"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AssignedTo, Me.DeviceName, Me.OptionalField})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'AssignedTo
        '
        Me.AssignedTo.Action = Nothing
        Me.AssignedTo.CanGrow = True
        Me.AssignedTo.CanShrink = False
        formattingRule1.Filters.Add(New Telerik.Reporting.Filter("=Fields.RowType Mod 2", Telerik.Reporting.FilterOperator.Equal, "=1"))
        formattingRule1.Filters.Add(New Telerik.Reporting.Filter("=Len(Fields.AssignedTo)", Telerik.Reporting.FilterOperator.GreaterThan, "=0"))
        formattingRule1.Style.Color = System.Drawing.Color.Navy
        formattingRule1.Style.Font.Bold = True
        formattingRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        formattingRule1.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0R)
        formattingRule1.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        formattingRule1.Style.Visible = True
        Me.AssignedTo.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1})
        Me.AssignedTo.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.AssignedTo.Name = "AssignedTo"
        Me.AssignedTo.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.AssignedTo.Style.Color = System.Drawing.Color.Black
        Me.AssignedTo.Style.Font.Bold = False
        Me.AssignedTo.Style.Font.Name = "Arial"
        Me.AssignedTo.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.AssignedTo.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.AssignedTo.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.AssignedTo.Style.Visible = False
        Me.AssignedTo.StyleName = ""
        Me.AssignedTo.Value = "= Fields.AssignedTo"
        '
        'DeviceName
        '
        Me.DeviceName.Action = Nothing
        Me.DeviceName.CanGrow = True
        formattingRule7.Filters.Add(New Telerik.Reporting.Filter("=Fields.RowType Mod 2", Telerik.Reporting.FilterOperator.Equal, "=1"))
        formattingRule7.Style.BorderColor.Bottom = System.Drawing.Color.Black
        formattingRule7.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        formattingRule7.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        formattingRule7.Style.Color = System.Drawing.Color.Navy
        formattingRule7.Style.Font.Bold = True
        formattingRule7.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        formattingRule7.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R)
        formattingRule7.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        formattingRule8.Filters.Add(New Telerik.Reporting.Filter("=Len(Fields.Name)", Telerik.Reporting.FilterOperator.Equal, "=0"))
        formattingRule8.Style.Visible = False
        Me.DeviceName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule7, formattingRule8})
        Me.DeviceName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DeviceName.Multiline = True
        Me.DeviceName.Name = "DeviceName"
        Me.DeviceName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.DeviceName.Style.Font.Name = "Arial"
        Me.DeviceName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.DeviceName.Style.Visible = True
        Me.DeviceName.StyleName = "Data"
        Me.DeviceName.Value = "= Fields.Name"
        '
        'OptionalField
        '
        Me.OptionalField.Action = Nothing
        Me.OptionalField.CanGrow = True
        formattingRule9.Filters.Add(New Telerik.Reporting.Filter("=Fields.RowType Mod 2", Telerik.Reporting.FilterOperator.Equal, "=1"))
        formattingRule9.Style.BorderColor.Bottom = System.Drawing.Color.Black
        formattingRule9.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        formattingRule9.Style.Color = System.Drawing.Color.Navy
        formattingRule9.Style.Font.Bold = True
        formattingRule9.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R)
        formattingRule9.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        formattingRule10.Filters.Add(New Telerik.Reporting.Filter("=Len(Fields.Name)", Telerik.Reporting.FilterOperator.Equal, "=0"))
        formattingRule10.Style.Visible = False
        Me.OptionalField.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule9, formattingRule10})
        Me.OptionalField.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.499998092651367R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OptionalField.Name = "OptionalField"
        Me.OptionalField.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.OptionalField.Style.Font.Name = "Arial"
        Me.OptionalField.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.OptionalField.Style.Visible = True
        Me.OptionalField.StyleName = "Data"
        Me.OptionalField.Value = "= Fields.Name2"
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(4.5R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.SiteName, Me.TimeZoneName, Me.TimeZoneType, Me.FirstPersonIn, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.8999000191688538R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""ScheduleAssignmentReport"")"
        '
        'SiteName
        '
        Me.SiteName.Action = Nothing
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(2R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SiteName.StyleName = ""
        Me.SiteName.Value = ""
        '
        'TimeZoneName
        '
        Me.TimeZoneName.Action = Nothing
        Me.TimeZoneName.CanGrow = True
        Me.TimeZoneName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(3R))
        Me.TimeZoneName.Name = "TimeZoneName"
        Me.TimeZoneName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TimeZoneName.Style.Color = System.Drawing.Color.Navy
        Me.TimeZoneName.Style.Font.Bold = True
        Me.TimeZoneName.Style.Font.Name = "Arial"
        Me.TimeZoneName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16R)
        Me.TimeZoneName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TimeZoneName.StyleName = ""
        Me.TimeZoneName.Value = ""
        '
        'TimeZoneType
        '
        Me.TimeZoneType.CanGrow = True
        Me.TimeZoneType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5027083158493042R), Telerik.Reporting.Drawing.Unit.Cm(3.8000001907348633R))
        Me.TimeZoneType.Name = "TimeZoneType"
        Me.TimeZoneType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(10R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TimeZoneType.Style.BackgroundColor = System.Drawing.Color.White
        Me.TimeZoneType.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.TimeZoneType.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TimeZoneType.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TimeZoneType.Style.Color = System.Drawing.Color.Navy
        Me.TimeZoneType.Style.Font.Bold = True
        Me.TimeZoneType.Style.Font.Name = "Arial"
        Me.TimeZoneType.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.TimeZoneType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TimeZoneType.StyleName = ""
        Me.TimeZoneType.Value = ""
        '
        'FirstPersonIn
        '
        Me.FirstPersonIn.CanGrow = True
        Me.FirstPersonIn.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.502908706665039R), Telerik.Reporting.Drawing.Unit.Cm(3.8000001907348633R))
        Me.FirstPersonIn.Name = "FirstPersonIn"
        Me.FirstPersonIn.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.FirstPersonIn.Style.BackgroundColor = System.Drawing.Color.White
        Me.FirstPersonIn.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.FirstPersonIn.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.FirstPersonIn.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.FirstPersonIn.Style.Color = System.Drawing.Color.Navy
        Me.FirstPersonIn.Style.Font.Bold = True
        Me.FirstPersonIn.Style.Font.Name = "Arial"
        Me.FirstPersonIn.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.FirstPersonIn.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.FirstPersonIn.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.FirstPersonIn.StyleName = ""
        Me.FirstPersonIn.Value = ""
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Double
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.10000035166740417R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000035166740417R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ReportTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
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
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'group1
        '
        group1.GroupFooter = Me.groupFooterSection
        group1.GroupHeader = Me.groupHeaderSection
        group1.Name = "group"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.groupHeaderSection, Me.groupFooterSection, Me.PageHeader, Me.Detail, Me.PageFooter})
        Me.Name = "TimeZoneAssignment"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Style.Visible = True
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents Group2 As Telerik.Reporting.Group
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Starts with an empty Value, so it prints blank unless set after construction, as do
    ''' TimeZoneName, TimeZoneType and FirstPersonIn.
    ''' </summary>
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Hidden by default and sized zero high. Its rule shows it as a 12pt bold navy heading only
    ''' when both filters match: RowType 3 gives 3 Mod 2 = 1 and shows a non-empty AssignedTo, while
    ''' RowType 2 stays hidden.
    ''' </summary>
    Friend WithEvents AssignedTo As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Rows with an odd RowType render as bold navy headings. Rows with an empty Name are hidden,
    ''' and OptionalField follows the same rule.
    ''' </summary>
    Friend WithEvents DeviceName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Prints Fields.Name2, but its hiding rule tests Fields.Name, so a row with an empty Name
    ''' hides this box even when Name2 holds text.
    ''' </summary>
    Friend WithEvents OptionalField As Telerik.Reporting.TextBox
    Friend WithEvents TimeZoneName As Telerik.Reporting.TextBox
    Friend WithEvents TimeZoneType As Telerik.Reporting.TextBox
    Friend WithEvents FirstPersonIn As Telerik.Reporting.TextBox
    Friend WithEvents groupHeaderSection As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents groupFooterSection As Telerik.Reporting.GroupFooterSection
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
