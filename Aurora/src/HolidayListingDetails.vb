''' <summary>
''' One ungrouped group holds the caption row so it repeats on every page. Each caption shares
''' its data column's position and width, and 3+5+5+4.5+1.5 = 19 cm, the report width.
''' </summary>
Public Class HolidayListingDetails
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Prints one 0.6 cm row per record, and its CanGrow boxes may stretch it; with KeepTogether
    ''' off, a tall row can split across pages.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents DayObserved As Telerik.Reporting.TextBox
    Friend WithEvents Holiday As Telerik.Reporting.TextBox
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Zero height and hidden, so the group adds nothing beneath the last row.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents DayObservedHeader As Telerik.Reporting.TextBox
    Friend WithEvents HolidayHeader As Telerik.Reporting.TextBox
    Friend WithEvents HolidayTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents HolidayType As Telerik.Reporting.TextBox
    Friend WithEvents OccursHeader As Telerik.Reporting.TextBox
    Friend WithEvents UpcomingDateHeader As Telerik.Reporting.TextBox
    Friend WithEvents UpcomingDate As Telerik.Reporting.TextBox
    Friend WithEvents Occurs As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.DayObservedHeader = New Telerik.Reporting.TextBox()
        Me.HolidayHeader = New Telerik.Reporting.TextBox()
        Me.HolidayTypeHeader = New Telerik.Reporting.TextBox()
        Me.OccursHeader = New Telerik.Reporting.TextBox()
        Me.UpcomingDateHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.DayObserved = New Telerik.Reporting.TextBox()
        Me.Holiday = New Telerik.Reporting.TextBox()
        Me.HolidayType = New Telerik.Reporting.TextBox()
        Me.UpcomingDate = New Telerik.Reporting.TextBox()
        Me.Occurs = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6499999761581421R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.DayObservedHeader, Me.HolidayHeader, Me.HolidayTypeHeader, Me.OccursHeader, Me.UpcomingDateHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        '
        'DayObservedHeader
        '
        Me.DayObservedHeader.CanGrow = True
        Me.DayObservedHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DayObservedHeader.Name = "DayObservedHeader"
        Me.DayObservedHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DayObservedHeader.StyleName = "Caption"
        Me.DayObservedHeader.Value = "= My.Localize(""DayObserved"")"
        '
        'HolidayHeader
        '
        Me.HolidayHeader.CanGrow = True
        Me.HolidayHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayHeader.Name = "HolidayHeader"
        Me.HolidayHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.HolidayHeader.StyleName = "Caption"
        Me.HolidayHeader.Value = "= My.Localize(""Holiday"")"
        '
        'HolidayTypeHeader
        '
        Me.HolidayTypeHeader.CanGrow = True
        Me.HolidayTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayTypeHeader.Name = "HolidayTypeHeader"
        Me.HolidayTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.HolidayTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.HolidayTypeHeader.StyleName = "Caption"
        Me.HolidayTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'OccursHeader
        '
        Me.OccursHeader.CanGrow = True
        Me.OccursHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OccursHeader.Name = "OccursHeader"
        Me.OccursHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OccursHeader.StyleName = "Caption"
        Me.OccursHeader.Value = "= My.Localize(""Occurs"")"
        '
        'UpcomingDateHeader
        '
        Me.UpcomingDateHeader.CanGrow = True
        Me.UpcomingDateHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.UpcomingDateHeader.Name = "UpcomingDateHeader"
        Me.UpcomingDateHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.UpcomingDateHeader.StyleName = "Caption"
        Me.UpcomingDateHeader.Value = "= My.Localize(""Date1"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.DayObserved, Me.Holiday, Me.HolidayType, Me.UpcomingDate, Me.Occurs})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'DayObserved
        '
        Me.DayObserved.CanGrow = True
        Me.DayObserved.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DayObserved.Name = "DayObserved"
        Me.DayObserved.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DayObserved.StyleName = "Data"
        Me.DayObserved.Value = "= Fields.DayObserved"
        '
        'Holiday
        '
        Me.Holiday.CanGrow = True
        Me.Holiday.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Holiday.Name = "Holiday"
        Me.Holiday.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Holiday.StyleName = "Data"
        Me.Holiday.Value = "=Fields.Name"
        '
        'HolidayType
        '
        Me.HolidayType.CanGrow = True
        Me.HolidayType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayType.Name = "HolidayType"
        Me.HolidayType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.HolidayType.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.HolidayType.StyleName = "Data"
        Me.HolidayType.Value = "=Fields.HolidayType"
        '
        'UpcomingDate
        '
        Me.UpcomingDate.CanGrow = True
        Me.UpcomingDate.Format = ""
        Me.UpcomingDate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.UpcomingDate.Name = "UpcomingDate"
        Me.UpcomingDate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.UpcomingDate.StyleName = "Data"
        Me.UpcomingDate.Value = "= Fields.HolidayDate"
        '
        'Occurs
        '
        Me.Occurs.CanGrow = True
        Me.Occurs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Occurs.Name = "Occurs"
        Me.Occurs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Occurs.StyleName = "Data"
        Me.Occurs.Value = "=Fields.RecurrenceMode"
        '
        'HolidayListingDetails
        '
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "HolidayListingDetails"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    ''' <summary>
    ''' Every field stays Nothing until InitializeComponent builds the sections, boxes and the
    ''' Caption and Data style rules.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
