Partial Class HolidaySummarySchedules
    Inherits Telerik.Reporting.Report
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents StatusTimes As Telerik.Reporting.TextBox


    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim reportParameter2 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim reportParameter3 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.StatusTimes = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.StatusTimes})
        Me.Detail.Name = "Detail"
        '
        'StatusTimes
        '
        Me.StatusTimes.CanGrow = True
        Me.StatusTimes.CanShrink = False
        Dim filter1 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        filter1.Expression = "=Fields.Status"
        filter1.Operator = Telerik.Reporting.FilterOperator.Equal
        filter1.Values.Add("=2")
        formattingRule1.Filters.Add(filter1)
        formattingRule1.Style.Color = System.Drawing.Color.Green
        Me.StatusTimes.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1})
        Me.StatusTimes.Format = ""
        Me.StatusTimes.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.StatusTimes.Name = "StatusTimes"
        Me.StatusTimes.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.StatusTimes.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.StatusTimes.Style.Color = System.Drawing.Color.Red
        Me.StatusTimes.Style.Font.Name = "Arial"
        Me.StatusTimes.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.StatusTimes.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StatusTimes.Style.Visible = True
        Me.StatusTimes.StyleName = "Data"
        Me.StatusTimes.Value = "= Fields.StatusTimes"
        '
        'HolidaySummarySchedules
        '
        Dim filter2 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        filter2.Expression = "=CStr(Fields.HolidayID)"
        filter2.Operator = Telerik.Reporting.FilterOperator.Equal
        filter2.Values.Add("=Parameters.HolidayID.Value")
        Me.Filters.Add(filter2)
        Dim filter3 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        filter3.Expression = "=CStr(Fields.TimeZoneID)"
        filter3.Operator = Telerik.Reporting.FilterOperator.Equal
        filter3.Values.Add("=Parameters.TimeZoneID.Value")
        Me.Filters.Add(filter3)
        Dim filter4 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        filter4.Expression = "=CStr(Fields.DoorID)"
        filter4.Operator = Telerik.Reporting.FilterOperator.Equal
        filter4.Values.Add("=Parameters.DoorID.Value")
        Me.Filters.Add(filter4)
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail})
        Me.Name = "HolidaySummarySchedules"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Mm(0R), Telerik.Reporting.Drawing.Unit.Mm(0R), Telerik.Reporting.Drawing.Unit.Mm(0R), Telerik.Reporting.Drawing.Unit.Mm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.AllowNull = True
        reportParameter1.Name = "HolidayID"
        reportParameter2.AllowNull = True
        reportParameter2.Name = "TimeZoneID"
        reportParameter3.AllowNull = True
        reportParameter3.Name = "DoorID"
        Me.ReportParameters.Add(reportParameter1)
        Me.ReportParameters.Add(reportParameter2)
        Me.ReportParameters.Add(reportParameter3)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(4R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class

Partial Class HolidaySummaryDetails
    Inherits Telerik.Reporting.Report
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Schedule As Telerik.Reporting.TextBox
    Friend WithEvents Door As Telerik.Reporting.TextBox
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ScheduleHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleStatusHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACU As Telerik.Reporting.TextBox
    Friend WithEvents SubReportSchedules As Telerik.Reporting.SubReport


    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ScheduleHeader = New Telerik.Reporting.TextBox()
        Me.DoorHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleStatusHeader = New Telerik.Reporting.TextBox()
        Me.ACUHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Schedule = New Telerik.Reporting.TextBox()
        Me.Door = New Telerik.Reporting.TextBox()
        Me.ACU = New Telerik.Reporting.TextBox()
        Me.SubReportSchedules = New Telerik.Reporting.SubReport()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.64999997615814209R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleHeader, Me.DoorHeader, Me.ScheduleStatusHeader, Me.ACUHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        '
        'ScheduleHeader
        '
        Me.ScheduleHeader.CanGrow = True
        Me.ScheduleHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleHeader.Name = "ScheduleHeader"
        Me.ScheduleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ScheduleHeader.StyleName = "Caption"
        Me.ScheduleHeader.Value = "= My.Localize(""Schedule"")"
        '
        'DoorHeader
        '
        Me.DoorHeader.CanGrow = True
        Me.DoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DoorHeader.Name = "DoorHeader"
        Me.DoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorHeader.StyleName = "Caption"
        Me.DoorHeader.Value = "= My.Localize(""Door"")"
        '
        'ScheduleStatusHeader
        '
        Me.ScheduleStatusHeader.CanGrow = True
        Me.ScheduleStatusHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleStatusHeader.Name = "ScheduleStatusHeader"
        Me.ScheduleStatusHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ScheduleStatusHeader.StyleName = "Caption"
        Me.ScheduleStatusHeader.Value = "= My.Localize(""Status"")"
        '
        'ACUHeader
        '
        Me.ACUHeader.CanGrow = True
        Me.ACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUHeader.Name = "ACUHeader"
        Me.ACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUHeader.StyleName = "Caption"
        Me.ACUHeader.Value = "= My.Localize(""ACU"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Schedule, Me.Door, Me.ACU, Me.SubReportSchedules})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'Schedule
        '
        Me.Schedule.CanGrow = True
        Dim filter1 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        filter1.Expression = "=CStr(Fields.TimeZoneID)"
        filter1.Operator = Telerik.Reporting.FilterOperator.Equal
        filter1.Values.Add("=""846e966e-0000-0000-0000-0000846e966e""")
        formattingRule1.Filters.Add(filter1)
        formattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Dim filter2 As Telerik.Reporting.Filter = New Telerik.Reporting.Filter()
        filter2.Expression = "=CStr(Fields.TimeZoneID)"
        filter2.Operator = Telerik.Reporting.FilterOperator.Equal
        filter2.Values.Add("=""846e966e-2400-2400-2400-2400846e966e""")
        formattingRule2.Filters.Add(filter2)
        formattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.Schedule.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1, formattingRule2})
        Me.Schedule.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Schedule.Name = "Schedule"
        Me.Schedule.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Schedule.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Schedule.StyleName = "Data"
        Me.Schedule.Value = "=My.NotAssigned(Fields.TimeZoneName)"
        '
        'Door
        '
        Me.Door.CanGrow = True
        Me.Door.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Door.Name = "Door"
        Me.Door.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Door.StyleName = "Data"
        Me.Door.Value = "=Fields.DoorName"
        '
        'ACU
        '
        Me.ACU.CanGrow = True
        Me.ACU.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACU.Name = "ACU"
        Me.ACU.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACU.StyleName = "Data"
        Me.ACU.Value = "= Fields.PanelName"
        '
        'SubReportSchedules
        '
        Me.SubReportSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.SubReportSchedules.Name = "SubReportSchedules"
        InstanceReportSource1.ReportDocument = Nothing
        Me.SubReportSchedules.ReportSource = InstanceReportSource1
        Me.SubReportSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SubReportSchedules.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'labelsGroup
        '
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "HolidaySummaryDetails"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "HolidayID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
