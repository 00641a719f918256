''' <summary>
''' The lone group has no grouping expression, so its header is a caption row repeated on every
''' page. Columns start at 0, 5, 9.5 and 14.5 cm and fill the 19 cm width.
''' </summary>
Public Class SiteGlobalIOs
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Builds the entire layout in InitializeComponent, so every section, text box and style rule
    ''' exists once construction returns.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Required by the Telerik Reporting Designer
    Private Sub InitializeComponent()
        Dim group2 As New Telerik.Reporting.Group()
        Dim styleRule1 As New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.InputHeader = New Telerik.Reporting.TextBox()
        Me.OutputHeader = New Telerik.Reporting.TextBox()
        Me.OutputACUHeader = New Telerik.Reporting.TextBox()
        Me.ACUNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Input = New Telerik.Reporting.TextBox()
        Me.OutputACU = New Telerik.Reporting.TextBox()
        Me.Output = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.InputHeader, Me.OutputHeader, Me.OutputACUHeader, Me.ACUNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'InputHeader
        '
        Me.InputHeader.CanGrow = True
        Me.InputHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.InputHeader.Name = "InputHeader"
        Me.InputHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.InputHeader.StyleName = "Caption"
        Me.InputHeader.Value = "= My.Localize(""InputTrigger"")"
        '
        'OutputHeader
        '
        Me.OutputHeader.CanGrow = True
        Me.OutputHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.OutputHeader.Name = "OutputHeader"
        Me.OutputHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OutputHeader.StyleName = "Caption"
        Me.OutputHeader.Value = "= My.Localize(""Output"")"
        '
        'OutputACUHeader
        '
        Me.OutputACUHeader.CanGrow = True
        Me.OutputACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.OutputACUHeader.Name = "OutputACUHeader"
        Me.OutputACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OutputACUHeader.StyleName = "Caption"
        Me.OutputACUHeader.Value = "= My.Localize(""OutputACU"")"
        '
        'ACUNameHeader
        '
        Me.ACUNameHeader.CanGrow = True
        Me.ACUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ACUNameHeader.Name = "ACUNameHeader"
        Me.ACUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUNameHeader.StyleName = "Caption"
        Me.ACUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Input, Me.OutputACU, Me.Output, Me.ACUName})
        Me.Detail.Name = "Detail"
        '
        'Input
        '
        Me.Input.CanGrow = True
        Me.Input.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Input.Name = "Input"
        Me.Input.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Input.StyleName = "Data"
        Me.Input.Value = "= IIf(Fields.DoorName IS Null, IIf(Fields.IOCBInName IS Null, Fields.InputName," &
    " Fields.IOCBInName), Fields.DoorName)"
        '
        'OutputACU
        '
        Me.OutputACU.CanGrow = True
        Me.OutputACU.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.OutputACU.Name = "OutputACU"
        Me.OutputACU.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OutputACU.StyleName = "Data"
        Me.OutputACU.Value = "=Fields.PanelOutName"
        '
        'Output
        '
        Me.Output.CanGrow = True
        Me.Output.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Output.Name = "Output"
        Me.Output.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Output.StyleName = "Data"
        Me.Output.Value = "= IIf(Fields.IOCBOutName IS Null, Fields.AOName, Fields.IOCBOutName)"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.PanelName"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine2, Me.TitleLine1, Me.ReportTitle})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""GlobalIOs"")"
        '
        'Group1
        '
        group2.GroupFooter = Me.GroupFooter
        group2.GroupHeader = Me.GroupHeader
        group2.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group2})
        '
        'SiteGlobalIOs
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteGlobalIOs"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Shows DoorName, else IOCBInName, else InputName.
    ''' </summary>
    Friend WithEvents Input As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows PanelOutName and sits at 5 cm, so it is the second column, before Output.
    ''' </summary>
    Friend WithEvents OutputACU As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows IOCBOutName, or AOName when IOCBOutName is null.
    ''' </summary>
    Friend WithEvents Output As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    ''' <summary>
    ''' Has zero height and is hidden, so the group adds no footer row.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents InputHeader As Telerik.Reporting.TextBox
    Friend WithEvents OutputHeader As Telerik.Reporting.TextBox
    Friend WithEvents OutputACUHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    ''' <summary>
    ''' Sits at 1.36 cm, just below TitleLine1 at 1.2 cm, so the two lines form a double rule under
    ''' the title.
    ''' </summary>
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ACUNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
End Class
