Partial Class SiteDoors
    Inherits Telerik.Reporting.Report

    Private Sub InitializeComponent()
        Dim titleStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim captionStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim dataStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.DoorNumber = New Telerik.Reporting.TextBox()
        Me.DoorName = New Telerik.Reporting.TextBox()
        Me.RelayUnlockTime = New Telerik.Reporting.TextBox()
        Me.DoorHeldOpen = New Telerik.Reporting.TextBox()
        Me.OperationMode = New Telerik.Reporting.TextBox()
        Me.OperationModeHeader = New Telerik.Reporting.TextBox()
        Me.DoorHeldOpenHeader = New Telerik.Reporting.TextBox()
        Me.RelayUnlockTimeHeader = New Telerik.Reporting.TextBox()
        Me.ForcedEntryOutput = New Telerik.Reporting.TextBox()
        Me.AlarmHeldOpen = New Telerik.Reporting.TextBox()
        Me.ForcedEntryOutputHeader = New Telerik.Reporting.TextBox()
        Me.ExtendedEntryHeader = New Telerik.Reporting.TextBox()
        Me.ExtendedEntry = New Telerik.Reporting.TextBox()
        Me.AlarmHeldOpenHeader = New Telerik.Reporting.TextBox()
        Me.PanelNameHeader = New Telerik.Reporting.TextBox()
        Me.HeaderLine = New Telerik.Reporting.Shape()
        Me.ExtendedEntryDoorHeader = New Telerik.Reporting.TextBox()
        Me.ExtendedEntryDoor = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(5.600000381469727R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.DoorNumber, Me.DoorName, Me.RelayUnlockTime, Me.DoorHeldOpen, Me.OperationMode, Me.OperationModeHeader, Me.DoorHeldOpenHeader, Me.RelayUnlockTimeHeader, Me.ForcedEntryOutput, Me.AlarmHeldOpen, Me.ForcedEntryOutputHeader, Me.ExtendedEntryHeader, Me.ExtendedEntry, Me.AlarmHeldOpenHeader, Me.PanelNameHeader, Me.HeaderLine, Me.ExtendedEntryDoorHeader, Me.ExtendedEntryDoor})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'DoorNumber
        '
        Me.DoorNumber.CanGrow = True
        Me.DoorNumber.Format = ""
        Me.DoorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R), Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R))
        Me.DoorNumber.Name = "DoorNumber"
        Me.DoorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DoorNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.DoorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.DoorNumber.StyleName = "Caption"
        Me.DoorNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'DoorName
        '
        Me.DoorName.CanGrow = True
        Me.DoorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R))
        Me.DoorName.Name = "DoorName"
        Me.DoorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DoorName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.DoorName.StyleName = "Caption"
        Me.DoorName.Value = "=Fields.Name"
        '
        'RelayUnlockTime
        '
        Me.RelayUnlockTime.CanGrow = True
        Me.RelayUnlockTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(1.9999996423721313R))
        Me.RelayUnlockTime.Name = "RelayUnlockTime"
        Me.RelayUnlockTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.RelayUnlockTime.StyleName = "Data"
        Me.RelayUnlockTime.Value = "=Fields.RelayUnlockTime"
        '
        'DoorHeldOpen
        '
        Me.DoorHeldOpen.CanGrow = True
        Me.DoorHeldOpen.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(3.799999237060547R))
        Me.DoorHeldOpen.Name = "DoorHeldOpen"
        Me.DoorHeldOpen.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DoorHeldOpen.StyleName = "Data"
        Me.DoorHeldOpen.Value = "=Fields.DoorHeldOpenTime"
        '
        'OperationMode
        '
        Me.OperationMode.CanGrow = True
        Me.OperationMode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(1.3999996185302734R))
        Me.OperationMode.Name = "OperationMode"
        Me.OperationMode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OperationMode.StyleName = "Data"
        Me.OperationMode.Value = "= My.DoorOperationMode(Fields.OperationMode)"
        '
        'OperationModeHeader
        '
        Me.OperationModeHeader.CanGrow = True
        Me.OperationModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(1.3999996185302734R))
        Me.OperationModeHeader.Name = "OperationModeHeader"
        Me.OperationModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OperationModeHeader.StyleName = "Caption"
        Me.OperationModeHeader.Value = "= My.Localize(""OperationMode"")"
        '
        'DoorHeldOpenHeader
        '
        Me.DoorHeldOpenHeader.CanGrow = True
        Me.DoorHeldOpenHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(3.799999237060547R))
        Me.DoorHeldOpenHeader.Name = "DoorHeldOpenHeader"
        Me.DoorHeldOpenHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DoorHeldOpenHeader.StyleName = "Caption"
        Me.DoorHeldOpenHeader.Value = "= My.Localize(""DoorHeldOpenDelay"")"
        '
        'RelayUnlockTimeHeader
        '
        Me.RelayUnlockTimeHeader.CanGrow = True
        Me.RelayUnlockTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(1.9999996423721313R))
        Me.RelayUnlockTimeHeader.Name = "RelayUnlockTimeHeader"
        Me.RelayUnlockTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.RelayUnlockTimeHeader.StyleName = "Caption"
        Me.RelayUnlockTimeHeader.Value = "= My.Localize(""RelayUnlockTime"")"
        '
        'ForcedEntryOutput
        '
        Me.ForcedEntryOutput.CanGrow = True
        Me.ForcedEntryOutput.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(2.5999996662139893R))
        Me.ForcedEntryOutput.Name = "ForcedEntryOutput"
        Me.ForcedEntryOutput.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ForcedEntryOutput.StyleName = "Data"
        Me.ForcedEntryOutput.Value = "=My.NotAssigned(Fields.FEOName)"
        '
        'AlarmHeldOpen
        '
        Me.AlarmHeldOpen.CanGrow = True
        Me.AlarmHeldOpen.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.50333309173584R), Telerik.Reporting.Drawing.Unit.Cm(4.999999523162842R))
        Me.AlarmHeldOpen.Name = "AlarmHeldOpen"
        Me.AlarmHeldOpen.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.AlarmHeldOpen.StyleName = "Data"
        Me.AlarmHeldOpen.Value = "=My.NotAssigned(Fields.DHOName)"
        '
        'ForcedEntryOutputHeader
        '
        Me.ForcedEntryOutputHeader.CanGrow = True
        Me.ForcedEntryOutputHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(2.5999996662139893R))
        Me.ForcedEntryOutputHeader.Name = "ForcedEntryOutputHeader"
        Me.ForcedEntryOutputHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ForcedEntryOutputHeader.StyleName = "Caption"
        Me.ForcedEntryOutputHeader.Value = "= My.Localize(""AlarmOnForcedEntryOutput"")"
        '
        'ExtendedEntryHeader
        '
        Me.ExtendedEntryHeader.CanGrow = True
        Me.ExtendedEntryHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R))
        Me.ExtendedEntryHeader.Name = "ExtendedEntryHeader"
        Me.ExtendedEntryHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedEntryHeader.StyleName = "Caption"
        Me.ExtendedEntryHeader.Value = "= My.Localize(""ExtendedEntry"")"
        '
        'ExtendedEntry
        '
        Me.ExtendedEntry.CanGrow = True
        Me.ExtendedEntry.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.50333309173584R), Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R))
        Me.ExtendedEntry.Name = "ExtendedEntry"
        Me.ExtendedEntry.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedEntry.StyleName = "Data"
        Me.ExtendedEntry.Value = "=Fields.AccessibilityRelayUnlockTime"
        '
        'AlarmHeldOpenHeader
        '
        Me.AlarmHeldOpenHeader.CanGrow = True
        Me.AlarmHeldOpenHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(4.999999523162842R))
        Me.AlarmHeldOpenHeader.Name = "AlarmHeldOpenHeader"
        Me.AlarmHeldOpenHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.AlarmHeldOpenHeader.StyleName = "Caption"
        Me.AlarmHeldOpenHeader.Value = "= My.Localize(""AlarmHeldOpenTimerOutput"")"
        '
        'PanelNameHeader
        '
        Me.PanelNameHeader.CanGrow = True
        Me.PanelNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R))
        Me.PanelNameHeader.Name = "PanelNameHeader"
        Me.PanelNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.999898910522461R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PanelNameHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PanelNameHeader.StyleName = "Caption"
        Me.PanelNameHeader.Value = "=Fields.PanelName"
        '
        'HeaderLine
        '
        Me.HeaderLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.100000023841858R))
        Me.HeaderLine.Name = "HeaderLine"
        Me.HeaderLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.HeaderLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.HeaderLine.Style.Color = System.Drawing.SystemColors.Highlight
        Me.HeaderLine.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'ExtendedEntryDoorHeader
        '
        Me.ExtendedEntryDoorHeader.CanGrow = True
        Me.ExtendedEntryDoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(4.399999618530273R))
        Me.ExtendedEntryDoorHeader.Name = "ExtendedEntryDoorHeader"
        Me.ExtendedEntryDoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedEntryDoorHeader.StyleName = "Caption"
        Me.ExtendedEntryDoorHeader.Value = "= My.Localize(""ExtendedEntryDoorHeldOpen"")"
        '
        'ExtendedEntryDoor
        '
        Me.ExtendedEntryDoor.CanGrow = True
        Me.ExtendedEntryDoor.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.50333309173584R), Telerik.Reporting.Drawing.Unit.Cm(4.399999618530273R))
        Me.ExtendedEntryDoor.Name = "ExtendedEntryDoor"
        Me.ExtendedEntryDoor.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedEntryDoor.StyleName = "Data"
        Me.ExtendedEntryDoor.Value = "=Fields.AccessibilityDoorHeldOpenTime"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.5R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Doors"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'SiteDoors
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail, Me.ReportHeader})
        Me.Name = "DoorTimerSettings"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        titleStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        titleStyleRule.Style.Color = System.Drawing.Color.Black
        titleStyleRule.Style.Font.Bold = True
        titleStyleRule.Style.Font.Italic = False
        titleStyleRule.Style.Font.Name = "Arial"
        titleStyleRule.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        titleStyleRule.Style.Font.Strikeout = False
        titleStyleRule.Style.Font.Underline = False
        captionStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        captionStyleRule.Style.Color = System.Drawing.Color.Black
        captionStyleRule.Style.Font.Bold = True
        captionStyleRule.Style.Font.Name = "Arial"
        captionStyleRule.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        captionStyleRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        dataStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        dataStyleRule.Style.Font.Name = "Arial"
        dataStyleRule.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        dataStyleRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {titleStyleRule, captionStyleRule, dataStyleRule})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents DoorNumber As Telerik.Reporting.TextBox
    Friend WithEvents DoorName As Telerik.Reporting.TextBox
    Friend WithEvents RelayUnlockTime As Telerik.Reporting.TextBox
    Friend WithEvents DoorHeldOpen As Telerik.Reporting.TextBox
    Friend WithEvents OperationMode As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents OperationModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorHeldOpenHeader As Telerik.Reporting.TextBox
    Friend WithEvents RelayUnlockTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents ForcedEntryOutput As Telerik.Reporting.TextBox
    Friend WithEvents AlarmHeldOpen As Telerik.Reporting.TextBox
    Friend WithEvents ForcedEntryOutputHeader As Telerik.Reporting.TextBox
    Friend WithEvents ExtendedEntryHeader As Telerik.Reporting.TextBox
    Friend WithEvents ExtendedEntry As Telerik.Reporting.TextBox
    Friend WithEvents AlarmHeldOpenHeader As Telerik.Reporting.TextBox
    Friend WithEvents PanelNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents HeaderLine As Telerik.Reporting.Shape
    Friend WithEvents ExtendedEntryDoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents ExtendedEntryDoor As Telerik.Reporting.TextBox
End Class
