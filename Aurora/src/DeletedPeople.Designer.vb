Partial Class DeletedPeople
    Inherits Telerik.Reporting.Report
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents PersonDetailSection As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents DeletedBy As Telerik.Reporting.TextBox
    Friend WithEvents CredentialTable As Telerik.Reporting.Table
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialDescriptionHeader As Telerik.Reporting.TextBox
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents CredentialType As Telerik.Reporting.TextBox
    Friend WithEvents CredentialDescription As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DeletedPeople))
        Dim TableGroup1 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup2 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup3 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup4 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim reportGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.CredentialTypeHeader = New Telerik.Reporting.TextBox()
        Me.CredentialDescriptionHeader = New Telerik.Reporting.TextBox()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.PersonDetailSection = New Telerik.Reporting.DetailSection()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.DeletedBy = New Telerik.Reporting.TextBox()
        Me.CredentialTable = New Telerik.Reporting.Table()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.CredentialType = New Telerik.Reporting.TextBox()
        Me.CredentialDescription = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = True
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.000624656677246R), Telerik.Reporting.Drawing.Unit.Cm(0.6085416078567505R))
        Me.CredentialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.Style.Font.Bold = True
        Me.CredentialHeader.Style.LineColor = System.Drawing.Color.Black
        Me.CredentialHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialHeader.StyleName = "Caption"
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'CredentialTypeHeader
        '
        Me.CredentialTypeHeader.CanGrow = True
        Me.CredentialTypeHeader.Name = "CredentialTypeHeader"
        Me.CredentialTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.006039619445801R), Telerik.Reporting.Drawing.Unit.Cm(0.6085416078567505R))
        Me.CredentialTypeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.CredentialTypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialTypeHeader.Style.Color = System.Drawing.Color.Black
        Me.CredentialTypeHeader.Style.Font.Bold = True
        Me.CredentialTypeHeader.Style.LineColor = System.Drawing.Color.Black
        Me.CredentialTypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialTypeHeader.StyleName = "Caption"
        Me.CredentialTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'CredentialDescriptionHeader
        '
        Me.CredentialDescriptionHeader.CanGrow = True
        Me.CredentialDescriptionHeader.Name = "CredentialDescriptionHeader"
        Me.CredentialDescriptionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.006039142608643R), Telerik.Reporting.Drawing.Unit.Cm(0.6085416078567505R))
        Me.CredentialDescriptionHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.CredentialDescriptionHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialDescriptionHeader.Style.Color = System.Drawing.Color.Black
        Me.CredentialDescriptionHeader.Style.Font.Bold = True
        Me.CredentialDescriptionHeader.Style.LineColor = System.Drawing.Color.Black
        Me.CredentialDescriptionHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialDescriptionHeader.StyleName = "Caption"
        Me.CredentialDescriptionHeader.Value = "= My.Localize(""Description"")"
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupHeader.Name = "GroupHeader"
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.Value = "= My.Localize(""DeletedPeopleReport"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'PersonDetailSection
        '
        Me.PersonDetailSection.Height = Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R)
        Me.PersonDetailSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonName, Me.DeletedBy, Me.CredentialTable})
        Me.PersonDetailSection.Name = "PersonDetailSection"
        '
        'PersonName
        '
        Me.PersonName.Action = Nothing
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.Style.Color = System.Drawing.Color.Navy
        Me.PersonName.Style.Font.Bold = True
        Me.PersonName.Style.Font.Name = "Arial"
        Me.PersonName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.PersonName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'DeletedBy
        '
        Me.DeletedBy.Action = Nothing
        Me.DeletedBy.CanGrow = True
        Me.DeletedBy.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(1.2000001668930054R))
        Me.DeletedBy.Name = "DeletedBy"
        Me.DeletedBy.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DeletedBy.Style.Color = System.Drawing.Color.Black
        Me.DeletedBy.Style.Font.Bold = True
        Me.DeletedBy.Style.Font.Name = "Arial"
        Me.DeletedBy.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.DeletedBy.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DeletedBy.Value = "= My.DeletedOn(Fields.LastUpdate, Fields.UserName)"
        '
        'CredentialTable
        '
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.996891021728516R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.001555442810059R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.001555442810059R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Inch(0.19685041904449463R)))
        Me.CredentialTable.Body.SetCellContent(0, 0, Me.Credential)
        Me.CredentialTable.Body.SetCellContent(0, 1, Me.CredentialType)
        Me.CredentialTable.Body.SetCellContent(0, 2, Me.CredentialDescription)
        TableGroup1.Name = "tableGroup"
        TableGroup1.ReportItem = Me.CredentialHeader
        TableGroup2.Name = "tableGroup1"
        TableGroup2.ReportItem = Me.CredentialTypeHeader
        TableGroup3.Name = "tableGroup2"
        TableGroup3.ReportItem = Me.CredentialDescriptionHeader
        Me.CredentialTable.ColumnGroups.Add(TableGroup1)
        Me.CredentialTable.ColumnGroups.Add(TableGroup2)
        Me.CredentialTable.ColumnGroups.Add(TableGroup3)
        Me.CredentialTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Credential, Me.CredentialType, Me.CredentialDescription, Me.CredentialHeader, Me.CredentialTypeHeader, Me.CredentialDescriptionHeader})
        Me.CredentialTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.9999998807907104R), Telerik.Reporting.Drawing.Unit.Cm(2.000000476837158R))
        Me.CredentialTable.Name = "CredentialTable"
        TableGroup4.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup4.Name = "detailTableGroup"
        Me.CredentialTable.RowGroups.Add(TableGroup4)
        Me.CredentialTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.0R), Telerik.Reporting.Drawing.Unit.Inch(0.43643373250961304R))
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.000624179840088R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "= My.CredentialNumber(Fields.Number)"
        '
        'CredentialType
        '
        Me.CredentialType.CanGrow = True
        Me.CredentialType.Name = "CredentialType"
        Me.CredentialType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.006039619445801R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.CredentialType.StyleName = "Data"
        Me.CredentialType.Value = "= My.CredentialType(Fields.Type)"
        '
        'CredentialDescription
        '
        Me.CredentialDescription.CanGrow = True
        Me.CredentialDescription.Name = "CredentialDescription"
        Me.CredentialDescription.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.006039142608643R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.CredentialDescription.StyleName = "Data"
        Me.CredentialDescription.Value = "=Fields.Name"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.AuroraVersion, Me.PageNumber})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTime.Value = "=NOW()"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'DeletedPeople
        '
        reportGroup.GroupFooter = Me.GroupFooter
        reportGroup.GroupHeader = Me.GroupHeader
        reportGroup.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {reportGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.PersonDetailSection, Me.PageFooter})
        Me.Name = "DeletedPeopleReport"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
