''' <summary>
''' The emergency contacts of a response instruction (EmergencyContact: Number, Details).
''' </summary>
Public Class EmergencyContacts
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ContactNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents ContactNumber As Telerik.Reporting.TextBox
    Friend WithEvents DetailsHeader As Telerik.Reporting.TextBox
    Friend WithEvents Details As Telerik.Reporting.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine = New Telerik.Reporting.Shape()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ContactNumberHeader = New Telerik.Reporting.TextBox()
        Me.ContactNumber = New Telerik.Reporting.TextBox()
        Me.DetailsHeader = New Telerik.Reporting.TextBox()
        Me.Details = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.ContactNumberHeader, Me.DetailsHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""EmergencyContacts"")"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ContactNumberHeader
        '
        Me.ContactNumberHeader.CanGrow = True
        Me.ContactNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.ContactNumberHeader.Name = "ContactNumberHeader"
        Me.ContactNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ContactNumberHeader.StyleName = "Caption"
        Me.ContactNumberHeader.Value = "= My.Localize(""Number"")"
        '
        'ContactNumber
        '
        Me.ContactNumber.CanGrow = True
        Me.ContactNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ContactNumber.Name = "ContactNumber"
        Me.ContactNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ContactNumber.StyleName = "Data"
        Me.ContactNumber.Value = "=Fields.Number"
        '
        'DetailsHeader
        '
        Me.DetailsHeader.CanGrow = True
        Me.DetailsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.DetailsHeader.Name = "DetailsHeader"
        Me.DetailsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.DetailsHeader.StyleName = "Caption"
        Me.DetailsHeader.Value = "= My.Localize(""Details"")"
        '
        'Details
        '
        Me.Details.CanGrow = True
        Me.Details.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Details.Name = "Details"
        Me.Details.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.Details.StyleName = "Data"
        Me.Details.Value = "=Fields.Details"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ContactNumber, Me.Details})
        Me.Detail.Name = "Detail"
        '
        'EmergencyContacts
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "EmergencyContacts"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        styleRule3.Style.Color = System.Drawing.Color.Navy
        styleRule3.Style.Font.Bold = True
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
