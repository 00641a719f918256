''' <summary>
''' Alarm watch report. The bound data must supply every field its expressions name: PersonLetter,
''' PersonName, IsActive, Direction, LastSeen, DoorName, PersonType, OptionalField1, OptionalField2
''' and SiteName. Rows group by PersonLetter. A Direction of 0 shows red, 1 shows green, and any
''' other value keeps the default colour.
''' </summary>
Public Class AlarmWatchReportGenerator
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Only builds the layout. No data source is assigned here, and the ReportSettings text starts
    ''' empty.
    ''' </summary>
    Public Sub New()
        ' The base report is built first, so that InitializeComponent can fill its Items, Groups
        ' and StyleSheet collections.
        MyBase.New()
        InitializeComponent()
    End Sub

    'Required by the Telerik Reporting Designer
    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AlarmWatchReportGenerator))
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.DoorHeader = New Telerik.Reporting.TextBox()
        Me.TransactionDateHeader = New Telerik.Reporting.TextBox()
        Me.DirectionHeader = New Telerik.Reporting.TextBox()
        Me.PersonHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.TransactionDate = New Telerik.Reporting.TextBox()
        Me.Door = New Telerik.Reporting.TextBox()
        Me.Direction = New Telerik.Reporting.TextBox()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.GroupTextBox = New Telerik.Reporting.TextBox()
        Me.PersonTypeTextBox = New Telerik.Reporting.TextBox()
        Me.OptionalField2TextBox = New Telerik.Reporting.TextBox()
        Me.OptionalField1TextBox = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.ReportFooterSection1 = New Telerik.Reporting.ReportFooterSection()
        Me.ReportSettingsHeader = New Telerik.Reporting.TextBox()
        Me.ReportSettings = New Telerik.Reporting.TextBox()
        Me.PictureBox1 = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.DoorHeader, Me.TransactionDateHeader, Me.DirectionHeader, Me.PersonHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PageBreak = Telerik.Reporting.PageBreak.None
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'DoorHeader
        '
        Me.DoorHeader.CanGrow = True
        Me.DoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DoorHeader.Name = "DoorHeader"
        Me.DoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DoorHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.DoorHeader.StyleName = "Caption"
        Me.DoorHeader.Value = "= My.Localize(""Door"")"
        '
        'TransactionDateHeader
        '
        Me.TransactionDateHeader.CanGrow = True
        Me.TransactionDateHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TransactionDateHeader.Name = "TransactionDateHeader"
        Me.TransactionDateHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TransactionDateHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TransactionDateHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.TransactionDateHeader.StyleName = "Caption"
        Me.TransactionDateHeader.Value = "= My.Localize(""Date1"")"
        '
        'DirectionHeader
        '
        Me.DirectionHeader.CanGrow = True
        Me.DirectionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DirectionHeader.Name = "DirectionHeader"
        Me.DirectionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DirectionHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DirectionHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.DirectionHeader.StyleName = "Caption"
        Me.DirectionHeader.Value = "= My.Localize(""Direction"")"
        '
        'PersonHeader
        '
        Me.PersonHeader.CanGrow = True
        Me.PersonHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonHeader.Name = "PersonHeader"
        Me.PersonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.PersonHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonHeader.StyleName = "Caption"
        Me.PersonHeader.Value = "= My.Localize(""PersonName"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.91166633367538452R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TransactionDate, Me.Door, Me.Direction, Me.PersonName, Me.GroupTextBox, Me.PersonTypeTextBox, Me.OptionalField2TextBox, Me.OptionalField1TextBox})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        Me.Detail.PageBreak = Telerik.Reporting.PageBreak.BeforeAndAfter
        '
        'TransactionDate
        '
        Me.TransactionDate.CanGrow = True
        Me.TransactionDate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TransactionDate.Name = "TransactionDate"
        Me.TransactionDate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TransactionDate.StyleName = "Data"
        Me.TransactionDate.Value = "= My.ConvertDateFromUTCDate(Fields.LastSeen)"
        '
        'Door
        '
        Me.Door.CanGrow = True
        Me.Door.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Door.Name = "Door"
        Me.Door.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Door.StyleName = "Data"
        Me.Door.Value = "=Fields.DoorName"
        '
        'Direction
        '
        Me.Direction.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=Fields.Direction", Telerik.Reporting.FilterOperator.Equal, "=0"))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=Fields.Direction", Telerik.Reporting.FilterOperator.Equal, "=1"))
        FormattingRule2.Style.Color = System.Drawing.Color.ForestGreen
        Me.Direction.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1, FormattingRule2})
        Me.Direction.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Direction.Name = "Direction"
        Me.Direction.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Direction.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Direction.StyleName = "Data"
        Me.Direction.Value = "= My.DirectionInOutUnknown(Fields.Direction)"
        '
        'PersonName
        '
        Me.PersonName.CanGrow = True
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule3.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.PersonName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3})
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "= Fields.PersonName"
        '
        'GroupTextBox
        '
        Me.GroupTextBox.CanGrow = True
        Me.GroupTextBox.KeepTogether = False
        Me.GroupTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupTextBox.Name = "GroupTextBox"
        Me.GroupTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupTextBox.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupTextBox.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.GroupTextBox.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.GroupTextBox.Style.Visible = False
        Me.GroupTextBox.StyleName = "Caption"
        Me.GroupTextBox.TextWrap = False
        Me.GroupTextBox.Value = "= Fields.PersonLetter"
        '
        'PersonTypeTextBox
        '
        Me.PersonTypeTextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.599999725818634R))
        Me.PersonTypeTextBox.Name = "PersonTypeTextBox"
        Me.PersonTypeTextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PersonTypeTextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8R)
        Me.PersonTypeTextBox.Value = "= My.Localize(""PersonType"", Fields.PersonType)"
        '
        'OptionalField2TextBox
        '
        Me.OptionalField2TextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.81166636943817139R))
        Me.OptionalField2TextBox.Name = "OptionalField2TextBox"
        Me.OptionalField2TextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.OptionalField2TextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8R)
        Me.OptionalField2TextBox.Value = "= Fields.OptionalField2"
        '
        'OptionalField1TextBox
        '
        Me.OptionalField1TextBox.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.70583301782608032R))
        Me.OptionalField1TextBox.Name = "OptionalField1TextBox"
        Me.OptionalField1TextBox.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.OptionalField1TextBox.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8R)
        Me.OptionalField1TextBox.Value = "= Fields.OptionalField1"
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(3R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TextBox1, Me.PictureBox1})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.999897956848145R), Telerik.Reporting.Drawing.Unit.Cm(0.8999000191688538R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""AlarmWatchReport"")"
        '
        'TextBox1
        '
        Me.TextBox1.CanGrow = True
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(2.2000000476837158R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.999898910522461R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TextBox1.Style.Color = System.Drawing.Color.Navy
        Me.TextBox1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        Me.TextBox1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.TextBox1.StyleName = "Caption"
        Me.TextBox1.Value = "=Fields.SiteName"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime})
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
        'ReportFooterSection1
        '
        Me.ReportFooterSection1.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
        Me.ReportFooterSection1.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportSettingsHeader, Me.ReportSettings})
        Me.ReportFooterSection1.Name = "ReportFooterSection1"
        '
        'ReportSettingsHeader
        '
        Me.ReportSettingsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportSettingsHeader.Name = "ReportSettingsHeader"
        Me.ReportSettingsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportSettingsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ReportSettingsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Double
        Me.ReportSettingsHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportSettingsHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportSettingsHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportSettingsHeader.Style.Font.Bold = True
        Me.ReportSettingsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9R)
        Me.ReportSettingsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportSettingsHeader.Value = "= My.Localize(""ReportSettings"")"
        '
        'ReportSettings
        '
        Me.ReportSettings.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R))
        Me.ReportSettings.Name = "ReportSettings"
        Me.ReportSettings.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportSettings.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9R)
        Me.ReportSettings.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.ReportSettings.Value = ""
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.PictureBox1.MimeType = "image/png"
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.PictureBox1.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.PictureBox1.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.PictureBox1.Value = resources.GetObject("PictureBox1.Value")
        '
        'Group1
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.PersonLetter"))
        Group1.GroupKeepTogether = Telerik.Reporting.GroupKeepTogether.All
        Group1.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        '
        'AlarmWatchReportGenerator
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter, Me.ReportFooterSection1})
        Me.Name = "AlarmWatchReportGenerator"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    ''' <summary>
    ''' Breaks the page before and after each row, so every record prints alone. Its 0.91 cm height
    ''' holds the 0.6 cm main line and three 8-point lines below it at 0.6, 0.71 and 0.81 cm.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents Group2 As Telerik.Reporting.Group
    Friend WithEvents TransactionDate As Telerik.Reporting.TextBox
    Friend WithEvents Door As Telerik.Reporting.TextBox
    Friend WithEvents Direction As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Turns red when IsActive equals False.
    ''' </summary>
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooterSection1 As Telerik.Reporting.ReportFooterSection
    Friend WithEvents ReportSettingsHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportSettings As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Hidden, so the PersonLetter it binds never prints over PersonName at the same origin.
    ''' </summary>
    Friend WithEvents GroupTextBox As Telerik.Reporting.TextBox
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents PersonHeader As Telerik.Reporting.TextBox
    Friend WithEvents DirectionHeader As Telerik.Reporting.TextBox
    Friend WithEvents TransactionDateHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Repeats the captions on every page. Their offsets of 0, 6, 9 and 14 cm and widths of 6, 3, 5
    ''' and 5 cm match the detail boxes and fill the 19 cm width.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents PersonTypeTextBox As Telerik.Reporting.TextBox
    Friend WithEvents OptionalField2TextBox As Telerik.Reporting.TextBox
    Friend WithEvents OptionalField1TextBox As Telerik.Reporting.TextBox
    Friend WithEvents PictureBox1 As Telerik.Reporting.PictureBox
End Class
