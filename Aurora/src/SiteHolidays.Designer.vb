Public Class SiteHolidays
    Inherits Telerik.Reporting.Report
    Private Sub InitializeComponent()
        Dim group2 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.HolidayNameHeader = New Telerik.Reporting.TextBox()
        Me.HolidayTypeHeader = New Telerik.Reporting.TextBox()
        Me.HolidayDateHeader = New Telerik.Reporting.TextBox()
        Me.RecurrenceModeHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.HolidayDate = New Telerik.Reporting.TextBox()
        Me.HolidayName = New Telerik.Reporting.TextBox()
        Me.RecurrenceMode = New Telerik.Reporting.TextBox()
        Me.HolidayType = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        Me.EPlexHeader = New Telerik.Reporting.TextBox()
        Me.BestHeader = New Telerik.Reporting.TextBox()
        Me.EPlex = New Telerik.Reporting.CheckBox()
        Me.Best = New Telerik.Reporting.CheckBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.HolidayNameHeader, Me.HolidayTypeHeader, Me.HolidayDateHeader, Me.RecurrenceModeHeader, Me.EPlexHeader, Me.BestHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'HolidayNameHeader
        '
        Me.HolidayNameHeader.CanGrow = True
        Me.HolidayNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayNameHeader.Name = "HolidayNameHeader"
        Me.HolidayNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.HolidayNameHeader.Style.Font.Bold = True
        Me.HolidayNameHeader.Style.Font.Name = "Arial"
        Me.HolidayNameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.HolidayNameHeader.StyleName = "Caption"
        Me.HolidayNameHeader.Value = "= My.Localize(""Name"")"
        '
        'HolidayTypeHeader
        '
        Me.HolidayTypeHeader.CanGrow = True
        Me.HolidayTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayTypeHeader.Name = "HolidayTypeHeader"
        Me.HolidayTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.HolidayTypeHeader.Style.Font.Bold = True
        Me.HolidayTypeHeader.Style.Font.Name = "Arial"
        Me.HolidayTypeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.HolidayTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.HolidayTypeHeader.StyleName = "Caption"
        Me.HolidayTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'HolidayDateHeader
        '
        Me.HolidayDateHeader.CanGrow = True
        Me.HolidayDateHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayDateHeader.Name = "HolidayDateHeader"
        Me.HolidayDateHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.HolidayDateHeader.Style.Font.Bold = True
        Me.HolidayDateHeader.Style.Font.Name = "Arial"
        Me.HolidayDateHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.HolidayDateHeader.StyleName = "Caption"
        Me.HolidayDateHeader.Value = "= My.Localize(""Date1"")"
        '
        'RecurrenceModeHeader
        '
        Me.RecurrenceModeHeader.CanGrow = True
        Me.RecurrenceModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.RecurrenceModeHeader.Name = "RecurrenceModeHeader"
        Me.RecurrenceModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.RecurrenceModeHeader.Style.Font.Bold = True
        Me.RecurrenceModeHeader.Style.Font.Name = "Arial"
        Me.RecurrenceModeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.RecurrenceModeHeader.StyleName = "Caption"
        Me.RecurrenceModeHeader.Value = "= My.Localize(""RecurrenceMode"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.HolidayDate, Me.HolidayName, Me.RecurrenceMode, Me.HolidayType, Me.EPlex, Me.Best})
        Me.Detail.Name = "Detail"
        '
        'HolidayDate
        '
        Me.HolidayDate.CanGrow = True
        Me.HolidayDate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayDate.Name = "HolidayDate"
        Me.HolidayDate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.HolidayDate.Style.Font.Name = "Arial"
        Me.HolidayDate.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.HolidayDate.StyleName = "Data"
        Me.HolidayDate.Value = "=Fields.DayObserved"
        '
        'HolidayName
        '
        Me.HolidayName.CanGrow = True
        Me.HolidayName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayName.Name = "HolidayName"
        Me.HolidayName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.HolidayName.Style.Font.Name = "Arial"
        Me.HolidayName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.HolidayName.StyleName = "Data"
        Me.HolidayName.Value = "=Fields.Name"
        '
        'RecurrenceMode
        '
        Me.RecurrenceMode.CanGrow = True
        Me.RecurrenceMode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.RecurrenceMode.Name = "RecurrenceMode"
        Me.RecurrenceMode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.RecurrenceMode.Style.Font.Name = "Arial"
        Me.RecurrenceMode.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.RecurrenceMode.StyleName = "Data"
        Me.RecurrenceMode.Value = "= Fields.RecurrenceMode"
        '
        'HolidayType
        '
        Me.HolidayType.CanGrow = True
        Me.HolidayType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HolidayType.Name = "HolidayType"
        Me.HolidayType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.HolidayType.Style.Font.Name = "Arial"
        Me.HolidayType.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.HolidayType.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.HolidayType.StyleName = "Data"
        Me.HolidayType.Value = "=Fields.HolidayType"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = False
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.8899993896484375R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Holidays"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'EPlexHeader
        '
        Me.EPlexHeader.CanGrow = True
        Me.EPlexHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.700000762939453R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.EPlexHeader.Name = "EPlexHeader"
        Me.EPlexHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.EPlexHeader.Style.Font.Bold = True
        Me.EPlexHeader.Style.Font.Name = "Arial"
        Me.EPlexHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.EPlexHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.EPlexHeader.Style.Visible = False
        Me.EPlexHeader.StyleName = "Caption"
        Me.EPlexHeader.Value = "= ""E-Plex"""
        '
        'BestHeader
        '
        Me.BestHeader.CanGrow = True
        Me.BestHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(18R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.BestHeader.Name = "BestHeader"
        Me.BestHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BestHeader.Style.Font.Bold = True
        Me.BestHeader.Style.Font.Name = "Arial"
        Me.BestHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.BestHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.BestHeader.Style.Visible = False
        Me.BestHeader.StyleName = "Caption"
        Me.BestHeader.Value = "= ""BEST"""
        '
        'EPlex
        '
        Me.EPlex.CanShrink = True
        Me.EPlex.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.100000381469727R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.EPlex.Multiline = False
        Me.EPlex.Name = "EPlex"
        Me.EPlex.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.EPlex.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.EPlex.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EPlex.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EPlex.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EPlex.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EPlex.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.EPlex.Style.Visible = False
        Me.EPlex.StyleName = "Data"
        Me.EPlex.Text = ""
        Me.EPlex.Value = "=Fields.IncludeInEPlex"
        '
        'Best
        '
        Me.Best.CanShrink = True
        Me.Best.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(18.299999237060547R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Best.Multiline = False
        Me.Best.Name = "Best"
        Me.Best.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.Best.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.Best.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Best.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Best.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Best.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.Best.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Best.Style.Visible = False
        Me.Best.StyleName = "Data"
        Me.Best.Text = ""
        Me.Best.Value = "=Fields.IncludeInBest"
        '
        'labelsGroup
        '
        group2.GroupFooter = Me.GroupFooter
        group2.GroupHeader = Me.GroupHeader
        group2.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group2})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteHolidays"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11R)
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents HolidayDate As Telerik.Reporting.TextBox
    Friend WithEvents HolidayName As Telerik.Reporting.TextBox
    Friend WithEvents RecurrenceMode As Telerik.Reporting.TextBox
    Friend WithEvents HolidayType As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents HolidayNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents HolidayTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents HolidayDateHeader As Telerik.Reporting.TextBox
    Friend WithEvents RecurrenceModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents EPlexHeader As Telerik.Reporting.TextBox
    Friend WithEvents BestHeader As Telerik.Reporting.TextBox
    Friend WithEvents EPlex As Telerik.Reporting.CheckBox
    Friend WithEvents Best As Telerik.Reporting.CheckBox

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
