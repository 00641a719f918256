''' <summary>
''' Column headings live in the header of a single group with no grouping expression, so they wrap
''' all rows and repeat on every page.
''' </summary>
Public Class SiteDoorSchedules
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' InitializeComponent places the captions and the data fields at matching offsets and widths
    ''' (0, 1, 7 and 13 cm), so each caption sits above its column within the 19 cm report width.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Required by the Telerik Reporting Designer
    Private Sub InitializeComponent()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ACUNameHeader = New Telerik.Reporting.TextBox()
        Me.DoorNameHeader = New Telerik.Reporting.TextBox()
        Me.DoorNumberHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.DoorNumber = New Telerik.Reporting.TextBox()
        Me.DoorName = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
        Me.ScheduleName = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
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
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ACUNameHeader, Me.DoorNameHeader, Me.DoorNumberHeader, Me.ScheduleNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ACUNameHeader
        '
        Me.ACUNameHeader.CanGrow = True
        Me.ACUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUNameHeader.Name = "ACUNameHeader"
        Me.ACUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUNameHeader.StyleName = "Caption"
        Me.ACUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'DoorNameHeader
        '
        Me.DoorNameHeader.CanGrow = True
        Me.DoorNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DoorNameHeader.Name = "DoorNameHeader"
        Me.DoorNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorNameHeader.StyleName = "Caption"
        Me.DoorNameHeader.Value = "= My.Localize(""Door"")"
        '
        'DoorNumberHeader
        '
        Me.DoorNumberHeader.CanGrow = True
        Me.DoorNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DoorNumberHeader.Name = "DoorNumberHeader"
        Me.DoorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.DoorNumberHeader.StyleName = "Caption"
        Me.DoorNumberHeader.Value = "#"
        '
        'ScheduleNameHeader
        '
        Me.ScheduleNameHeader.CanGrow = True
        Me.ScheduleNameHeader.Location = New Telerik.Reporting.Drawing.PointU((Telerik.Reporting.Drawing.Unit.Cm(6.9999995231628418R)), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleNameHeader.Name = "ScheduleNameHeader"
        Me.ScheduleNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ScheduleNameHeader.StyleName = "Caption"
        Me.ScheduleNameHeader.Value = "= My.Localize(""Schedule"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.DoorNumber, Me.DoorName, Me.ACUName, Me.ScheduleName})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'DoorNumber
        '
        Me.DoorNumber.CanGrow = True
        Me.DoorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DoorNumber.Name = "DoorNumber"
        Me.DoorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.DoorNumber.StyleName = "Data"
        Me.DoorNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'DoorName
        '
        Me.DoorName.CanGrow = True
        Me.DoorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DoorName.Name = "DoorName"
        Me.DoorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DoorName.StyleName = "Data"
        Me.DoorName.Value = "=Fields.Name"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.PanelName"
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        formattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        formattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        formattingRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        formattingRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        formattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        formattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        formattingRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        formattingRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ScheduleName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1, formattingRule2})
        Me.ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ScheduleName.StyleName = "Data"
        Me.ScheduleName.Value = "=My.NotAssigned(Fields.TimeZoneName)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""DoorSchedules"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'group1
        '
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "group"
        '
        'SiteDoorSchedules
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteDoorSchedules"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Italic = False
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        styleRule1.Style.Font.Strikeout = False
        styleRule1.Style.Font.Underline = False
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule2.Style.Color = System.Drawing.Color.Black
        styleRule2.Style.Font.Bold = True
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule3.Style.Font.Name = "Arial"
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Its value pads the number to two digits, so a door number of 7 prints as "# 07".
    ''' </summary>
    Friend WithEvents DoorNumber As Telerik.Reporting.TextBox
    Friend WithEvents DoorName As Telerik.Reporting.TextBox
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The title sits 0.6 cm down, with two 0.13 cm lines at 1.2 and 1.36 cm drawing a rule beneath
    ''' it.
    ''' </summary>
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    ''' <summary>
    ''' The colour changes only when TimeZone_ID, compared as a string, equals one of two fixed IDs.
    ''' Otherwise the default blue applies.
    ''' </summary>
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' It has zero height and is hidden, so the group adds nothing after the last row.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents ACUNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleNameHeader As Telerik.Reporting.TextBox
End Class
