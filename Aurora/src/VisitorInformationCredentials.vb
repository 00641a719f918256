''' <summary>
''' Subreport of one visitor's credentials. Rows are kept only where CStr(PersonID) equals the
''' PersonID parameter, so the parameter must carry the id in that same string form.
''' </summary>
Public Class VisitorInformationCredentials
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Sections, the PersonID parameter and the row filter are all created in InitializeComponent;
    ''' nothing else is set up here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    '''<summary>
    '''Required method for Telerik Reporting designer support - do not change
    '''the contents of this method with the code editor.
    '''</summary>
    Private Sub InitializeComponent()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.CredentialType = New Telerik.Reporting.TextBox()
        Me.CredentialDescription = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.DescriptionHeader = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = True
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000008344650269R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.CredentialHeader, Me.TextBox1, Me.DescriptionHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = false
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51,Byte),Integer), CType(CType(153,Byte),Integer), CType(CType(255,Byte),Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = true
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CredentialHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.CredentialHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51,Byte),Integer), CType(CType(152,Byte),Integer), CType(CType(255,Byte),Integer))
        Me.CredentialHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.Style.Color = System.Drawing.Color.Navy
        Me.CredentialHeader.Style.Font.Bold = true
        Me.CredentialHeader.Style.Font.Name = "Arial"
        Me.CredentialHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        Me.CredentialHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialHeader.StyleName = ""
        Me.CredentialHeader.Value = "= My.Localize(""Credentials"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Credential, Me.CredentialType, Me.CredentialDescription})
        Me.Detail.KeepTogether = false
        Me.Detail.Name = "Detail"
        '
        'Credential
        '
        Me.Credential.CanGrow = true
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Credential.Style.Font.Bold = true
        Me.Credential.Style.Font.Name = "Arial"
        Me.Credential.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "=iif(Substr(Fields.CredentialNumber,0,1) = ""."", Substr(Fields.CredentialNumber" & _ 
            ",1, Len(Fields.CredentialNumber) - 1), Fields.CredentialNumber)"
        '
        'CredentialType
        '
        Me.CredentialType.CanGrow = true
        Me.CredentialType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.CredentialType.Name = "CredentialType"
        Me.CredentialType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CredentialType.Style.Font.Name = "Arial"
        Me.CredentialType.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.CredentialType.StyleName = "Data"
        Me.CredentialType.Value = "= My.CredentialType(Fields.CredentialType)"
        '
        'CredentialDescription
        '
        Me.CredentialDescription.CanGrow = true
        Me.CredentialDescription.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.CredentialDescription.Name = "CredentialDescription"
        Me.CredentialDescription.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CredentialDescription.Style.Font.Name = "Arial"
        Me.CredentialDescription.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.CredentialDescription.StyleName = "Data"
        Me.CredentialDescription.Value = "=Fields.CredentialDescription"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TextBox1.Style.Font.Bold = true
        Me.TextBox1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.TextBox1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox1.Value = "= My.Localize(""Type"")"
        '
        'DescriptionHeader
        '
        Me.DescriptionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DescriptionHeader.Name = "DescriptionHeader"
        Me.DescriptionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DescriptionHeader.Style.Font.Bold = true
        Me.DescriptionHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.DescriptionHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DescriptionHeader.Value = "= My.Localize(""Description"")"
        '
        'VisitorInformationCredentials
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.PersonID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.PersonID.Value"))
        Dim labelsGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        labelsGroup1.GroupFooter = Me.GroupFooter
        labelsGroup1.GroupHeader = Me.GroupHeader
        labelsGroup1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "VisitorInformationCredentials"
        Me.PageSettings.Landscape = false
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Mm(0R), Telerik.Reporting.Drawing.Unit.Mm(0R), Telerik.Reporting.Drawing.Unit.Mm(0R), Telerik.Reporting.Drawing.Unit.Mm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        reportParameter1.Name = "PersonID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        styleRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(214,Byte),Integer), CType(CType(97,Byte),Integer), CType(CType(74,Byte),Integer))
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule2.Style.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(140,Byte),Integer), CType(CType(174,Byte),Integer), CType(CType(173,Byte),Integer))
        styleRule2.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(115,Byte),Integer), CType(CType(168,Byte),Integer), CType(CType(212,Byte),Integer))
        styleRule2.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Dotted
        styleRule2.Style.BorderWidth.Default = Telerik.Reporting.Drawing.Unit.Pixel(1R)
        styleRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(228,Byte),Integer), CType(CType(238,Byte),Integer), CType(CType(243,Byte),Integer))
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule3.Style.Font.Name = "Arial"
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(8R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Dim styleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        styleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        styleRule4.Style.Font.Name = "Arial"
        styleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(7R)
        styleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3, styleRule4})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Shows CredentialNumber without one leading dot, so ".A123" displays as "A123"; other values
    ''' pass through unchanged.
    ''' </summary>
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents CredentialType As Telerik.Reporting.TextBox
    Friend WithEvents CredentialDescription As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Type column heading; its 7.5 cm offset and 6 cm width match CredentialType so it sits above
    ''' that column.
    ''' </summary>
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents DescriptionHeader As Telerik.Reporting.TextBox
End Class
