''' <summary>
''' Shows only rows whose VisitID equals the VisitID report parameter.
''' </summary>
Public Class VisitorInformationVisitedPeople
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Each data row renders as one 0.6 cm line, and CanGrow lets it grow when text wraps.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    ''' <summary>
    ''' 9 cm here plus 5 cm type fills the 14 cm width.
    ''' </summary>
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents PersonType As Telerik.Reporting.TextBox
    Private Sub InitializeComponent()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.PersonType = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonName, Me.PersonType})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        Me.Detail.Style.Visible = True
        '
        'PersonName
        '
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonName.Style.Font.Name = "Arial"
        Me.PersonName.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonName.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonName.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonName.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonName.StyleName = ""
        Me.PersonName.Value = "= Fields.PersonName"
        '
        'PersonType
        '
        Me.PersonType.CanGrow = True
        Me.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonType.Name = "PersonType"
        Me.PersonType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonType.Style.Font.Name = "Arial"
        Me.PersonType.Style.Padding.Bottom = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonType.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonType.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonType.Style.Padding.Top = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonType.StyleName = ""
        Me.PersonType.Value = "=My.Localize(Fields.PersonType)"
        '
        'VisitorInformationVisitedPeople
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.VisitID", Telerik.Reporting.FilterOperator.Equal, "=Parameters.VisitID.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail})
        Me.Name = "VisitorInformationVisitedPeople"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Mm(CType(0R, Single)), Telerik.Reporting.Drawing.Unit.Mm(CType(0R, Single)), Telerik.Reporting.Drawing.Unit.Mm(CType(0R, Single)), Telerik.Reporting.Drawing.Unit.Mm(CType(25.4R, Single)))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "VisitID"
        Me.ReportParameters.Add(ReportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Style.Visible = True
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.TextItemBase)), New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.HtmlTextBox))})
        StyleRule1.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Point(CType(2R, Single))
        StyleRule1.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Point(CType(2R, Single))
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(CType(14R, Single))
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Builds the layout, the filter and the VisitID parameter, so callers set that parameter
    ''' before rendering.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

    End Sub
End Class
