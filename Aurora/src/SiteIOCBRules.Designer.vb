Partial Class SiteIOCBRules
    Inherits Telerik.Reporting.Report

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim DetailGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PrimaryInputHeader = New Telerik.Reporting.TextBox()
        Me.OperatorRuleHeader = New Telerik.Reporting.TextBox()
        Me.SecondaryInputHeader = New Telerik.Reporting.TextBox()
        Me.IOCBOutputHeader = New Telerik.Reporting.TextBox()
        Me.ModeHeader = New Telerik.Reporting.TextBox()
        Me.ACUNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Mode = New Telerik.Reporting.TextBox()
        Me.IOCBOutput = New Telerik.Reporting.TextBox()
        Me.SecondaryInput = New Telerik.Reporting.TextBox()
        Me.OperatorRule = New Telerik.Reporting.TextBox()
        Me.PrimaryInput = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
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
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PrimaryInputHeader, Me.OperatorRuleHeader, Me.SecondaryInputHeader, Me.IOCBOutputHeader, Me.ModeHeader, Me.ACUNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'PrimaryInputHeader
        '
        Me.PrimaryInputHeader.CanGrow = True
        Me.PrimaryInputHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PrimaryInputHeader.Name = "PrimaryInputHeader"
        Me.PrimaryInputHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.4999997615814209R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PrimaryInputHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.PrimaryInputHeader.StyleName = "Caption"
        Me.PrimaryInputHeader.Value = "= My.Localize(""PrimaryInput"")"
        '
        'OperatorRuleHeader
        '
        Me.OperatorRuleHeader.CanGrow = True
        Me.OperatorRuleHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.5002000331878662R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OperatorRuleHeader.Name = "OperatorRuleHeader"
        Me.OperatorRuleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.9997999668121338R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OperatorRuleHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.OperatorRuleHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.OperatorRuleHeader.StyleName = "Caption"
        Me.OperatorRuleHeader.Value = "= My.Localize(""OperatorPrompt"")"
        '
        'SecondaryInputHeader
        '
        Me.SecondaryInputHeader.CanGrow = True
        Me.SecondaryInputHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.5002002716064453R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.SecondaryInputHeader.Name = "SecondaryInputHeader"
        Me.SecondaryInputHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.4997994899749756R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SecondaryInputHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.SecondaryInputHeader.StyleName = "Caption"
        Me.SecondaryInputHeader.Value = "= My.Localize(""SecondaryInput"")"
        '
        'IOCBOutputHeader
        '
        Me.IOCBOutputHeader.CanGrow = True
        Me.IOCBOutputHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IOCBOutputHeader.Name = "IOCBOutputHeader"
        Me.IOCBOutputHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IOCBOutputHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.IOCBOutputHeader.StyleName = "Caption"
        Me.IOCBOutputHeader.Value = "= My.Localize(""Output"")"
        '
        'ModeHeader
        '
        Me.ModeHeader.CanGrow = True
        Me.ModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ModeHeader.Name = "ModeHeader"
        Me.ModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ModeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ModeHeader.StyleName = "Caption"
        Me.ModeHeader.Value = "= My.Localize(""Mode"")"
        '
        'ACUNameHeader
        '
        Me.ACUNameHeader.CanGrow = True
        Me.ACUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUNameHeader.Name = "ACUNameHeader"
        Me.ACUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUNameHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ACUNameHeader.StyleName = "Caption"
        Me.ACUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.59999990463256836R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Mode, Me.IOCBOutput, Me.SecondaryInput, Me.OperatorRule, Me.PrimaryInput, Me.ACUName})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'Mode
        '
        Me.Mode.CanGrow = True
        Me.Mode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Mode.Name = "Mode"
        Me.Mode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Mode.StyleName = "Data"
        Me.Mode.Value = "= My.IOCBRuleMode(Fields.Mode)"
        '
        'IOCBOutput
        '
        Me.IOCBOutput.CanGrow = True
        Me.IOCBOutput.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.IOCBOutput.Name = "IOCBOutput"
        Me.IOCBOutput.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IOCBOutput.StyleName = "Data"
        Me.IOCBOutput.Value = "=Fields.OutIOCB"
        '
        'SecondaryInput
        '
        Me.SecondaryInput.CanGrow = True
        Me.SecondaryInput.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.SecondaryInput.Name = "SecondaryInput"
        Me.SecondaryInput.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SecondaryInput.StyleName = "Data"
        Me.SecondaryInput.Value = "= My.FieldNotUsed(Fields.SIIOCB)"
        '
        'OperatorRule
        '
        Me.OperatorRule.CanGrow = True
        Me.OperatorRule.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OperatorRule.Name = "OperatorRule"
        Me.OperatorRule.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.OperatorRule.StyleName = "Data"
        Me.OperatorRule.Value = "= My.InputOperator(Fields.InputOperator)"
        '
        'PrimaryInput
        '
        Me.PrimaryInput.CanGrow = True
        Me.PrimaryInput.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PrimaryInput.Name = "PrimaryInput"
        Me.PrimaryInput.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PrimaryInput.StyleName = "Data"
        Me.PrimaryInput.Value = "=Fields.PIIOCB"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.Name"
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
        Me.TitleLine2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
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
        Me.ReportTitle.Value = "= My.Localize(""IOCBRules"")"
        '
        'DetailGroup1
        '
        DetailGroup1.GroupFooter = Me.GroupFooter
        DetailGroup1.GroupHeader = Me.GroupHeader
        DetailGroup1.Name = "Group1"
        '
        'SiteIOCBRules
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {DetailGroup1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteIOCBRules"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents PrimaryInputHeader As Telerik.Reporting.TextBox
    Friend WithEvents Mode As Telerik.Reporting.TextBox
    Friend WithEvents IOCBOutput As Telerik.Reporting.TextBox
    Friend WithEvents SecondaryInput As Telerik.Reporting.TextBox
    Friend WithEvents OperatorRule As Telerik.Reporting.TextBox
    Friend WithEvents PrimaryInput As Telerik.Reporting.TextBox
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
    Friend WithEvents OperatorRuleHeader As Telerik.Reporting.TextBox
    Friend WithEvents SecondaryInputHeader As Telerik.Reporting.TextBox
    Friend WithEvents IOCBOutputHeader As Telerik.Reporting.TextBox
    Friend WithEvents ModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
End Class
