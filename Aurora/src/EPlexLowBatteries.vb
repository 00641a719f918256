''' <summary>
''' Builds a Telerik report that lists each site, the door groups under it, and each group's locks
''' with lock model, date batteries were last changed, and battery status with voltage. The report's
''' own data source drives the Detail section once per site. Detail_ItemDataBinding then fills
''' DoorGroupTable with that site's door groups from InfoDT. For each door-group row,
''' LockTable_ItemDataBinding filters InfoDT again to that group's locks. InfoDT must be set before
''' rendering; otherwise neither handler assigns a DataSource.
''' </summary>
Public Class EPlexLowBatteries
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Flat table with one row per lock, carrying Site_ID, DG_ID and DGName plus the fields bound
    ''' in LockTable; both handlers read it.
    ''' </summary>
    Public Property InfoDT As DataTable

#Region "Constructor"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
#End Region

    Private Sub Detail_ItemDataBinding(sender As Object, e As EventArgs) Handles Detail.ItemDataBinding

        Dim _subreport = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If _subreport Is Nothing Then Exit Sub
        ' The current site's Guid comes from the DataRow behind this Detail instance.
        Dim _currentSite As Guid = _subreport.DataObject.RawData.Row("Site_ID")

        If Me.InfoDT IsNot Nothing Then
            If Not _currentSite = Guid.Empty Then
                ' ToTable(True, ...) keeps one row per distinct DG_ID, DGName and Site_ID
                ' combination, so a group with five locks yields one row; Select then keeps only
                ' rows whose Site_ID matches this site.
                DoorGroupTable.DataSource =
                    New DataView(Me.InfoDT).ToTable(True, "DG_ID", "DGName", "Site_ID").
                        Select(String.Format("Site_ID = '{0}'", _currentSite)).Distinct
            End If
        End If
    End Sub

    ''' <summary>
    ''' LockTable sits in a DoorGroupTable body cell, so this handler runs once per door-group row.
    ''' </summary>
    Private Sub LockTable_ItemDataBinding(sender As Object, e As EventArgs) Handles LockTable.ItemDataBinding
        Dim _subreport = TryCast(sender, Telerik.Reporting.Processing.Table)
        If _subreport Is Nothing Then Exit Sub
        Dim _currentDG As Guid = _subreport.DataObject.RawData("DG_ID")

        If Me.InfoDT IsNot Nothing Then
            ' Returns every InfoDT row for this door group, one per lock; an empty Guid leaves the
            ' DataSource unchanged.
            If Not _currentDG = Guid.Empty Then LockTable.DataSource =
                    Me.InfoDT.Select(String.Format("DG_ID = '{0}'", _currentDG))
        End If
    End Sub

    '''<summary>
    '''Required method for Telerik Reporting designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    Private Sub InitializeComponent()
        Dim TableGroup1 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup2 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup10 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup40 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup20 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup30 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup3 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup4 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup5 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup6 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup60 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule4 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EPlexLowBatteries))
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.TextBox14 = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.TextBox7 = New Telerik.Reporting.TextBox()
        Me.TextBox6 = New Telerik.Reporting.TextBox()
        Me.TextBox10 = New Telerik.Reporting.TextBox()
        Me.TextBox17 = New Telerik.Reporting.TextBox()
        Me.TextBox12 = New Telerik.Reporting.TextBox()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.DoorGroupTable = New Telerik.Reporting.Table()
        Me.LockTable = New Telerik.Reporting.Table()
        Me.TextBox8 = New Telerik.Reporting.TextBox()
        Me.TextBox11 = New Telerik.Reporting.TextBox()
        Me.TextBox13 = New Telerik.Reporting.TextBox()
        Me.TextBox5 = New Telerik.Reporting.TextBox()
        Me.TextBox16 = New Telerik.Reporting.TextBox()
        Me.TextBox15 = New Telerik.Reporting.TextBox()
        Me.OptionalFieldsHeader = New Telerik.Reporting.TextBox()
        Me.TextBox9 = New Telerik.Reporting.TextBox()
        Me.TextBox2 = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportFooter = New Telerik.Reporting.ReportFooterSection()
        Me.TextBox4 = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'TextBox14
        '
        Me.TextBox14.Name = "TextBox14"
        Me.TextBox14.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0572634935379028R), Telerik.Reporting.Drawing.Unit.Cm(0.47624996304512024R))
        Me.TextBox14.StyleName = ""
        '
        'TextBox1
        '
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.317929744720459R), Telerik.Reporting.Drawing.Unit.Cm(0.47624996304512024R))
        '
        'TextBox7
        '
        Me.TextBox7.Name = "TextBox7"
        Me.TextBox7.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.824706077575684R), Telerik.Reporting.Drawing.Unit.Cm(0.47624996304512024R))
        '
        'TextBox6
        '
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.149294376373291R), Telerik.Reporting.Drawing.Unit.Cm(0.7073001265525818R))
        Me.TextBox6.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox6.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TextBox6.Style.Font.Bold = True
        Me.TextBox6.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.TextBox6.Value = "= My.Localize(""Name"")"
        '
        'TextBox10
        '
        Me.TextBox10.Name = "TextBox10"
        Me.TextBox10.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.3185603618621826R), Telerik.Reporting.Drawing.Unit.Cm(0.7073001265525818R))
        Me.TextBox10.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox10.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TextBox10.Style.Font.Bold = True
        Me.TextBox10.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox10.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.TextBox10.Value = "= My.Localize(""Type"")"
        '
        'TextBox17
        '
        Me.TextBox17.Name = "TextBox17"
        Me.TextBox17.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.404635906219482R), Telerik.Reporting.Drawing.Unit.Cm(0.7073001265525818R))
        Me.TextBox17.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox17.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TextBox17.Style.Font.Bold = True
        Me.TextBox17.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox17.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.TextBox17.Value = "= My.Localize(""BatteriesLastChanged"")"
        '
        'TextBox12
        '
        Me.TextBox12.Name = "TextBox12"
        Me.TextBox12.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.243691921234131R), Telerik.Reporting.Drawing.Unit.Cm(0.7073001861572266R))
        Me.TextBox12.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox12.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TextBox12.Style.Font.Bold = True
        Me.TextBox12.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox12.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.TextBox12.Value = "= My.Localize(""BatteryStatus"")"
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupHeader.Name = "GroupHeader"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(3.6000001430511475R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.DoorGroupTable, Me.OptionalFieldsHeader})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.LineColor = System.Drawing.Color.Black
        '
        'DoorGroupTable
        '
        Me.DoorGroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(1.0572634935379028R)))
        Me.DoorGroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(3.31792950630188R)))
        Me.DoorGroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(13.824706077575684R)))
        Me.DoorGroupTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.5820834040641785R)))
        Me.DoorGroupTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(1.2910417318344116R)))
        Me.DoorGroupTable.Body.SetCellContent(1, 1, Me.LockTable, 1, 2)
        Me.DoorGroupTable.Body.SetCellContent(1, 0, Me.TextBox16)
        Me.DoorGroupTable.Body.SetCellContent(0, 0, Me.TextBox15, 1, 3)
        TableGroup1.Name = "group2"
        TableGroup1.ReportItem = Me.TextBox14
        TableGroup2.Name = "tableGroup"
        TableGroup2.ReportItem = Me.TextBox1
        TableGroup10.Name = "tableGroup2"
        TableGroup10.ReportItem = Me.TextBox7
        Me.DoorGroupTable.ColumnGroups.Add(TableGroup1)
        Me.DoorGroupTable.ColumnGroups.Add(TableGroup2)
        Me.DoorGroupTable.ColumnGroups.Add(TableGroup10)
        Me.DoorGroupTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.LockTable, Me.TextBox16, Me.TextBox15, Me.TextBox14, Me.TextBox1, Me.TextBox7})
        Me.DoorGroupTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.800000011920929R), Telerik.Reporting.Drawing.Unit.Cm(1.100000262260437R))
        Me.DoorGroupTable.Name = "DoorGroupTable"
        TableGroup40.Name = "group"
        TableGroup20.Name = "group1"
        TableGroup30.ChildGroups.Add(TableGroup40)
        TableGroup30.ChildGroups.Add(TableGroup20)
        TableGroup30.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup30.Name = "detailTableGroup"
        Me.DoorGroupTable.RowGroups.Add(TableGroup30)
        Me.DoorGroupTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.199899673461914R), Telerik.Reporting.Drawing.Unit.Cm(2.349375009536743R))
        '
        'LockTable
        '
        Me.LockTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.149299144744873R)))
        Me.LockTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(3.3185601234436035R)))
        Me.LockTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.404635429382324R)))
        Me.LockTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.243691921234131R)))
        Me.LockTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.5837415456771851R)))
        Me.LockTable.Body.SetCellContent(0, 0, Me.TextBox8)
        Me.LockTable.Body.SetCellContent(0, 1, Me.TextBox11)
        Me.LockTable.Body.SetCellContent(0, 3, Me.TextBox13)
        Me.LockTable.Body.SetCellContent(0, 2, Me.TextBox5)
        TableGroup3.Name = "tableGroup3"
        TableGroup3.ReportItem = Me.TextBox6
        TableGroup4.Name = "tableGroup4"
        TableGroup4.ReportItem = Me.TextBox10
        TableGroup5.Name = "group3"
        TableGroup5.ReportItem = Me.TextBox17
        TableGroup6.Name = "tableGroup5"
        TableGroup6.ReportItem = Me.TextBox12
        Me.LockTable.ColumnGroups.Add(TableGroup3)
        Me.LockTable.ColumnGroups.Add(TableGroup4)
        Me.LockTable.ColumnGroups.Add(TableGroup5)
        Me.LockTable.ColumnGroups.Add(TableGroup6)
        Me.LockTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TextBox8, Me.TextBox11, Me.TextBox13, Me.TextBox5, Me.TextBox6, Me.TextBox10, Me.TextBox17, Me.TextBox12})
        Me.LockTable.Name = "LockTable"
        TableGroup60.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup60.Name = "detailTableGroup1"
        Me.LockTable.RowGroups.Add(TableGroup60)
        Me.LockTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.116186141967773R), Telerik.Reporting.Drawing.Unit.Cm(1.291041612625122R))
        '
        'TextBox8
        '
        Me.TextBox8.Name = "TextBox8"
        Me.TextBox8.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.149294376373291R), Telerik.Reporting.Drawing.Unit.Cm(0.5837414860725403R))
        Me.TextBox8.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox8.Value = "=Fields.Name"
        '
        'TextBox11
        '
        Me.TextBox11.Name = "TextBox11"
        Me.TextBox11.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.3185603618621826R), Telerik.Reporting.Drawing.Unit.Cm(0.5837414860725403R))
        Me.TextBox11.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox11.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox11.Value = "= My.LockModel(Fields.LockModel)"
        '
        'TextBox13
        '
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.BatteryStatus", Telerik.Reporting.FilterOperator.Equal, "2"))
        FormattingRule3.Style.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(1, Byte), Integer))
        FormattingRule4.Filters.Add(New Telerik.Reporting.Filter("=Fields.BatteryStatus", Telerik.Reporting.FilterOperator.Equal, "3"))
        FormattingRule4.Style.BackgroundColor = System.Drawing.Color.Empty
        FormattingRule4.Style.Color = System.Drawing.Color.Red
        Me.TextBox13.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3, FormattingRule4})
        Me.TextBox13.Name = "TextBox13"
        Me.TextBox13.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.243691921234131R), Telerik.Reporting.Drawing.Unit.Cm(0.5837414860725403R))
        Me.TextBox13.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox13.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox13.Value = "= My.BatteryStatusType(Fields.BatteryStatus) + "" ("" + My.BatteryVoltage(Fields.BatteryVoltage) + "")"""
        '
        'TextBox5
        '
        Me.TextBox5.Format = "{0:d}"
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.404635906219482R), Telerik.Reporting.Drawing.Unit.Cm(0.5837414860725403R))
        Me.TextBox5.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox5.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox5.StyleName = ""
        Me.TextBox5.Value = "= Fields.BatteriesLastChanged"
        '
        'TextBox16
        '
        Me.TextBox16.Name = "TextBox16"
        Me.TextBox16.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0572634935379028R), Telerik.Reporting.Drawing.Unit.Cm(1.291041612625122R))
        Me.TextBox16.StyleName = ""
        '
        'TextBox15
        '
        Me.TextBox15.Name = "TextBox15"
        Me.TextBox15.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.199899673461914R), Telerik.Reporting.Drawing.Unit.Cm(0.5820834040641785R))
        Me.TextBox15.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox15.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TextBox15.Style.BorderWidth.Bottom = Telerik.Reporting.Drawing.Unit.Point(1.0R)
        Me.TextBox15.Style.Font.Bold = True
        Me.TextBox15.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(13.0R)
        Me.TextBox15.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.TextBox15.StyleName = ""
        Me.TextBox15.Value = "=Fields.DGName"
        '
        'OptionalFieldsHeader
        '
        Me.OptionalFieldsHeader.CanGrow = True
        Me.OptionalFieldsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.30000025033950806R))
        Me.OptionalFieldsHeader.Multiline = False
        Me.OptionalFieldsHeader.Name = "OptionalFieldsHeader"
        Me.OptionalFieldsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.OptionalFieldsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.OptionalFieldsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.OptionalFieldsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.OptionalFieldsHeader.Style.Color = System.Drawing.Color.Navy
        Me.OptionalFieldsHeader.Style.Font.Bold = True
        Me.OptionalFieldsHeader.Style.Font.Name = "Arial"
        Me.OptionalFieldsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.OptionalFieldsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldsHeader.Value = "=Fields.SiteName"
        '
        'TextBox9
        '
        Me.TextBox9.Name = "TextBox9"
        Me.TextBox9.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.619999885559082R), Telerik.Reporting.Drawing.Unit.Cm(1.0000001192092896R))
        Me.TextBox9.StyleName = ""
        '
        'TextBox2
        '
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.588232040405273R), Telerik.Reporting.Drawing.Unit.Cm(1.4199997186660767R))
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
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""LowBatteryStatusReport"")"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PageFooter.Style.LineColor = System.Drawing.Color.Black
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = ""
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.StyleName = ""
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
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportFooter
        '
        Me.ReportFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.39999958872795105R)
        Me.ReportFooter.Name = "ReportFooter"
        '
        'TextBox4
        '
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.58823013305664R), Telerik.Reporting.Drawing.Unit.Cm(0.7099999189376831R))
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'Group1
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter, Me.ReportFooter})
        Me.Name = "E-Plex Low Batteries Report"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on Detail and LockTable can attach.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooter As Telerik.Reporting.ReportFooterSection
    Friend WithEvents TextBox2 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox4 As Telerik.Reporting.TextBox
    Friend WithEvents DoorGroupTable As Telerik.Reporting.Table
    Friend WithEvents TextBox9 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox7 As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldsHeader As Telerik.Reporting.TextBox
    Friend WithEvents LockTable As Telerik.Reporting.Table
    Friend WithEvents TextBox8 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox11 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox13 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox6 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox10 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox12 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox16 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox15 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox14 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox5 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox17 As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
