Partial Class PersonReaderAccessCYVORIALs

    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim ReportParameter2 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ReaderName = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.TimeZoneName = New Telerik.Reporting.TextBox()
        Me.SubReportSchedules = New Telerik.Reporting.SubReport()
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
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReaderName})
        Me.GroupHeader.Name = "GroupHeader"
        '
        'ReaderName
        '
        Me.ReaderName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ReaderName.Name = "ReaderName"
        Me.ReaderName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderName.Style.Font.Bold = True
        Me.ReaderName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReaderName.Value = "= My.ReaderName(Fields.ReaderName, Fields.Direction)"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.TimeZoneName, Me.SubReportSchedules})
        Me.Detail.Name = "Detail"
        '
        'GroupName
        '
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupName.Value = "= Fields.GroupName"
        '
        'TimeZoneName
        '
        Me.TimeZoneName.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966" &
                "e-0000-0000-0000-0000846e966e"""))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966" &
                "e-2400-2400-2400-2400846e966e"""))
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.TimeZoneName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1, FormattingRule2})
        Me.TimeZoneName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TimeZoneName.Name = "TimeZoneName"
        Me.TimeZoneName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TimeZoneName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.TimeZoneName.Style.Font.Bold = False
        Me.TimeZoneName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.TimeZoneName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TimeZoneName.StyleName = ""
        Me.TimeZoneName.Value = "= My.NoAccessTimeZone(Fields.TimeZoneName)"
        '
        'SubReportSchedules
        '
        Me.SubReportSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.80000001192092896R))
        Me.SubReportSchedules.Name = "SubReportSchedules"
        InstanceReportSource1.ReportDocument = Nothing
        Me.SubReportSchedules.ReportSource = InstanceReportSource1
        Me.SubReportSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15R), Telerik.Reporting.Drawing.Unit.Cm(0.1000000014901161R))
        '
        'PersonReaderAccessCYVORIALs
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.SiteID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.SiteID.Value"))
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.CredentialID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.CredentialID.Value"))
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.ReaderID"))
        Group1.Name = "GroupReader"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "PersonReaderAccessCYVORIALs"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "SiteID"
        ReportParameter2.Name = "CredentialID"
        Me.ReportParameters.Add(ReportParameter1)
        Me.ReportParameters.Add(ReportParameter2)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(17R)

        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents ReaderName As Telerik.Reporting.TextBox
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents TimeZoneName As Telerik.Reporting.TextBox
    Friend WithEvents SubReportSchedules As Telerik.Reporting.SubReport
End Class
