Imports System.Drawing
Imports System.ComponentModel
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

''' <summary>
''' Lists one person's optional name/value pairs. The filter compares Person_ID as text with the
''' Person_ID report parameter.
''' </summary>
Public Class PersonOptionalFields
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Lays out a 13 cm wide report where each detail row puts Name in a 6 cm column and Value in a
    ''' 7 cm column, under one group whose header and footer take no height.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents OptionalFieldName As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldValue As Telerik.Reporting.TextBox
    Friend WithEvents GroupHeader As GroupHeaderSection
    Friend WithEvents GroupFooter As GroupFooterSection
    Private Sub InitializeComponent()
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.OptionalFieldName = New Telerik.Reporting.TextBox()
        Me.OptionalFieldValue = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Unit.Cm(0.0R)
        Me.GroupHeader.Name = "GroupHeader"
        '
        'Detail
        '
        Me.Detail.Height = Unit.Cm(0.5R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.OptionalFieldName, Me.OptionalFieldValue})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.Font.Size = Unit.Point(8.0R)
        '
        'OptionalFieldName
        '
        Me.OptionalFieldName.Location = New PointU(Unit.Cm(0.00010012308484874666R), Unit.Cm(0.0R))
        Me.OptionalFieldName.Name = "OptionalFieldName"
        Me.OptionalFieldName.Size = New SizeU(Unit.Cm(6.0R), Unit.Cm(0.5R))
        Me.OptionalFieldName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldName.Value = "=Fields.Name"
        '
        'OptionalFieldValue
        '
        Me.OptionalFieldValue.Location = New PointU(Unit.Cm(6.0R), Unit.Cm(0.0R))
        Me.OptionalFieldValue.Name = "OptionalFieldValue"
        Me.OptionalFieldValue.Size = New SizeU(Unit.Cm(7.0R), Unit.Cm(0.5R))
        Me.OptionalFieldValue.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldValue.Value = "=Fields.Value"
        '
        'PersonOptionalFields
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.Person_ID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.Person_ID.Value"))
        group1.GroupFooter = Me.GroupFooter
        group1.GroupHeader = Me.GroupHeader
        group1.Name = "group"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "PersonOptionalFields"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New MarginsU(Unit.Cm(0.0R), Unit.Cm(0.0R), Unit.Cm(0.0R), Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "Person_ID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Width = Unit.Cm(13.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' The Person_ID parameter, the filter and the layout are created by InitializeComponent, so a
    ''' caller sets the parameter value after construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
