''' <summary>
''' Columns start at 0, 1, 7 and 13 cm and end at 19 cm, the report width; move each caption with
''' its field.
''' </summary>
Public Class SiteAuxiliaryOutputs
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' PrintOnEveryPage repeats these column captions on each page.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' The "#" caption is centered over its 1 cm column, while the AONumber field below it is
    ''' left-aligned.
    ''' </summary>
    Friend WithEvents AONumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents OnNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Zero height and hidden, so the group adds only its repeating header and leaves no space
    ''' after the rows.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Prints one 0.6 cm row per record, reading Number, Name, OffName and PanelName.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' D2 pads to two digits, so 5 prints as "# 05".
    ''' </summary>
    Friend WithEvents AONumber As Telerik.Reporting.TextBox
    Friend WithEvents OnName As Telerik.Reporting.TextBox
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    ''' <summary>
    ''' Sits at 1.2 cm and TitleLine2 at 1.36 cm, so together they draw a 19 cm double rule under
    ''' the title.
    ''' </summary>
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents OffNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents OffName As Telerik.Reporting.TextBox

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.AONumberHeader = New Telerik.Reporting.TextBox()
        Me.OnNameHeader = New Telerik.Reporting.TextBox()
        Me.ACUHeader = New Telerik.Reporting.TextBox()
        Me.OffNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.AONumber = New Telerik.Reporting.TextBox()
        Me.OnName = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
        Me.OffName = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AONumberHeader, Me.OnNameHeader, Me.ACUHeader, Me.OffNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'AONumberHeader
        '
        Me.AONumberHeader.CanGrow = True
        Me.AONumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.AONumberHeader.Name = "AONumberHeader"
        Me.AONumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.AONumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AONumberHeader.StyleName = "Caption"
        Me.AONumberHeader.Value = "#"
        '
        'OnNameHeader
        '
        Me.OnNameHeader.CanGrow = True
        Me.OnNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OnNameHeader.Name = "OnNameHeader"
        Me.OnNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OnNameHeader.StyleName = "Caption"
        Me.OnNameHeader.Value = "= My.Localize(""OnName"")"
        '
        'ACUHeader
        '
        Me.ACUHeader.CanGrow = True
        Me.ACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUHeader.Name = "ACUHeader"
        Me.ACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUHeader.StyleName = "Caption"
        Me.ACUHeader.Value = "= My.Localize(""ACU"")"
        '
        'OffNameHeader
        '
        Me.OffNameHeader.CanGrow = True
        Me.OffNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OffNameHeader.Name = "OffNameHeader"
        Me.OffNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OffNameHeader.StyleName = "Caption"
        Me.OffNameHeader.Value = "= My.Localize(""OffName"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AONumber, Me.OnName, Me.ACUName, Me.OffName})
        Me.Detail.Name = "Detail"
        '
        'AONumber
        '
        Me.AONumber.CanGrow = True
        Me.AONumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.AONumber.Name = "AONumber"
        Me.AONumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.AONumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.AONumber.StyleName = "Data"
        Me.AONumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'OnName
        '
        Me.OnName.CanGrow = True
        Me.OnName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OnName.Name = "OnName"
        Me.OnName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OnName.StyleName = "Data"
        Me.OnName.Value = "=Fields.Name"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.PanelName"
        '
        'OffName
        '
        Me.OffName.CanGrow = True
        Me.OffName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OffName.Name = "OffName"
        Me.OffName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OffName.StyleName = "Data"
        Me.OffName.Value = "=Fields.OffName"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine2, Me.TitleLine1, Me.ReportTitle})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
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
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""AuxiliaryOutputs"")"
        '
        'labelsGroup
        '
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "labelsGroup"
        '
        'SiteAuxiliaryOutputs
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteAuxiliaryOutputs"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Italic = False
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
        styleRule1.Style.Font.Strikeout = False
        styleRule1.Style.Font.Underline = False
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule2.Style.Color = System.Drawing.Color.Black
        styleRule2.Style.Font.Bold = True
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule3.Style.Font.Name = "Arial"
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Only builds the layout; no data source for the Fields expressions is set in this class.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
