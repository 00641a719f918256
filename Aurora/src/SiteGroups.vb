''' <summary>
''' Header and detail boxes share x positions and widths, so move them in pairs: 6.6 + 4 × 3.1 = 19
''' cm, the report width with zero margins.
''' </summary>
Public Class SiteGroups
    Inherits Telerik.Reporting.Report

    ' This constructor is needed for the report designer.
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' One 0.6 cm row per record, with five boxes at the same x positions and widths as the header
    ''' captions.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows maroon for "False" and green for "True"; any other value stays black.
    ''' </summary>
    Friend WithEvents Active As Telerik.Reporting.TextBox
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Zero height and hidden, so each group ends with no footer.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    ''' <summary>
    ''' Prints on every page, so the column captions repeat above continued rows; it has borders on
    ''' the left, right and top only.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ActiveCaption As Telerik.Reporting.TextBox
    Friend WithEvents VisitorGroupHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its Name property is "IsVisitorGroup", so a lookup by item name must use that text.
    ''' </summary>
    Friend WithEvents VisitorGroup As Telerik.Reporting.TextBox
    Friend WithEvents IntrusionUserHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Last column: 15.9 + 3.1 = 19 cm, the right edge of the report.
    ''' </summary>
    Friend WithEvents IntrusionUser As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' TitleLine1 at 1.2 cm and TitleLine2 at 1.36 cm form a double rule under the title.
    ''' </summary>
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    ''' <summary>
    ''' Lock-group caption, hidden when My.EPlexVisible() returns False.
    ''' </summary>
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Sits under TextBox1 at x 12.8 cm.
    ''' </summary>
    Friend WithEvents TextBox2 As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule4 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim group As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.GroupNameHeader = New Telerik.Reporting.TextBox()
        Me.ActiveCaption = New Telerik.Reporting.TextBox()
        Me.VisitorGroupHeader = New Telerik.Reporting.TextBox()
        Me.IntrusionUserHeader = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.Active = New Telerik.Reporting.TextBox()
        Me.VisitorGroup = New Telerik.Reporting.TextBox()
        Me.IntrusionUser = New Telerik.Reporting.TextBox()
        Me.TextBox2 = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.62645834684371948R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupNameHeader, Me.ActiveCaption, Me.VisitorGroupHeader, Me.IntrusionUserHeader, Me.TextBox1})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'GroupNameHeader
        '
        Me.GroupNameHeader.CanGrow = True
        Me.GroupNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupNameHeader.Name = "GroupNameHeader"
        Me.GroupNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.5997996330261231R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupNameHeader.Style.Font.Bold = True
        Me.GroupNameHeader.Style.Font.Name = "Arial"
        Me.GroupNameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.GroupNameHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupNameHeader.StyleName = ""
        Me.GroupNameHeader.Value = "= My.Localize(""Group"")"
        '
        'ActiveCaption
        '
        Me.ActiveCaption.CanGrow = True
        Me.ActiveCaption.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ActiveCaption.Name = "ActiveCaption"
        Me.ActiveCaption.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ActiveCaption.Style.Font.Bold = True
        Me.ActiveCaption.Style.Font.Name = "Arial"
        Me.ActiveCaption.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ActiveCaption.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ActiveCaption.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ActiveCaption.StyleName = ""
        Me.ActiveCaption.Value = "= My.Localize(""Active"")"
        '
        'VisitorGroupHeader
        '
        Me.VisitorGroupHeader.CanGrow = True
        Me.VisitorGroupHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.700000762939453R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.VisitorGroupHeader.Name = "VisitorGroupHeader"
        Me.VisitorGroupHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.VisitorGroupHeader.Style.Font.Bold = True
        Me.VisitorGroupHeader.Style.Font.Name = "Arial"
        Me.VisitorGroupHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.VisitorGroupHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.VisitorGroupHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.VisitorGroupHeader.StyleName = ""
        Me.VisitorGroupHeader.Value = "= My.Localize(""VisitorGroup"")"
        '
        'IntrusionUserHeader
        '
        Me.IntrusionUserHeader.CanGrow = True
        Me.IntrusionUserHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.026458332315087318R))
        Me.IntrusionUserHeader.Name = "IntrusionUserHeader"
        Me.IntrusionUserHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IntrusionUserHeader.Style.Font.Bold = True
        Me.IntrusionUserHeader.Style.Font.Name = "Arial"
        Me.IntrusionUserHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.IntrusionUserHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IntrusionUserHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.IntrusionUserHeader.StyleName = ""
        Me.IntrusionUserHeader.Value = "= My.Localize(""IntrusionUser"")"
        '
        'TextBox1
        '
        Me.TextBox1.CanGrow = True
        formattingRule2.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        formattingRule2.Style.Visible = False
        Me.TextBox1.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule2})
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TextBox1.Style.Font.Bold = True
        Me.TextBox1.Style.Font.Name = "Arial"
        Me.TextBox1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.TextBox1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox1.StyleName = ""
        Me.TextBox1.Value = "= My.Localize(""EPlexGroup"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.Active, Me.VisitorGroup, Me.IntrusionUser, Me.TextBox2})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'GroupName
        '
        Me.GroupName.CanGrow = True
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.5997996330261231R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupName.Style.Font.Name = "Arial"
        Me.GroupName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupName.StyleName = ""
        Me.GroupName.Value = "=Fields.Name"
        '
        'Active
        '
        Me.Active.CanGrow = True
        formattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.Active", Telerik.Reporting.FilterOperator.Equal, "=""False"""))
        formattingRule3.Style.Color = System.Drawing.Color.Maroon
        formattingRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        formattingRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        formattingRule4.Filters.Add(New Telerik.Reporting.Filter("=Fields.Active", Telerik.Reporting.FilterOperator.Equal, "=""True"""))
        formattingRule4.Style.Color = System.Drawing.Color.ForestGreen
        formattingRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        formattingRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Active.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule3, formattingRule4})
        Me.Active.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Active.Name = "Active"
        Me.Active.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Active.Style.Color = System.Drawing.Color.Black
        Me.Active.Style.Font.Name = "Arial"
        Me.Active.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Active.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Active.StyleName = ""
        Me.Active.Value = "= My.YesNo(Fields.Active)"
        '
        'VisitorGroup
        '
        Me.VisitorGroup.CanGrow = True
        Me.VisitorGroup.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.700000762939453R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.VisitorGroup.Name = "IsVisitorGroup"
        Me.VisitorGroup.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.VisitorGroup.Style.Color = System.Drawing.Color.Black
        Me.VisitorGroup.Style.Font.Name = "Arial"
        Me.VisitorGroup.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.VisitorGroup.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.VisitorGroup.StyleName = ""
        Me.VisitorGroup.Value = "= My.YesNothing(Fields.IsVisitor)"
        '
        'IntrusionUser
        '
        Me.IntrusionUser.CanGrow = True
        Me.IntrusionUser.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IntrusionUser.Name = "IntrusionUser"
        Me.IntrusionUser.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IntrusionUser.Style.Font.Name = "Arial"
        Me.IntrusionUser.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IntrusionUser.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.IntrusionUser.StyleName = ""
        Me.IntrusionUser.Value = "= My.GroupIntrusionUser(Fields.IntrusionUserNumber)"
        '
        'TextBox2
        '
        Me.TextBox2.CanGrow = True
        Me.TextBox2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TextBox2.Style.Color = System.Drawing.Color.Black
        Me.TextBox2.Style.Font.Name = "Arial"
        Me.TextBox2.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox2.StyleName = ""
        Me.TextBox2.Value = "= My.YesNothing(Fields.IsEPlex)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Groups"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        '
        'labelsGroup
        '
        group.GroupFooter = Me.GroupFooter
        group.GroupHeader = Me.GroupHeader
        group.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "GroupStatusDetails"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

End Class
