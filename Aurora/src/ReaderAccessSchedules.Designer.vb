Partial Class ReaderAccessSchedules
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
    Friend WithEvents GroupHeaderSection As Telerik.Reporting.GroupHeaderSection
    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub InitializeComponent()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooterSection = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeaderSection = New Telerik.Reporting.GroupHeaderSection()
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
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooterSection
        '
        Me.GroupFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooterSection.Name = "GroupFooterSection"
        Me.GroupFooterSection.Style.Visible = False
        '
        'GroupHeaderSection
        '
        Me.GroupHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000008344650269R)
        Me.GroupHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.MonHeader, Me.SunHeader, Me.TueHeader, Me.WedHeader, Me.ThuHeader, Me.FridayHeader, Me.SatHeader, Me.H1Header, Me.H2Header, Me.H3Header})
        Me.GroupHeaderSection.Name = "GroupHeaderSection"
        Me.GroupHeaderSection.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeaderSection.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeaderSection.Style.BorderWidth.Bottom = Telerik.Reporting.Drawing.Unit.Point(1.0R)
        '
        'MonHeader
        '
        Me.MonHeader.CanGrow = True
        Me.MonHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.MonHeader.Name = "MonHeader"
        Me.MonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.MonHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.MonHeader.StyleName = "Caption"
        Me.MonHeader.Value = "= My.Localize(""MondayAbbr"")"
        '
        'SunHeader
        '
        Me.SunHeader.CanGrow = True
        Me.SunHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.199999809265137R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SunHeader.Name = "SunHeader"
        Me.SunHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.SunHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SunHeader.StyleName = "Caption"
        Me.SunHeader.Value = "= My.Localize(""SundayAbbr"")"
        '
        'TueHeader
        '
        Me.TueHeader.CanGrow = True
        Me.TueHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.199999809265137R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TueHeader.Name = "TueHeader"
        Me.TueHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.TueHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TueHeader.StyleName = "Caption"
        Me.TueHeader.Value = "= My.Localize(""TuesdayAbbr"")"
        '
        'WedHeader
        '
        Me.WedHeader.CanGrow = True
        Me.WedHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.4000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.WedHeader.Name = "WedHeader"
        Me.WedHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.WedHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.WedHeader.StyleName = "Caption"
        Me.WedHeader.Value = "= My.Localize(""WednesdayAbbr"")"
        '
        'ThuHeader
        '
        Me.ThuHeader.CanGrow = True
        Me.ThuHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ThuHeader.Name = "ThuHeader"
        Me.ThuHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ThuHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ThuHeader.StyleName = "Caption"
        Me.ThuHeader.Value = "= My.Localize(""ThursdayAbbr"")"
        '
        'FridayHeader
        '
        Me.FridayHeader.CanGrow = True
        Me.FridayHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.8000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FridayHeader.Name = "FridayHeader"
        Me.FridayHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.FridayHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FridayHeader.StyleName = "Caption"
        Me.FridayHeader.Value = "= My.Localize(""FridayAbbr"")"
        '
        'SatHeader
        '
        Me.SatHeader.CanGrow = True
        Me.SatHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SatHeader.Name = "SatHeader"
        Me.SatHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.SatHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SatHeader.StyleName = "Caption"
        Me.SatHeader.Value = "= My.Localize(""SaturdayAbbr"")"
        '
        'H1Header
        '
        Me.H1Header.CanGrow = True
        Me.H1Header.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.399999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H1Header.Name = "H1Header"
        Me.H1Header.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H1Header.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H1Header.StyleName = "Caption"
        Me.H1Header.Value = "H1"
        '
        'H2Header
        '
        Me.H2Header.CanGrow = True
        Me.H2Header.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.599999427795410R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H2Header.Name = "H2Header"
        Me.H2Header.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H2Header.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H2Header.StyleName = "Caption"
        Me.H2Header.Value = "H2"
        '
        'H3Header
        '
        Me.H3Header.CanGrow = True
        Me.H3Header.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H3Header.Name = "H3Header"
        Me.H3Header.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3Header.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.H3Header.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H3Header.StyleName = "Caption"
        Me.H3Header.Value = "H3"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(1.3999999761581421R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.StartTimeHeader, Me.EndTimeHeader, Me.H2End, Me.H2Start, Me.H1End, Me.H1Start, Me.SunEnd, Me.SunStart, Me.H3End, Me.H3Start, Me.SatEnd, Me.SatStart, Me.FridayEnd, Me.FridayStart, Me.ThuEnd, Me.ThuStart, Me.WedEnd, Me.WedStart, Me.TueEnd, Me.TueStart, Me.MonEnd, Me.MonStart})
        Me.Detail.Name = "Detail"
        '
        'StartTimeHeader
        '
        Me.StartTimeHeader.CanGrow = True
        Me.StartTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.StartTimeHeader.Name = "StartTimeHeader"
        Me.StartTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.StartTimeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.StartTimeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.StartTimeHeader.StyleName = "Caption"
        Me.StartTimeHeader.Value = "= My.Localize(""StartTime"")"
        '
        'EndTimeHeader
        '
        Me.EndTimeHeader.CanGrow = True
        Me.EndTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.EndTimeHeader.Name = "EndTimeHeader"
        Me.EndTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.EndTimeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EndTimeHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EndTimeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.EndTimeHeader.StyleName = "Caption"
        Me.EndTimeHeader.Value = "= My.Localize(""EndTimeShort"")"
        '
        'H2End
        '
        Me.H2End.CanGrow = True
        Me.H2End.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.600004196166992R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2End.Name = "H2End"
        Me.H2End.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2End.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H2End.StyleName = "Data"
        Me.H2End.Value = "= My.FormatTime(Fields.Holiday2Stop.Hour, Fields.Holiday2Stop.Minute)"
        '
        'H2Start
        '
        Me.H2Start.CanGrow = True
        Me.H2Start.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.600004196166992R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H2Start.Name = "H2Start"
        Me.H2Start.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H2Start.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H2Start.StyleName = "Data"
        Me.H2Start.Value = "= My.FormatTime(Fields.Holiday2Start.Hour, Fields.Holiday2Start.Minute)"
        '
        'H1End
        '
        Me.H1End.CanGrow = True
        Me.H1End.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.400002479553223R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1End.Name = "H1End"
        Me.H1End.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1End.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H1End.StyleName = "Data"
        Me.H1End.Value = "= My.FormatTime(Fields.Holiday1Stop.Hour, Fields.Holiday1Stop.Minute)"
        '
        'H1Start
        '
        Me.H1Start.CanGrow = True
        Me.H1Start.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.400002479553223R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H1Start.Name = "H1Start"
        Me.H1Start.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H1Start.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H1Start.StyleName = "Data"
        Me.H1Start.Value = "= My.FormatTime(Fields.Holiday1Start.Hour, Fields.Holiday1Start.Minute)"
        '
        'SunEnd
        '
        Me.SunEnd.CanGrow = True
        Me.SunEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.200001716613770R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunEnd.Name = "SunEnd"
        Me.SunEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SunEnd.StyleName = "Data"
        Me.SunEnd.Value = "= My.FormatTime(Fields.SundayStop.Hour, Fields.SundayStop.Minute)"
        '
        'SunStart
        '
        Me.SunStart.CanGrow = True
        Me.SunStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.200001716613770R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SunStart.Name = "SunStart"
        Me.SunStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SunStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SunStart.StyleName = "Data"
        Me.SunStart.Value = "= My.FormatTime(Fields.SundayStart.Hour, Fields.SundayStart.Minute)"
        '
        'H3End
        '
        Me.H3End.CanGrow = True
        Me.H3End.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.800001144409180R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3End.Name = "H3End"
        Me.H3End.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3End.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H3End.StyleName = "Data"
        Me.H3End.Value = "= My.FormatTime(Fields.Holiday3Stop.Hour, Fields.Holiday3Stop.Minute)"
        '
        'H3Start
        '
        Me.H3Start.CanGrow = True
        Me.H3Start.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.800001144409180R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.H3Start.Name = "H3Start"
        Me.H3Start.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.H3Start.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.H3Start.StyleName = "Data"
        Me.H3Start.Value = "= My.FormatTime(Fields.Holiday3Start.Hour, Fields.Holiday3Start.Minute)"
        '
        'SatEnd
        '
        Me.SatEnd.CanGrow = True
        Me.SatEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.0000019073486328R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatEnd.Name = "SatEnd"
        Me.SatEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SatEnd.StyleName = "Data"
        Me.SatEnd.Value = "= My.FormatTime(Fields.SaturdayStop.Hour, Fields.SaturdayStop.Minute)"
        '
        'SatStart
        '
        Me.SatStart.CanGrow = True
        Me.SatStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.0000019073486328R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SatStart.Name = "SatStart"
        Me.SatStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SatStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SatStart.StyleName = "Data"
        Me.SatStart.Value = "= My.FormatTime(Fields.SaturdayStart.Hour, Fields.SaturdayStart.Minute)"
        '
        'FridayEnd
        '
        Me.FridayEnd.CanGrow = True
        Me.FridayEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.8000030517578125R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayEnd.Name = "FridayEnd"
        Me.FridayEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FridayEnd.StyleName = "Data"
        Me.FridayEnd.Value = "= My.FormatTime(Fields.FridayStop.Hour, Fields.FridayStop.Minute)"
        '
        'FridayStart
        '
        Me.FridayStart.CanGrow = True
        Me.FridayStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.8000030517578125R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FridayStart.Name = "FridayStart"
        Me.FridayStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FridayStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FridayStart.StyleName = "Data"
        Me.FridayStart.Value = "= My.FormatTime(Fields.FridayStart.Hour, Fields.FridayStart.Minute)"
        '
        'ThuEnd
        '
        Me.ThuEnd.CanGrow = True
        Me.ThuEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuEnd.Name = "ThuEnd"
        Me.ThuEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ThuEnd.StyleName = "Data"
        Me.ThuEnd.Value = "= My.FormatTime(Fields.ThursdayStop.Hour, Fields.ThursdayStop.Minute)"
        '
        'ThuStart
        '
        Me.ThuStart.CanGrow = True
        Me.ThuStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ThuStart.Name = "ThuStart"
        Me.ThuStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ThuStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ThuStart.StyleName = "Data"
        Me.ThuStart.Value = "= My.FormatTime(Fields.ThursdayStart.Hour, Fields.ThursdayStart.Minute)"
        '
        'WedEnd
        '
        Me.WedEnd.CanGrow = True
        Me.WedEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.3999996185302734R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedEnd.Name = "WedEnd"
        Me.WedEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.WedEnd.StyleName = "Data"
        Me.WedEnd.Value = "= My.FormatTime(Fields.WednesdayStop.Hour, Fields.WednesdayStop.Minute)"
        '
        'WedStart
        '
        Me.WedStart.CanGrow = True
        Me.WedStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.3999996185302734R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.WedStart.Name = "WedStart"
        Me.WedStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.WedStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.WedStart.StyleName = "Data"
        Me.WedStart.Value = "= My.FormatTime(Fields.WednesdayStart.Hour, Fields.WednesdayStart.Minute)"
        '
        'TueEnd
        '
        Me.TueEnd.CanGrow = True
        Me.TueEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.1999993324279785R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueEnd.Name = "TueEnd"
        Me.TueEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TueEnd.StyleName = "Data"
        Me.TueEnd.Value = "= My.FormatTime(Fields.TuesdayStop.Hour,Fields.TuesdayStop.Minute)"
        '
        'TueStart
        '
        Me.TueStart.CanGrow = True
        Me.TueStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.1999993324279785R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TueStart.Name = "TueStart"
        Me.TueStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TueStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TueStart.StyleName = "Data"
        Me.TueStart.Value = "= My.FormatTime(Fields.TuesdayStart.Hour, Fields.TuesdayStart.Minute)"
        '
        'MonEnd
        '
        Me.MonEnd.CanGrow = True
        Me.MonEnd.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonEnd.Name = "MonEnd"
        Me.MonEnd.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonEnd.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.MonEnd.StyleName = "Data"
        Me.MonEnd.Value = "= My.FormatTime(Fields.MondayStop.Hour,Fields.MondayStop.Minute)"
        '
        'MonStart
        '
        Me.MonStart.CanGrow = True
        Me.MonStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.MonStart.Name = "MonStart"
        Me.MonStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.MonStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.MonStart.StyleName = "Data"
        Me.MonStart.Value = "= My.FormatTime(Fields.MondayStart.Hour,Fields.MondayStart.Minute)"
        '
        'group1
        '
        group1.GroupFooter = Me.GroupFooterSection
        group1.GroupHeader = Me.GroupHeaderSection
        group1.Groupings.Add(New Telerik.Reporting.Grouping("= CStr(Fields.TimeZone_ID)"))
        group1.Name = "nameGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        '
        'ReaderAccessSchedules
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeaderSection, Me.GroupFooterSection, Me.Detail})
        Me.Name = "ReaderAccessSchedules"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.Navy
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Italic = False
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        styleRule1.Style.Font.Strikeout = False
        styleRule1.Style.Font.Underline = False
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule2.Style.BorderColor.Default = System.Drawing.Color.Navy
        styleRule2.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        styleRule2.Style.Color = System.Drawing.Color.Navy
        styleRule2.Style.Font.Bold = True
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule3.Style.Font.Name = "Arial"
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        styleRule4.Style.Font.Name = "Arial"
        styleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        styleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3, styleRule4})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(15.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
