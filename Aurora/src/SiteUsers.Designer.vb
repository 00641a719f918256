Partial Class SiteUsers
    Inherits Telerik.Reporting.Report
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents DetailSection As Telerik.Reporting.DetailSection
    Friend WithEvents UserName As Telerik.Reporting.TextBox
    Friend WithEvents Surname As Telerik.Reporting.TextBox
    Friend WithEvents Active As Telerik.Reporting.TextBox
    Friend WithEvents GivenName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeaderSection As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents SurnameHeader As Telerik.Reporting.TextBox
    Friend WithEvents GivenNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents NameHeader As Telerik.Reporting.TextBox
    Friend WithEvents StatusHeader As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents UserTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents UserType As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Private Sub InitializeComponent()
        Dim formattingrule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim stylerule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim stylerule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim stylerule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.SurnameHeader = New Telerik.Reporting.TextBox()
        Me.GivenNameHeader = New Telerik.Reporting.TextBox()
        Me.NameHeader = New Telerik.Reporting.TextBox()
        Me.StatusHeader = New Telerik.Reporting.TextBox()
        Me.UserTypeHeader = New Telerik.Reporting.TextBox()
        Me.DetailSection = New Telerik.Reporting.DetailSection()
        Me.UserName = New Telerik.Reporting.TextBox()
        Me.Surname = New Telerik.Reporting.TextBox()
        Me.Active = New Telerik.Reporting.TextBox()
        Me.GivenName = New Telerik.Reporting.TextBox()
        Me.UserType = New Telerik.Reporting.TextBox()
        Me.ReportHeaderSection = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SurnameHeader, Me.GivenNameHeader, Me.NameHeader, Me.StatusHeader, Me.UserTypeHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderColor.Left = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.None
        '
        'SurnameHeader
        '
        Me.SurnameHeader.CanGrow = True
        Me.SurnameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.SurnameHeader.Name = "SurnameHeader"
        Me.SurnameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.SurnameHeader.Style.Font.Bold = True
        Me.SurnameHeader.Style.Font.Name = "Arial"
        Me.SurnameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.SurnameHeader.StyleName = "Caption"
        Me.SurnameHeader.Value = "= My.Localize(""Surname"")"
        '
        'GivenNameHeader
        '
        Me.GivenNameHeader.CanGrow = True
        Me.GivenNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.GivenNameHeader.Name = "GivenNameHeader"
        Me.GivenNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.GivenNameHeader.Style.Font.Bold = True
        Me.GivenNameHeader.Style.Font.Name = "Arial"
        Me.GivenNameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.GivenNameHeader.StyleName = "Caption"
        Me.GivenNameHeader.Value = "= My.Localize(""GivenName"")"
        '
        'NameHeader
        '
        Me.NameHeader.CanGrow = True
        Me.NameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.NameHeader.Name = "NameHeader"
        Me.NameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.NameHeader.Style.Font.Bold = True
        Me.NameHeader.Style.Font.Name = "Arial"
        Me.NameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.NameHeader.StyleName = "Caption"
        Me.NameHeader.Value = "= My.Localize(""Name"")"
        '
        'StatusHeader
        '
        Me.StatusHeader.CanGrow = True
        Me.StatusHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.StatusHeader.Name = "StatusHeader"
        Me.StatusHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.StatusHeader.Style.Font.Bold = True
        Me.StatusHeader.Style.Font.Name = "Arial"
        Me.StatusHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.StatusHeader.StyleName = "Caption"
        Me.StatusHeader.Value = "= My.Localize(""Status"")"
        '
        'UserTypeHeader
        '
        Me.UserTypeHeader.CanGrow = True
        Me.UserTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.UserTypeHeader.Name = "UserTypeHeader"
        Me.UserTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.UserTypeHeader.Style.Font.Bold = True
        Me.UserTypeHeader.Style.Font.Name = "Arial"
        Me.UserTypeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        Me.UserTypeHeader.StyleName = "Caption"
        Me.UserTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'DetailSection
        '
        Me.DetailSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791)
        Me.DetailSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.UserName, Me.Surname, Me.Active, Me.GivenName, Me.UserType})
        Me.DetailSection.Name = "DetailSection"
        '
        'UserName
        '
        Me.UserName.CanGrow = True
        Me.UserName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.UserName.Name = "UserName"
        Me.UserName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.UserName.StyleName = "Data"
        Me.UserName.Value = "=My.UserName(Fields.Identity_Name, Fields.Identity_Type)"
        '
        'Surname
        '
        Me.Surname.CanGrow = True
        Me.Surname.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.Surname.Name = "Surname"
        Me.Surname.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.Surname.StyleName = "Data"
        Me.Surname.Value = "=Fields.Surname"
        '
        'Active
        '
        Me.Active.CanGrow = True
        formattingrule1.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        formattingrule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.Active.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingrule1})
        Me.Active.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.Active.Name = "Active"
        Me.Active.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.Active.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.Active.StyleName = "Data"
        Me.Active.Value = "= My.ActiveInactive(Fields.IsActive)"
        '
        'GivenName
        '
        Me.GivenName.CanGrow = True
        Me.GivenName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.GivenName.Name = "GivenName"
        Me.GivenName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.GivenName.StyleName = "Data"
        Me.GivenName.Value = "=Fields.GivenName"
        '
        'UserType
        '
        Me.UserType.CanGrow = True
        Me.UserType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.UserType.Name = "UserType"
        Me.UserType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.UserType.StyleName = "Data"
        Me.UserType.Value = "= My.UserType(Fields.Role)"
        '
        'ReportHeaderSection
        '
        Me.ReportHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(2)
        Me.ReportHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine2, Me.TitleLine1, Me.ReportTitle})
        Me.ReportHeaderSection.Name = "ReportHeaderSection"
        Me.ReportHeaderSection.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14)
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Users"")"
        '
        'labelsGroup
        '
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        '
        'SiteUsers
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.DetailSection, Me.ReportHeaderSection})
        Me.Name = "SiteUsers"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        stylerule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        stylerule1.Style.Color = System.Drawing.Color.Navy
        stylerule1.Style.Font.Bold = True
        stylerule1.Style.Font.Italic = False
        stylerule1.Style.Font.Name = "Arial"
        stylerule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14)
        stylerule1.Style.Font.Strikeout = False
        stylerule1.Style.Font.Underline = False
        stylerule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        stylerule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        stylerule2.Style.Color = System.Drawing.Color.Black
        stylerule2.Style.Font.Bold = True
        stylerule2.Style.Font.Name = "Arial"
        stylerule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        stylerule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        stylerule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        stylerule3.Style.Font.Name = "Arial"
        stylerule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10)
        stylerule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {stylerule1, stylerule2, stylerule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Centimeter
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
