Imports Telerik.Reporting.Drawing
Partial Class SiteSchedules
    Inherits Telerik.Reporting.Report
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents TimeZoneIDGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents StartTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents EndTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents H2End As Telerik.Reporting.TextBox
    Friend WithEvents H2Start As Telerik.Reporting.TextBox
    Friend WithEvents H1End As Telerik.Reporting.TextBox
    Friend WithEvents H1Start As Telerik.Reporting.TextBox
    Friend WithEvents SunEnd As Telerik.Reporting.TextBox
    Friend WithEvents SunStart As Telerik.Reporting.TextBox
    Friend WithEvents H3End As Telerik.Reporting.TextBox
    Friend WithEvents H3Start As Telerik.Reporting.TextBox
    Friend WithEvents SatEnd As Telerik.Reporting.TextBox
    Friend WithEvents SatStart As Telerik.Reporting.TextBox
    Friend WithEvents FridayEnd As Telerik.Reporting.TextBox
    Friend WithEvents FridayStart As Telerik.Reporting.TextBox
    Friend WithEvents ThuEnd As Telerik.Reporting.TextBox
    Friend WithEvents ThuStart As Telerik.Reporting.TextBox
    Friend WithEvents WedEnd As Telerik.Reporting.TextBox
    Friend WithEvents WedStart As Telerik.Reporting.TextBox
    Friend WithEvents TueEnd As Telerik.Reporting.TextBox
    Friend WithEvents TueStart As Telerik.Reporting.TextBox
    Friend WithEvents MonEnd As Telerik.Reporting.TextBox
    Friend WithEvents MonStart As Telerik.Reporting.TextBox
    Friend WithEvents GroupFooterSection As Telerik.Reporting.GroupFooterSection
    Friend WithEvents H3Header As Telerik.Reporting.TextBox
    Friend WithEvents H2Header As Telerik.Reporting.TextBox
    Friend WithEvents H1Header As Telerik.Reporting.TextBox
    Friend WithEvents SatHeader As Telerik.Reporting.TextBox
    Friend WithEvents FridayHeader As Telerik.Reporting.TextBox
    Friend WithEvents ThuHeader As Telerik.Reporting.TextBox
    Friend WithEvents WedHeader As Telerik.Reporting.TextBox
    Friend WithEvents TueHeader As Telerik.Reporting.TextBox
    Friend WithEvents SunHeader As Telerik.Reporting.TextBox
    Friend WithEvents MonHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    Friend WithEvents GroupHeaderSection As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents OperationMode As Telerik.Reporting.TextBox
    Friend WithEvents SubReportScheduleFPI As Telerik.Reporting.SubReport

    Private Sub InitializeComponent()
        Dim FormattingRule1 As FormattingRule = New FormattingRule()
        Dim FormattingRule2 As FormattingRule = New FormattingRule()
        Dim FormattingRule3 As FormattingRule = New FormattingRule()
        Dim FormattingRule4 As FormattingRule = New FormattingRule()
        Dim FormattingRule5 As FormattingRule = New FormattingRule()
        Dim FormattingRule6 As FormattingRule = New FormattingRule()
        Dim FormattingRule7 As FormattingRule = New FormattingRule()
        Dim FormattingRule8 As FormattingRule = New FormattingRule()
        Dim FormattingRule9 As FormattingRule = New FormattingRule()
        Dim FormattingRule10 As FormattingRule = New FormattingRule()
        Dim FormattingRule11 As FormattingRule = New FormattingRule()
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As StyleRule = New StyleRule()
        Dim StyleRule2 As StyleRule = New StyleRule()
        Dim StyleRule3 As StyleRule = New StyleRule()
        Dim StyleRule4 As StyleRule = New StyleRule()
        Me.GroupFooterSection = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeaderSection = New Telerik.Reporting.GroupHeaderSection()
        Me.ScheduleName = New Telerik.Reporting.TextBox()
        Me.MonHeader = New Telerik.Reporting.TextBox()
        Me.SunHeader = New Telerik.Reporting.TextBox()
        Me.TueHeader = New Telerik.Reporting.TextBox()
        Me.WedHeader = New Telerik.Reporting.TextBox()
        Me.ThuHeader = New Telerik.Reporting.TextBox()
        Me.FridayHeader = New Telerik.Reporting.TextBox()
        Me.SatHeader = New Telerik.Reporting.TextBox()
        Me.H1Header = New Telerik.Reporting.TextBox()
        Me.H2Header = New Telerik.Reporting.TextBox()
        Me.H3Header = New Telerik.Reporting.TextBox()
        Me.OperationMode = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.StartTimeHeader = New Telerik.Reporting.TextBox()
        Me.EndTimeHeader = New Telerik.Reporting.TextBox()
        Me.H2End = New Telerik.Reporting.TextBox()
        Me.H2Start = New Telerik.Reporting.TextBox()
        Me.H1End = New Telerik.Reporting.TextBox()
        Me.H1Start = New Telerik.Reporting.TextBox()
        Me.SunEnd = New Telerik.Reporting.TextBox()
        Me.SunStart = New Telerik.Reporting.TextBox()
        Me.H3End = New Telerik.Reporting.TextBox()
        Me.H3Start = New Telerik.Reporting.TextBox()
        Me.SatEnd = New Telerik.Reporting.TextBox()
        Me.SatStart = New Telerik.Reporting.TextBox()
        Me.FridayEnd = New Telerik.Reporting.TextBox()
        Me.FridayStart = New Telerik.Reporting.TextBox()
        Me.ThuEnd = New Telerik.Reporting.TextBox()
        Me.ThuStart = New Telerik.Reporting.TextBox()
        Me.WedEnd = New Telerik.Reporting.TextBox()
        Me.WedStart = New Telerik.Reporting.TextBox()
        Me.TueEnd = New Telerik.Reporting.TextBox()
        Me.TueStart = New Telerik.Reporting.TextBox()
        Me.MonEnd = New Telerik.Reporting.TextBox()
        Me.MonStart = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.SubReportScheduleFPI = New Telerik.Reporting.SubReport()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooterSection
        '
        Me.GroupFooterSection.Height = Unit.Cm(0R)
        Me.GroupFooterSection.Name = "GroupFooterSection"
        Me.GroupFooterSection.Style.Visible = False
        '
        'GroupHeaderSection
        '
        Me.GroupHeaderSection.Height = Unit.Cm(2.1R)
        Me.GroupHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleName, Me.MonHeader, Me.SunHeader, Me.TueHeader, Me.WedHeader, Me.ThuHeader, Me.FridayHeader, Me.SatHeader, Me.H1Header, Me.H2Header, Me.H3Header, Me.OperationMode, Me.SubReportScheduleFPI})
        Me.GroupHeaderSection.Name = "GroupHeaderSection"
        Me.GroupHeaderSection.Style.BorderColor.Default = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GroupHeaderSection.Style.BorderStyle.Bottom = BorderType.Solid
        Me.GroupHeaderSection.Style.BorderWidth.Bottom = Unit.Point(1.0R)
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        Me.ScheduleName.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule1, FormattingRule2})
        Me.ScheduleName.Location = New PointU(Unit.Cm(0R), Unit.Cm(0.2R))
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New SizeU(Unit.Cm(19.0R), Unit.Cm(0.6R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(136, 183, 224)
        Me.ScheduleName.Style.Font.Bold = True
        Me.ScheduleName.Style.Font.Size = Unit.Point(14.0R)
        Me.ScheduleName.Style.VerticalAlign = VerticalAlign.Top
        Me.ScheduleName.StyleName = ""
        Me.ScheduleName.Value = "= Fields.TimeZoneName"
        '
        'MonHeader
        '
        Me.MonHeader.CanGrow = True
        Me.MonHeader.Location = New PointU(Unit.Cm(3.5R), Unit.Cm(1.55R))
        Me.MonHeader.Name = "MonHeader"
        Me.MonHeader.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.MonHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.MonHeader.Style.TextAlign = HorizontalAlign.Right
        Me.MonHeader.StyleName = "Caption"
        Me.MonHeader.Value = "= My.Localize(""MondayAbbr"")"
        '
        'SunHeader
        '
        Me.SunHeader.CanGrow = True
        Me.SunHeader.Location = New PointU(Unit.Cm(12.5R), Unit.Cm(1.55R))
        Me.SunHeader.Name = "SunHeader"
        Me.SunHeader.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.SunHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.SunHeader.Style.TextAlign = HorizontalAlign.Right
        Me.SunHeader.StyleName = "Caption"
        Me.SunHeader.Value = "= My.Localize(""SundayAbbr"")"
        '
        'TueHeader
        '
        Me.TueHeader.CanGrow = True
        Me.TueHeader.Location = New PointU(Unit.Cm(5.0R), Unit.Cm(1.55R))
        Me.TueHeader.Name = "TueHeader"
        Me.TueHeader.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.TueHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.TueHeader.Style.TextAlign = HorizontalAlign.Right
        Me.TueHeader.StyleName = "Caption"
        Me.TueHeader.Value = "= My.Localize(""TuesdayAbbr"")"
        '
        'WedHeader
        '
        Me.WedHeader.CanGrow = True
        Me.WedHeader.Location = New PointU(Unit.Cm(6.5R), Unit.Cm(1.55R))
        Me.WedHeader.Name = "WedHeader"
        Me.WedHeader.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.WedHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.WedHeader.Style.TextAlign = HorizontalAlign.Right
        Me.WedHeader.StyleName = "Caption"
        Me.WedHeader.Value = "= My.Localize(""WednesdayAbbr"")"
        '
        'ThuHeader
        '
        Me.ThuHeader.CanGrow = True
        Me.ThuHeader.Location = New PointU(Unit.Cm(8.0R), Unit.Cm(1.55R))
        Me.ThuHeader.Name = "ThuHeader"
        Me.ThuHeader.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.ThuHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ThuHeader.Style.TextAlign = HorizontalAlign.Right
        Me.ThuHeader.StyleName = "Caption"
        Me.ThuHeader.Value = "= My.Localize(""ThursdayAbbr"")"
        '
        'FridayHeader
        '
        Me.FridayHeader.CanGrow = True
        Me.FridayHeader.Location = New PointU(Unit.Cm(9.5R), Unit.Cm(1.55R))
        Me.FridayHeader.Name = "FridayHeader"
        Me.FridayHeader.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.FridayHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.FridayHeader.Style.TextAlign = HorizontalAlign.Right
        Me.FridayHeader.StyleName = "Caption"
        Me.FridayHeader.Value = "= My.Localize(""FridayAbbr"")"
        '
        'SatHeader
        '
        Me.SatHeader.CanGrow = True
        Me.SatHeader.Location = New PointU(Unit.Cm(11.0R), Unit.Cm(1.55R))
        Me.SatHeader.Name = "SatHeader"
        Me.SatHeader.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.SatHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.SatHeader.Style.TextAlign = HorizontalAlign.Right
        Me.SatHeader.StyleName = "Caption"
        Me.SatHeader.Value = "= My.Localize(""SaturdayAbbr"")"
        '
        'H1Header
        '
        Me.H1Header.CanGrow = True
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule3.Style.Visible = False
        Me.H1Header.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule3})
        Me.H1Header.Location = New PointU(Unit.Cm(14.0R), Unit.Cm(1.55R))
        Me.H1Header.Name = "H1Header"
        Me.H1Header.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H1Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H1Header.Style.TextAlign = HorizontalAlign.Right
        Me.H1Header.Style.Visible = True
        Me.H1Header.StyleName = "Caption"
        Me.H1Header.Value = "H1"
        '
        'H2Header
        '
        Me.H2Header.CanGrow = True
        FormattingRule4.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule4.Style.Visible = False
        Me.H2Header.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule4})
        Me.H2Header.Location = New PointU(Unit.Cm(15.5R), Unit.Cm(1.55R))
        Me.H2Header.Name = "H2Header"
        Me.H2Header.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H2Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H2Header.Style.TextAlign = HorizontalAlign.Right
        Me.H2Header.StyleName = "Caption"
        Me.H2Header.Value = "H2"
        '
        'H3Header
        '
        Me.H3Header.CanGrow = True
        FormattingRule5.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule5.Style.Visible = False
        Me.H3Header.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule5})
        Me.H3Header.Location = New PointU(Unit.Cm(17.0R), Unit.Cm(1.55R))
        Me.H3Header.Name = "H3Header"
        Me.H3Header.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H3Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H3Header.Style.TextAlign = HorizontalAlign.Right
        Me.H3Header.StyleName = "Caption"
        Me.H3Header.Value = "H3"
        '
        'OperationMode
        '
        Me.OperationMode.CanGrow = True
        Me.OperationMode.Location = New PointU(Unit.Cm(0.5R), Unit.Cm(0.8R))
        Me.OperationMode.Name = "OperationMode"
        Me.OperationMode.Size = New SizeU(Unit.Cm(11.5R), Unit.Cm(0.6R))
        Me.OperationMode.StyleName = "Data"
        Me.OperationMode.Value = "= My.ScheduleType(Fields.Type)"
        '
        'Detail
        '
        Me.Detail.Height = Unit.Cm(1.4R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.StartTimeHeader, Me.EndTimeHeader, Me.H2End, Me.H2Start, Me.H1End, Me.H1Start, Me.SunEnd, Me.SunStart, Me.H3End, Me.H3Start, Me.SatEnd, Me.SatStart, Me.FridayEnd, Me.FridayStart, Me.ThuEnd, Me.ThuStart, Me.WedEnd, Me.WedStart, Me.TueEnd, Me.TueStart, Me.MonEnd, Me.MonStart})
        Me.Detail.Name = "Detail"
        '
        'StartTimeHeader
        '
        Me.StartTimeHeader.CanGrow = True
        Me.StartTimeHeader.Location = New PointU(Unit.Cm(0.5R), Unit.Cm(0R))
        Me.StartTimeHeader.Name = "StartTimeHeader"
        Me.StartTimeHeader.Size = New SizeU(Unit.Cm(3.0R), Unit.Cm(0.6R))
        Me.StartTimeHeader.Style.BorderStyle.Bottom = BorderType.Solid
        Me.StartTimeHeader.StyleName = "Caption"
        Me.StartTimeHeader.Value = "= My.Localize(""StartTime"")"
        '
        'EndTimeHeader
        '
        Me.EndTimeHeader.CanGrow = True
        Me.EndTimeHeader.Location = New PointU(Unit.Cm(0.5R), Unit.Cm(0.6R))
        Me.EndTimeHeader.Name = "EndTimeHeader"
        Me.EndTimeHeader.Size = New SizeU(Unit.Cm(3.0R), Unit.Cm(0.6R))
        Me.EndTimeHeader.Style.BorderStyle.Bottom = BorderType.Solid
        Me.EndTimeHeader.Style.BorderStyle.Default = BorderType.Solid
        Me.EndTimeHeader.StyleName = "Caption"
        Me.EndTimeHeader.Value = "= My.Localize(""EndTimeShort"")"
        '
        'H2End
        '
        Me.H2End.CanGrow = True
        FormattingRule6.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule6.Style.Visible = False
        Me.H2End.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule6})
        Me.H2End.Location = New PointU(Unit.Cm(15.5R), Unit.Cm(0.6R))
        Me.H2End.Name = "H2End"
        Me.H2End.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H2End.Style.TextAlign = HorizontalAlign.Right
        Me.H2End.StyleName = "Data"
        Me.H2End.Value = "= My.FormatTime(Fields.Holiday2Stop.Hour, Fields.Holiday2Stop.Minute)"
        '
        'H2Start
        '
        Me.H2Start.CanGrow = True
        FormattingRule7.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule7.Style.Visible = False
        Me.H2Start.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule7})
        Me.H2Start.Location = New PointU(Unit.Cm(15.5R), Unit.Cm(0R))
        Me.H2Start.Name = "H2Start"
        Me.H2Start.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H2Start.Style.TextAlign = HorizontalAlign.Right
        Me.H2Start.StyleName = "Data"
        Me.H2Start.Value = "= My.FormatTime(Fields.Holiday2Start.Hour, Fields.Holiday2Start.Minute)"
        '
        'H1End
        '
        Me.H1End.CanGrow = True
        FormattingRule8.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule8.Style.Visible = False
        Me.H1End.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule8})
        Me.H1End.Location = New PointU(Unit.Cm(14.0R), Unit.Cm(0.6R))
        Me.H1End.Name = "H1End"
        Me.H1End.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H1End.Style.TextAlign = HorizontalAlign.Right
        Me.H1End.StyleName = "Data"
        Me.H1End.Value = "= My.FormatTime(Fields.Holiday1Stop.Hour, Fields.Holiday1Stop.Minute)"
        '
        'H1Start
        '
        Me.H1Start.CanGrow = True
        FormattingRule9.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule9.Style.Visible = False
        Me.H1Start.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule9})
        Me.H1Start.Location = New PointU(Unit.Cm(14.0R), Unit.Cm(0R))
        Me.H1Start.Name = "H1Start"
        Me.H1Start.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H1Start.Style.TextAlign = HorizontalAlign.Right
        Me.H1Start.StyleName = "Data"
        Me.H1Start.Value = "=My.FormatTime(Fields.Holiday1Start.Hour, Fields.Holiday1Start.Minute)"
        '
        'SunEnd
        '
        Me.SunEnd.CanGrow = True
        Me.SunEnd.Location = New PointU(Unit.Cm(12.5R), Unit.Cm(0.6R))
        Me.SunEnd.Name = "SunEnd"
        Me.SunEnd.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.SunEnd.Style.TextAlign = HorizontalAlign.Right
        Me.SunEnd.StyleName = "Data"
        Me.SunEnd.Value = "= My.FormatTime(Fields.SundayStop.Hour, Fields.SundayStop.Minute)"
        '
        'SunStart
        '
        Me.SunStart.CanGrow = True
        Me.SunStart.Location = New PointU(Unit.Cm(12.5R), Unit.Cm(0R))
        Me.SunStart.Name = "SunStart"
        Me.SunStart.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.SunStart.Style.TextAlign = HorizontalAlign.Right
        Me.SunStart.StyleName = "Data"
        Me.SunStart.Value = "= My.FormatTime(Fields.SundayStart.Hour, Fields.SundayStart.Minute)"
        '
        'H3End
        '
        Me.H3End.CanGrow = True
        FormattingRule10.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule10.Style.Visible = False
        Me.H3End.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule10})
        Me.H3End.Location = New PointU(Unit.Cm(17.0R), Unit.Cm(0.6R))
        Me.H3End.Name = "H3End"
        Me.H3End.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H3End.Style.TextAlign = HorizontalAlign.Right
        Me.H3End.StyleName = "Data"
        Me.H3End.Value = "= My.FormatTime(Fields.Holiday3Stop.Hour, Fields.Holiday3Stop.Minute)"
        '
        'H3Start
        '
        Me.H3Start.CanGrow = True
        FormattingRule11.Filters.Add(New Telerik.Reporting.Filter("=Fields.Type", Telerik.Reporting.FilterOperator.NotEqual, "0"))
        FormattingRule11.Style.Visible = False
        Me.H3Start.ConditionalFormatting.AddRange(New FormattingRule() {FormattingRule11})
        Me.H3Start.Location = New PointU(Unit.Cm(17.0R), Unit.Cm(0R))
        Me.H3Start.Name = "H3Start"
        Me.H3Start.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.H3Start.Style.TextAlign = HorizontalAlign.Right
        Me.H3Start.StyleName = "Data"
        Me.H3Start.Value = "= My.FormatTime(Fields.Holiday3Start.Hour, Fields.Holiday3Start.Minute)"
        '
        'SatEnd
        '
        Me.SatEnd.CanGrow = True
        Me.SatEnd.Location = New PointU(Unit.Cm(11.0R), Unit.Cm(0.6R))
        Me.SatEnd.Name = "SatEnd"
        Me.SatEnd.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.SatEnd.Style.TextAlign = HorizontalAlign.Right
        Me.SatEnd.StyleName = "Data"
        Me.SatEnd.Value = "= My.FormatTime(Fields.SaturdayStop.Hour, Fields.SaturdayStop.Minute)"
        '
        'SatStart
        '
        Me.SatStart.CanGrow = True
        Me.SatStart.Location = New PointU(Unit.Cm(11.0R), Unit.Cm(0R))
        Me.SatStart.Name = "SatStart"
        Me.SatStart.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.SatStart.Style.TextAlign = HorizontalAlign.Right
        Me.SatStart.StyleName = "Data"
        Me.SatStart.Value = "= My.FormatTime(Fields.SaturdayStart.Hour, Fields.SaturdayStart.Minute)"
        '
        'FridayEnd
        '
        Me.FridayEnd.CanGrow = True
        Me.FridayEnd.Location = New PointU(Unit.Cm(9.5R), Unit.Cm(0.6R))
        Me.FridayEnd.Name = "FridayEnd"
        Me.FridayEnd.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.FridayEnd.Style.TextAlign = HorizontalAlign.Right
        Me.FridayEnd.StyleName = "Data"
        Me.FridayEnd.Value = "= My.FormatTime(Fields.FridayStop.Hour, Fields.FridayStop.Minute)"
        '
        'FridayStart
        '
        Me.FridayStart.CanGrow = True
        Me.FridayStart.Location = New PointU(Unit.Cm(9.5R), Unit.Cm(0R))
        Me.FridayStart.Name = "FridayStart"
        Me.FridayStart.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.FridayStart.Style.TextAlign = HorizontalAlign.Right
        Me.FridayStart.StyleName = "Data"
        Me.FridayStart.Value = "= My.FormatTime(Fields.FridayStart.Hour, Fields.FridayStart.Minute)"
        '
        'ThuEnd
        '
        Me.ThuEnd.CanGrow = True
        Me.ThuEnd.Location = New PointU(Unit.Cm(8.0R), Unit.Cm(0.6R))
        Me.ThuEnd.Name = "ThuEnd"
        Me.ThuEnd.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.ThuEnd.Style.TextAlign = HorizontalAlign.Right
        Me.ThuEnd.StyleName = "Data"
        Me.ThuEnd.Value = "= My.FormatTime(Fields.ThursdayStop.Hour, Fields.ThursdayStop.Minute)"
        '
        'ThuStart
        '
        Me.ThuStart.CanGrow = True
        Me.ThuStart.Location = New PointU(Unit.Cm(8.0R), Unit.Cm(0R))
        Me.ThuStart.Name = "ThuStart"
        Me.ThuStart.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.ThuStart.Style.TextAlign = HorizontalAlign.Right
        Me.ThuStart.StyleName = "Data"
        Me.ThuStart.Value = "= My.FormatTime(Fields.ThursdayStart.Hour, Fields.ThursdayStart.Minute)"
        '
        'WedEnd
        '
        Me.WedEnd.CanGrow = True
        Me.WedEnd.Location = New PointU(Unit.Cm(6.5R), Unit.Cm(0.6R))
        Me.WedEnd.Name = "WedEnd"
        Me.WedEnd.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.WedEnd.Style.TextAlign = HorizontalAlign.Right
        Me.WedEnd.StyleName = "Data"
        Me.WedEnd.Value = "= My.FormatTime(Fields.WednesdayStop.Hour, Fields.WednesdayStop.Minute)"
        '
        'WedStart
        '
        Me.WedStart.CanGrow = True
        Me.WedStart.Location = New PointU(Unit.Cm(6.5R), Unit.Cm(0R))
        Me.WedStart.Name = "WedStart"
        Me.WedStart.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.WedStart.Style.TextAlign = HorizontalAlign.Right
        Me.WedStart.StyleName = "Data"
        Me.WedStart.Value = "= My.FormatTime(Fields.WednesdayStart.Hour, Fields.WednesdayStart.Minute)"
        '
        'TueEnd
        '
        Me.TueEnd.CanGrow = True
        Me.TueEnd.Location = New PointU(Unit.Cm(5.0R), Unit.Cm(0.6R))
        Me.TueEnd.Name = "TueEnd"
        Me.TueEnd.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.TueEnd.Style.TextAlign = HorizontalAlign.Right
        Me.TueEnd.StyleName = "Data"
        Me.TueEnd.Value = "= My.FormatTime(Fields.TuesdayStop.Hour,Fields.TuesdayStop.Minute)"
        '
        'TueStart
        '
        Me.TueStart.CanGrow = True
        Me.TueStart.Location = New PointU(Unit.Cm(5.0R), Unit.Cm(0R))
        Me.TueStart.Name = "TueStart"
        Me.TueStart.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.TueStart.Style.TextAlign = HorizontalAlign.Right
        Me.TueStart.StyleName = "Data"
        Me.TueStart.Value = "= My.FormatTime(Fields.TuesdayStart.Hour, Fields.TuesdayStart.Minute)"
        '
        'MonEnd
        '
        Me.MonEnd.CanGrow = True
        Me.MonEnd.Location = New PointU(Unit.Cm(3.5R), Unit.Cm(0.6R))
        Me.MonEnd.Name = "MonEnd"
        Me.MonEnd.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.MonEnd.Style.TextAlign = HorizontalAlign.Right
        Me.MonEnd.StyleName = "Data"
        Me.MonEnd.Value = "= My.FormatTime(Fields.MondayStop.Hour,Fields.MondayStop.Minute)"
        '
        'MonStart
        '
        Me.MonStart.CanGrow = True
        Me.MonStart.Location = New PointU(Unit.Cm(3.5R), Unit.Cm(0R))
        Me.MonStart.Name = "MonStart"
        Me.MonStart.Size = New SizeU(Unit.Cm(1.5R), Unit.Cm(0.6R))
        Me.MonStart.Style.TextAlign = HorizontalAlign.Right
        Me.MonStart.StyleName = "Data"
        Me.MonStart.Value = "= My.FormatTime(Fields.MondayStart.Hour,Fields.MondayStart.Minute)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Unit.Cm(1.5R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine2, Me.ReportTitle, Me.TitleLine1})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New PointU(Unit.Cm(0R), Unit.Cm(1.36R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New SizeU(Unit.Cm(19.0R), Unit.Cm(0.13R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New PointU(Unit.Cm(0R), Unit.Cm(0.6R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New SizeU(Unit.Cm(19.0R), Unit.Cm(0.6R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Schedules"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New PointU(Unit.Cm(0R), Unit.Cm(1.2R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New SizeU(Unit.Cm(19.0R), Unit.Cm(0.13R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'SubReportScheduleFPI
        '
        Me.SubReportScheduleFPI.Location = New PointU(Unit.Cm(1.0R), Unit.Cm(1.4R))
        Me.SubReportScheduleFPI.Name = "SubReportScheduleFPI"
        Me.SubReportScheduleFPI.Size = New SizeU(Unit.Cm(18.0R), Unit.Cm(0.1R))
        '
        'SiteSchedules
        '
        Group1.GroupFooter = Me.GroupFooterSection
        Group1.GroupHeader = Me.GroupHeaderSection
        Group1.Groupings.Add(New Telerik.Reporting.Grouping("= CStr(Fields.TimeZoneID)"))
        Group1.Name = "nameGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeaderSection, Me.GroupFooterSection, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteSchedules"
        Me.PageSettings.Margins = New MarginsU(Unit.Cm(0R), Unit.Cm(0R), Unit.Cm(0R), Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New ISelector() {New StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Navy
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Unit.Point(14.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
        StyleRule1.Style.VerticalAlign = VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New ISelector() {New StyleSelector("Caption")})
        StyleRule2.Style.BorderColor.Default = System.Drawing.Color.Navy
        StyleRule2.Style.BorderStyle.Bottom = BorderType.Double
        StyleRule2.Style.Color = System.Drawing.Color.Black
        StyleRule2.Style.Font.Bold = True
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New ISelector() {New StyleSelector("Data")})
        StyleRule3.Style.Font.Name = "Arial"
        StyleRule3.Style.Font.Size = Unit.Point(10.0R)
        StyleRule3.Style.VerticalAlign = VerticalAlign.Middle
        StyleRule4.Selectors.AddRange(New ISelector() {New StyleSelector("PageInfo")})
        StyleRule4.Style.Font.Name = "Arial"
        StyleRule4.Style.Font.Size = Unit.Point(11.0R)
        StyleRule4.Style.VerticalAlign = VerticalAlign.Middle
        Me.StyleSheet.AddRange(New StyleRule() {StyleRule1, StyleRule2, StyleRule3, StyleRule4})
        Me.UnitOfMeasure = UnitType.Cm
        Me.Width = Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
