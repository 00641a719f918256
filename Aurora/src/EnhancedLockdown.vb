''' <summary>
''' Setup sheet for one lockdown. The 19 cm width fits Letter portrait: 21.59 cm paper minus the
''' 1.32 cm and 1.27 cm side margins leaves 19.00 cm.
''' </summary>
Public Class EnhancedLockdown
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Page header is 1.7 cm tall and holds ReportImage at the left and ReportTitle starting at x 3
    ''' cm, so the title clears the logo.
    ''' </summary>
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    ''' <summary>
    ''' Detail section stacks its content top to bottom: name row at 0.5 cm, Code 1.8, Password 2.4,
    ''' Description 3.0, sites 3.6, then tables at 4.8, 6.2 and 7.7 cm.
    ''' </summary>
    Friend WithEvents PersonDetailSection As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    ''' <summary>
    ''' Group1's header and footer are both 0 cm high and the footer is hidden, so grouping adds no
    ''' visible rows.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' NOW() is evaluated when the report renders, not when it is constructed.
    ''' </summary>
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    ''' <summary>
    ''' LockdownName, Code, Description, Active and Password have an empty Value in the layout, so
    ''' they print blank unless a value is assigned after construction.
    ''' </summary>
    Friend WithEvents LockdownName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Value column starts at x 3.3 cm, past the 0.5 + 2.7 = 3.2 cm label column, and ends at 18.5
    ''' cm like the 18 cm tables placed at 0.5 cm.
    ''' </summary>
    Friend WithEvents Code As Telerik.Reporting.TextBox
    ''' <summary>
    ''' This table's data source must expose Name, Type and SiteName.
    ''' </summary>
    Friend WithEvents PanelTable As Telerik.Reporting.Table
    Friend WithEvents PanelHeader As Telerik.Reporting.TextBox
    Friend WithEvents PanelTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents SiteHeader As Telerik.Reporting.TextBox
    Friend WithEvents PanelName As Telerik.Reporting.TextBox
    Friend WithEvents PanelType As Telerik.Reporting.TextBox
    Friend WithEvents PanelSite As Telerik.Reporting.TextBox
    Friend WithEvents Description As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Cells bind by field name, so this table's data source must expose Number, Name,
    ''' DoorGroupName and SiteName.
    ''' </summary>
    Friend WithEvents EPlexDoorTable As Telerik.Reporting.Table
    Friend WithEvents EPlexDoor As Telerik.Reporting.TextBox
    Friend WithEvents EPlexDoorGroup As Telerik.Reporting.TextBox
    Friend WithEvents EPlexDoorSite As Telerik.Reporting.TextBox
    Friend WithEvents EPlexDoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents EPlexDoorGroupHeader As Telerik.Reporting.TextBox
    Friend WithEvents EPlexDoorSiteHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' This table's data source must expose Name, ToggleOn and SiteName.
    ''' </summary>
    Friend WithEvents ScheduleTable As Telerik.Reporting.Table
    Friend WithEvents Schedule As Telerik.Reporting.TextBox
    Friend WithEvents Toggle As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleSite As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleHeader As Telerik.Reporting.TextBox
    Friend WithEvents ToggleHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleSiteHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' One headerless column bound to Fields.Name, so its data source must expose Name; it sits
    ''' beside the Sites label.
    ''' </summary>
    Friend WithEvents SiteTable As Telerik.Reporting.Table
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Column 0 of EPlexDoorTable; the cell index, not the order of SetCellContent calls, puts it
    ''' first.
    ''' </summary>
    Friend WithEvents EPlexDoorNumber As Telerik.Reporting.TextBox
    Friend WithEvents EPlexDoorNumberHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Right-aligned, ending at 12.8 + 5.7 = 18.5 cm, level with LockdownName.
    ''' </summary>
    Friend WithEvents Active As Telerik.Reporting.TextBox
    Friend WithEvents Sites As Telerik.Reporting.TextBox
    Friend WithEvents DescriptionHeader As Telerik.Reporting.TextBox
    Friend WithEvents CodeHeader As Telerik.Reporting.TextBox
    Friend WithEvents Password As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Stretched PNG read from the "ReportImage.Value" resource.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    Private Sub InitializeComponent()
        Dim TableGroup6 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup7 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup8 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup9 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup10 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup11 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup12 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup13 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup14 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup15 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup16 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup17 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup18 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup19 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup20 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EnhancedLockdown))
        Dim Group2 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.PanelHeader = New Telerik.Reporting.TextBox()
        Me.PanelTypeHeader = New Telerik.Reporting.TextBox()
        Me.SiteHeader = New Telerik.Reporting.TextBox()
        Me.EPlexDoorNumberHeader = New Telerik.Reporting.TextBox()
        Me.EPlexDoorHeader = New Telerik.Reporting.TextBox()
        Me.EPlexDoorGroupHeader = New Telerik.Reporting.TextBox()
        Me.EPlexDoorSiteHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleHeader = New Telerik.Reporting.TextBox()
        Me.ToggleHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleSiteHeader = New Telerik.Reporting.TextBox()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.PersonDetailSection = New Telerik.Reporting.DetailSection()
        Me.LockdownName = New Telerik.Reporting.TextBox()
        Me.Code = New Telerik.Reporting.TextBox()
        Me.PanelTable = New Telerik.Reporting.Table()
        Me.PanelName = New Telerik.Reporting.TextBox()
        Me.PanelType = New Telerik.Reporting.TextBox()
        Me.PanelSite = New Telerik.Reporting.TextBox()
        Me.Description = New Telerik.Reporting.TextBox()
        Me.EPlexDoorTable = New Telerik.Reporting.Table()
        Me.EPlexDoor = New Telerik.Reporting.TextBox()
        Me.EPlexDoorGroup = New Telerik.Reporting.TextBox()
        Me.EPlexDoorSite = New Telerik.Reporting.TextBox()
        Me.EPlexDoorNumber = New Telerik.Reporting.TextBox()
        Me.ScheduleTable = New Telerik.Reporting.Table()
        Me.Schedule = New Telerik.Reporting.TextBox()
        Me.Toggle = New Telerik.Reporting.TextBox()
        Me.ScheduleSite = New Telerik.Reporting.TextBox()
        Me.SiteTable = New Telerik.Reporting.Table()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.Active = New Telerik.Reporting.TextBox()
        Me.Sites = New Telerik.Reporting.TextBox()
        Me.DescriptionHeader = New Telerik.Reporting.TextBox()
        Me.CodeHeader = New Telerik.Reporting.TextBox()
        Me.Password = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'PanelHeader
        '
        Me.PanelHeader.CanGrow = True
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.PanelHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PanelHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PanelHeader.Style.Font.Bold = True
        Me.PanelHeader.Style.LineColor = System.Drawing.Color.Black
        Me.PanelHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PanelHeader.StyleName = "Caption"
        Me.PanelHeader.Value = "= My.Localize(""ACU"")"
        '
        'PanelTypeHeader
        '
        Me.PanelTypeHeader.CanGrow = True
        Me.PanelTypeHeader.Name = "PanelTypeHeader"
        Me.PanelTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.PanelTypeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PanelTypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PanelTypeHeader.Style.Color = System.Drawing.Color.Black
        Me.PanelTypeHeader.Style.Font.Bold = True
        Me.PanelTypeHeader.Style.LineColor = System.Drawing.Color.Black
        Me.PanelTypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PanelTypeHeader.StyleName = "Caption"
        Me.PanelTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'SiteHeader
        '
        Me.SiteHeader.CanGrow = True
        Me.SiteHeader.Name = "SiteHeader"
        Me.SiteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.SiteHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SiteHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.SiteHeader.Style.Color = System.Drawing.Color.Black
        Me.SiteHeader.Style.Font.Bold = True
        Me.SiteHeader.Style.LineColor = System.Drawing.Color.Black
        Me.SiteHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SiteHeader.StyleName = "Caption"
        Me.SiteHeader.Value = "= My.Localize(""Site"")"
        '
        'EPlexDoorNumberHeader
        '
        Me.EPlexDoorNumberHeader.Name = "EPlexDoorNumberHeader"
        Me.EPlexDoorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.EPlexDoorNumberHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.EPlexDoorNumberHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EPlexDoorNumberHeader.Style.Font.Bold = True
        Me.EPlexDoorNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.EPlexDoorNumberHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoorNumberHeader.StyleName = "Caption"
        Me.EPlexDoorNumberHeader.Value = "#"
        '
        'EPlexDoorHeader
        '
        Me.EPlexDoorHeader.CanGrow = True
        Me.EPlexDoorHeader.Name = "EPlexDoorHeader"
        Me.EPlexDoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.9999995231628418R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.EPlexDoorHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.EPlexDoorHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EPlexDoorHeader.Style.Font.Bold = True
        Me.EPlexDoorHeader.Style.LineColor = System.Drawing.Color.Black
        Me.EPlexDoorHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoorHeader.StyleName = "Caption"
        Me.EPlexDoorHeader.Value = "= My.Localize(""EPlexDoor"")"
        '
        'EPlexDoorGroupHeader
        '
        Me.EPlexDoorGroupHeader.CanGrow = True
        Me.EPlexDoorGroupHeader.Name = "EPlexDoorGroupHeader"
        Me.EPlexDoorGroupHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.EPlexDoorGroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.EPlexDoorGroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EPlexDoorGroupHeader.Style.Color = System.Drawing.Color.Black
        Me.EPlexDoorGroupHeader.Style.Font.Bold = True
        Me.EPlexDoorGroupHeader.Style.LineColor = System.Drawing.Color.Black
        Me.EPlexDoorGroupHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoorGroupHeader.StyleName = "Caption"
        Me.EPlexDoorGroupHeader.Value = "= My.Localize(""EPlexDoorGroup"")"
        '
        'EPlexDoorSiteHeader
        '
        Me.EPlexDoorSiteHeader.CanGrow = True
        Me.EPlexDoorSiteHeader.Name = "EPlexDoorSiteHeader"
        Me.EPlexDoorSiteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.EPlexDoorSiteHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.EPlexDoorSiteHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EPlexDoorSiteHeader.Style.Color = System.Drawing.Color.Black
        Me.EPlexDoorSiteHeader.Style.Font.Bold = True
        Me.EPlexDoorSiteHeader.Style.LineColor = System.Drawing.Color.Black
        Me.EPlexDoorSiteHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoorSiteHeader.StyleName = "Caption"
        Me.EPlexDoorSiteHeader.Value = "= My.Localize(""Site"")"
        '
        'ScheduleHeader
        '
        Me.ScheduleHeader.CanGrow = True
        Me.ScheduleHeader.Name = "ScheduleHeader"
        Me.ScheduleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.ScheduleHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ScheduleHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ScheduleHeader.Style.Font.Bold = True
        Me.ScheduleHeader.Style.LineColor = System.Drawing.Color.Black
        Me.ScheduleHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ScheduleHeader.StyleName = "Caption"
        Me.ScheduleHeader.Value = "= My.Localize(""Schedule"")"
        '
        'ToggleHeader
        '
        Me.ToggleHeader.CanGrow = True
        Me.ToggleHeader.Name = "ToggleHeader"
        Me.ToggleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.ToggleHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ToggleHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ToggleHeader.Style.Color = System.Drawing.Color.Black
        Me.ToggleHeader.Style.Font.Bold = True
        Me.ToggleHeader.Style.LineColor = System.Drawing.Color.Black
        Me.ToggleHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ToggleHeader.StyleName = "Caption"
        Me.ToggleHeader.Value = "= My.Localize(""Toggle"")"
        '
        'ScheduleSiteHeader
        '
        Me.ScheduleSiteHeader.CanGrow = True
        Me.ScheduleSiteHeader.Name = "ScheduleSiteHeader"
        Me.ScheduleSiteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.60854160785675049R))
        Me.ScheduleSiteHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ScheduleSiteHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ScheduleSiteHeader.Style.Color = System.Drawing.Color.Black
        Me.ScheduleSiteHeader.Style.Font.Bold = True
        Me.ScheduleSiteHeader.Style.LineColor = System.Drawing.Color.Black
        Me.ScheduleSiteHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ScheduleSiteHeader.StyleName = "Caption"
        Me.ScheduleSiteHeader.Value = "= My.Localize(""Site"")"
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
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
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.Value = "= My.Localize(""LockdownSetup"")"
        '
        'PersonDetailSection
        '
        Me.PersonDetailSection.Height = Telerik.Reporting.Drawing.Unit.Cm(8.8085403442382812R)
        Me.PersonDetailSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.LockdownName, Me.Code, Me.PanelTable, Me.Description, Me.EPlexDoorTable, Me.ScheduleTable, Me.SiteTable, Me.Active, Me.Sites, Me.DescriptionHeader, Me.CodeHeader, Me.Password})
        Me.PersonDetailSection.Name = "PersonDetailSection"
        '
        'LockdownName
        '
        Me.LockdownName.Action = Nothing
        Me.LockdownName.CanGrow = True
        Me.LockdownName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999994039535522R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.LockdownName.Name = "LockdownName"
        Me.LockdownName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.LockdownName.Style.Color = System.Drawing.Color.Navy
        Me.LockdownName.Style.Font.Bold = True
        Me.LockdownName.Style.Font.Name = "Arial"
        Me.LockdownName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.LockdownName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.LockdownName.Value = ""
        '
        'Code
        '
        Me.Code.Action = Nothing
        Me.Code.CanGrow = True
        Me.Code.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.2999994754791259R), Telerik.Reporting.Drawing.Unit.Cm(1.7999997138977051R))
        Me.Code.Name = "Code"
        Me.Code.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.20000171661377R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Code.Style.Color = System.Drawing.Color.Black
        Me.Code.Style.Font.Bold = False
        Me.Code.Style.Font.Name = "Arial"
        Me.Code.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.Code.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Code.Value = ""
        '
        'PanelTable
        '
        Me.PanelTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R)))
        Me.PanelTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R)))
        Me.PanelTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R)))
        Me.PanelTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Inch(0.19685041904449463R)))
        Me.PanelTable.Body.SetCellContent(0, 0, Me.PanelName)
        Me.PanelTable.Body.SetCellContent(0, 1, Me.PanelType)
        Me.PanelTable.Body.SetCellContent(0, 2, Me.PanelSite)
        TableGroup6.Name = "tableGroup"
        TableGroup6.ReportItem = Me.PanelHeader
        TableGroup7.Name = "tableGroup1"
        TableGroup7.ReportItem = Me.PanelTypeHeader
        TableGroup8.Name = "tableGroup2"
        TableGroup8.ReportItem = Me.SiteHeader
        Me.PanelTable.ColumnGroups.Add(TableGroup6)
        Me.PanelTable.ColumnGroups.Add(TableGroup7)
        Me.PanelTable.ColumnGroups.Add(TableGroup8)
        Me.PanelTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PanelName, Me.PanelType, Me.PanelSite, Me.PanelHeader, Me.PanelTypeHeader, Me.SiteHeader})
        Me.PanelTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999994039535522R), Telerik.Reporting.Drawing.Unit.Cm(4.8000001907348633R))
        Me.PanelTable.Name = "PanelTable"
        TableGroup9.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup9.Name = "detailTableGroup"
        Me.PanelTable.RowGroups.Add(TableGroup9)
        Me.PanelTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.000001907348633R), Telerik.Reporting.Drawing.Unit.Inch(0.43643373250961304R))
        '
        'PanelName
        '
        Me.PanelName.CanGrow = True
        Me.PanelName.Name = "PanelName"
        Me.PanelName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.PanelName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PanelName.StyleName = "Data"
        Me.PanelName.Value = "= Fields.Name"
        '
        'PanelType
        '
        Me.PanelType.CanGrow = True
        Me.PanelType.Name = "PanelType"
        Me.PanelType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.PanelType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PanelType.StyleName = "Data"
        Me.PanelType.Value = "= My.PanelType(Fields.Type)"
        '
        'PanelSite
        '
        Me.PanelSite.CanGrow = True
        Me.PanelSite.Name = "PanelSite"
        Me.PanelSite.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.PanelSite.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PanelSite.StyleName = "Data"
        Me.PanelSite.Value = "=Fields.SiteName"
        '
        'Description
        '
        Me.Description.Action = Nothing
        Me.Description.CanGrow = True
        Me.Description.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.2999994754791259R), Telerik.Reporting.Drawing.Unit.Cm(2.9999997615814209R))
        Me.Description.Name = "Description"
        Me.Description.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.202710151672363R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Description.Style.Color = System.Drawing.Color.Black
        Me.Description.Style.Font.Bold = False
        Me.Description.Style.Font.Name = "Arial"
        Me.Description.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.Description.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Description.Value = ""
        '
        'EPlexDoorTable
        '
        Me.EPlexDoorTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(1.0R)))
        Me.EPlexDoorTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.9999985694885254R)))
        Me.EPlexDoorTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.9999985694885254R)))
        Me.EPlexDoorTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.9999985694885254R)))
        Me.EPlexDoorTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Inch(0.19685041904449463R)))
        Me.EPlexDoorTable.Body.SetCellContent(0, 1, Me.EPlexDoor)
        Me.EPlexDoorTable.Body.SetCellContent(0, 2, Me.EPlexDoorGroup)
        Me.EPlexDoorTable.Body.SetCellContent(0, 3, Me.EPlexDoorSite)
        Me.EPlexDoorTable.Body.SetCellContent(0, 0, Me.EPlexDoorNumber)
        TableGroup10.Name = "group"
        TableGroup10.ReportItem = Me.EPlexDoorNumberHeader
        TableGroup11.Name = "tableGroup"
        TableGroup11.ReportItem = Me.EPlexDoorHeader
        TableGroup12.Name = "tableGroup1"
        TableGroup12.ReportItem = Me.EPlexDoorGroupHeader
        TableGroup13.Name = "tableGroup2"
        TableGroup13.ReportItem = Me.EPlexDoorSiteHeader
        Me.EPlexDoorTable.ColumnGroups.Add(TableGroup10)
        Me.EPlexDoorTable.ColumnGroups.Add(TableGroup11)
        Me.EPlexDoorTable.ColumnGroups.Add(TableGroup12)
        Me.EPlexDoorTable.ColumnGroups.Add(TableGroup13)
        Me.EPlexDoorTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.EPlexDoor, Me.EPlexDoorGroup, Me.EPlexDoorSite, Me.EPlexDoorNumber, Me.EPlexDoorNumberHeader, Me.EPlexDoorHeader, Me.EPlexDoorGroupHeader, Me.EPlexDoorSiteHeader})
        Me.EPlexDoorTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R), Telerik.Reporting.Drawing.Unit.Cm(6.1999998092651367R))
        Me.EPlexDoorTable.Name = "EPlexDoorTable"
        TableGroup14.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup14.Name = "detailTableGroup"
        Me.EPlexDoorTable.RowGroups.Add(TableGroup14)
        Me.EPlexDoorTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.999996185302734R), Telerik.Reporting.Drawing.Unit.Inch(0.43643373250961304R))
        '
        'EPlexDoor
        '
        Me.EPlexDoor.CanGrow = True
        Me.EPlexDoor.Name = "EPlexDoor"
        Me.EPlexDoor.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.9999995231628418R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.EPlexDoor.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoor.StyleName = "Data"
        Me.EPlexDoor.Value = "= Fields.Name"
        '
        'EPlexDoorGroup
        '
        Me.EPlexDoorGroup.CanGrow = True
        Me.EPlexDoorGroup.Name = "EPlexDoorGroup"
        Me.EPlexDoorGroup.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.EPlexDoorGroup.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoorGroup.StyleName = "Data"
        Me.EPlexDoorGroup.Value = "= Fields.DoorGroupName"
        '
        'EPlexDoorSite
        '
        Me.EPlexDoorSite.CanGrow = True
        Me.EPlexDoorSite.Name = "EPlexDoorSite"
        Me.EPlexDoorSite.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.EPlexDoorSite.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoorSite.StyleName = "Data"
        Me.EPlexDoorSite.Value = "=Fields.SiteName"
        '
        'EPlexDoorNumber
        '
        Me.EPlexDoorNumber.Name = "EPlexDoorNumber"
        Me.EPlexDoorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.EPlexDoorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.EPlexDoorNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EPlexDoorNumber.StyleName = "Data"
        Me.EPlexDoorNumber.Value = "= Fields.Number"
        '
        'ScheduleTable
        '
        Me.ScheduleTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R)))
        Me.ScheduleTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R)))
        Me.ScheduleTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R)))
        Me.ScheduleTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Inch(0.19685041904449463R)))
        Me.ScheduleTable.Body.SetCellContent(0, 0, Me.Schedule)
        Me.ScheduleTable.Body.SetCellContent(0, 1, Me.Toggle)
        Me.ScheduleTable.Body.SetCellContent(0, 2, Me.ScheduleSite)
        TableGroup15.Name = "tableGroup"
        TableGroup15.ReportItem = Me.ScheduleHeader
        TableGroup16.Name = "tableGroup1"
        TableGroup16.ReportItem = Me.ToggleHeader
        TableGroup17.Name = "tableGroup2"
        TableGroup17.ReportItem = Me.ScheduleSiteHeader
        Me.ScheduleTable.ColumnGroups.Add(TableGroup15)
        Me.ScheduleTable.ColumnGroups.Add(TableGroup16)
        Me.ScheduleTable.ColumnGroups.Add(TableGroup17)
        Me.ScheduleTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Schedule, Me.Toggle, Me.ScheduleSite, Me.ScheduleHeader, Me.ToggleHeader, Me.ScheduleSiteHeader})
        Me.ScheduleTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R), Telerik.Reporting.Drawing.Unit.Cm(7.6999988555908203R))
        Me.ScheduleTable.Name = "ScheduleTable"
        TableGroup18.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup18.Name = "detailTableGroup"
        Me.ScheduleTable.RowGroups.Add(TableGroup18)
        Me.ScheduleTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.000001907348633R), Telerik.Reporting.Drawing.Unit.Inch(0.43643373250961304R))
        '
        'Schedule
        '
        Me.Schedule.CanGrow = True
        Me.Schedule.Name = "Schedule"
        Me.Schedule.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.Schedule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Schedule.StyleName = "Data"
        Me.Schedule.Value = "= Fields.Name"
        '
        'Toggle
        '
        Me.Toggle.CanGrow = True
        Me.Toggle.Name = "Toggle"
        Me.Toggle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.Toggle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Toggle.StyleName = "Data"
        Me.Toggle.Value = "= My.Toggle(Fields.ToggleOn)"
        '
        'ScheduleSite
        '
        Me.ScheduleSite.CanGrow = True
        Me.ScheduleSite.Name = "ScheduleSite"
        Me.ScheduleSite.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0000004768371582R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.ScheduleSite.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ScheduleSite.StyleName = "Data"
        Me.ScheduleSite.Value = "=Fields.SiteName"
        '
        'SiteTable
        '
        Me.SiteTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(15.196666717529297R)))
        Me.SiteTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)))
        Me.SiteTable.Body.SetCellContent(0, 0, Me.SiteName)
        TableGroup19.Name = "tableGroup"
        Me.SiteTable.ColumnGroups.Add(TableGroup19)
        Me.SiteTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName})
        Me.SiteTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.2999999523162842R), Telerik.Reporting.Drawing.Unit.Cm(3.6000001430511475R))
        Me.SiteTable.Name = "SiteTable"
        TableGroup20.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup20.Name = "detailTableGroup"
        Me.SiteTable.RowGroups.Add(TableGroup20)
        Me.SiteTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.196666717529297R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.196666717529297R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SiteName.StyleName = "Data"
        Me.SiteName.Value = "= Fields.Name"
        '
        'Active
        '
        Me.Active.CanGrow = True
        Me.Active.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(0.4999997615814209R))
        Me.Active.Name = "Active"
        Me.Active.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.7027106285095215R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Active.Style.Color = System.Drawing.Color.Navy
        Me.Active.Style.Font.Bold = True
        Me.Active.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.Active.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.Active.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Active.StyleName = ""
        Me.Active.Value = ""
        '
        'Sites
        '
        Me.Sites.Action = Nothing
        Me.Sites.CanGrow = True
        Me.Sites.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5027083158493042R), Telerik.Reporting.Drawing.Unit.Cm(3.6000001430511475R))
        Me.Sites.Name = "Sites"
        Me.Sites.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.6972916126251221R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Sites.Style.Color = System.Drawing.Color.Black
        Me.Sites.Style.Font.Bold = True
        Me.Sites.Style.Font.Name = "Arial"
        Me.Sites.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.Sites.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Sites.Value = "= My.Localize(""Sites"")"
        '
        'DescriptionHeader
        '
        Me.DescriptionHeader.Action = Nothing
        Me.DescriptionHeader.CanGrow = True
        Me.DescriptionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(3.0R))
        Me.DescriptionHeader.Name = "DescriptionHeader"
        Me.DescriptionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.6972916126251221R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DescriptionHeader.Style.Color = System.Drawing.Color.Black
        Me.DescriptionHeader.Style.Font.Bold = True
        Me.DescriptionHeader.Style.Font.Name = "Arial"
        Me.DescriptionHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.DescriptionHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DescriptionHeader.Value = "= My.Localize(""Description"")"
        '
        'CodeHeader
        '
        Me.CodeHeader.Action = Nothing
        Me.CodeHeader.CanGrow = True
        Me.CodeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(1.7997992038726807R))
        Me.CodeHeader.Name = "CodeHeader"
        Me.CodeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.6972916126251221R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CodeHeader.Style.Color = System.Drawing.Color.Black
        Me.CodeHeader.Style.Font.Bold = True
        Me.CodeHeader.Style.Font.Name = "Arial"
        Me.CodeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CodeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CodeHeader.Value = "= My.Localize(""Code"")"
        '
        'Password
        '
        Me.Password.Action = Nothing
        Me.Password.CanGrow = True
        Me.Password.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999994039535522R), Telerik.Reporting.Drawing.Unit.Cm(2.4000000953674316R))
        Me.Password.Name = "Password"
        Me.Password.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Password.Style.Color = System.Drawing.Color.Black
        Me.Password.Style.Font.Bold = True
        Me.Password.Style.Font.Name = "Arial"
        Me.Password.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.Password.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Password.Value = ""
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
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
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.39687499403953552R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.NoRepeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'Group1
        '
        Group2.GroupFooter = Me.GroupFooter
        Group2.GroupHeader = Me.GroupHeader
        Group2.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group2})
        '
        'EnhancedLockdown
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.PersonDetailSection, Me.PageFooter})
        Me.Name = "EnhancedLockdownSetupReport"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Builds the layout only; blank values and table data sources are set by the caller
    ''' afterwards.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
