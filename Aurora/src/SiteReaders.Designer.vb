Partial Class SiteReaders
    Inherits Telerik.Reporting.Report
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ReaderNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents AssignedDoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents IODirectionHeader As Telerik.Reporting.TextBox
    Friend WithEvents AntipassbackHeader As Telerik.Reporting.TextBox
    Friend WithEvents ACUNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents AssignedDoor As Telerik.Reporting.TextBox
    Friend WithEvents ReaderNumber As Telerik.Reporting.TextBox
    Friend WithEvents IODirection As Telerik.Reporting.TextBox
    Friend WithEvents Antipassback As Telerik.Reporting.TextBox
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Dim cellstyle1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim cellstyle2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim cellstyle3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim labelsGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ReaderNumberHeader = New Telerik.Reporting.TextBox()
        Me.AssignedDoorHeader = New Telerik.Reporting.TextBox()
        Me.IODirectionHeader = New Telerik.Reporting.TextBox()
        Me.AntipassbackHeader = New Telerik.Reporting.TextBox()
        Me.ACUNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.AssignedDoor = New Telerik.Reporting.TextBox()
        Me.ReaderNumber = New Telerik.Reporting.TextBox()
        Me.IODirection = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
        Me.Antipassback = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReaderNumberHeader, Me.AssignedDoorHeader, Me.IODirectionHeader, Me.AntipassbackHeader, Me.ACUNameHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ReaderNumberHeader
        '
        Me.ReaderNumberHeader.CanGrow = True
        Me.ReaderNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ReaderNumberHeader.Name = "ReaderNumberHeader"
        Me.ReaderNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReaderNumberHeader.StyleName = "Caption"
        Me.ReaderNumberHeader.Value = "#"
        '
        'AssignedDoorHeader
        '
        Me.AssignedDoorHeader.CanGrow = True
        Me.AssignedDoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.AssignedDoorHeader.Name = "AssignedDoorHeader"
        Me.AssignedDoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.AssignedDoorHeader.StyleName = "Caption"
        Me.AssignedDoorHeader.Value = "= My.Localize(""AssignedDoor"")"
        '
        'IODirectionHeader
        '
        Me.IODirectionHeader.CanGrow = True
        Me.IODirectionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.IODirectionHeader.Name = "IODirectionHeader"
        Me.IODirectionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IODirectionHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IODirectionHeader.StyleName = "Caption"
        Me.IODirectionHeader.Value = "= My.Localize(""Direction"")"
        '
        'AntipassbackHeader
        '
        Me.AntipassbackHeader.CanGrow = True
        Me.AntipassbackHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(9.992122068069875E-05R))
        Me.AntipassbackHeader.Name = "AntipassbackHeader"
        Me.AntipassbackHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.AntipassbackHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AntipassbackHeader.StyleName = "Caption"
        Me.AntipassbackHeader.Value = "= My.Localize(""Antipassback"")"
        '
        'ACUNameHeader
        '
        Me.ACUNameHeader.CanGrow = True
        Me.ACUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.00010002215276472270R))
        Me.ACUNameHeader.Name = "ACUNameHeader"
        Me.ACUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUNameHeader.StyleName = "Caption"
        Me.ACUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AssignedDoor, Me.ReaderNumber, Me.IODirection, Me.ACUName, Me.Antipassback})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'AssignedDoor
        '
        Me.AssignedDoor.CanGrow = True
        Me.AssignedDoor.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.AssignedDoor.Name = "AssignedDoor"
        Me.AssignedDoor.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.AssignedDoor.StyleName = "Data"
        Me.AssignedDoor.Value = "= Fields.DoorName"
        '
        'ReaderNumber
        '
        Me.ReaderNumber.CanGrow = True
        Me.ReaderNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ReaderNumber.Name = "ReaderNumber"
        Me.ReaderNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ReaderNumber.StyleName = "Data"
        Me.ReaderNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'IODirection
        '
        Me.IODirection.CanGrow = True
        Me.IODirection.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.IODirection.Name = "IODirection"
        Me.IODirection.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IODirection.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.IODirection.StyleName = "Data"
        Me.IODirection.Value = "= My.Direction(Fields.Direction)"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.PanelName"
        '
        'Antipassback
        '
        Me.Antipassback.CanGrow = True
        Me.Antipassback.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Antipassback.Name = "Antipassback"
        Me.Antipassback.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Antipassback.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Antipassback.StyleName = "Data"
        Me.Antipassback.Value = "= My.YesNothing(Fields.AntiPassback)"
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
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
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
        Me.ReportTitle.Value = "= My.Localize(""Readers"")"
        '
        'labelsGroup
        '
        labelsGroup.GroupFooter = Me.GroupFooter
        labelsGroup.GroupHeader = Me.GroupHeader
        labelsGroup.Name = "labelsGroup"
        '
        'SiteReaders
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteReaders"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        cellstyle1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        cellstyle1.Style.Color = System.Drawing.Color.Black
        cellstyle1.Style.Font.Bold = True
        cellstyle1.Style.Font.Italic = False
        cellstyle1.Style.Font.Name = "Arial"
        cellstyle1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        cellstyle1.Style.Font.Strikeout = False
        cellstyle1.Style.Font.Underline = False
        cellstyle2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        cellstyle2.Style.Color = System.Drawing.Color.Black
        cellstyle2.Style.Font.Bold = True
        cellstyle2.Style.Font.Name = "Arial"
        cellstyle2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        cellstyle2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        cellstyle3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        cellstyle3.Style.Font.Name = "Arial"
        cellstyle3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        cellstyle3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {cellstyle1, cellstyle2, cellstyle3})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
