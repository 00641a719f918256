Partial Class SiteSetup
    Inherits Telerik.Reporting.Report

    Private Sub InitializeComponent()
        Dim InstanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource2 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource3 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource4 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource5 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource6 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource7 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource8 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource9 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource10 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource11 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource12 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource13 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource14 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource15 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource16 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource17 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource18 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource19 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource20 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource21 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource22 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource23 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource24 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource25 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource26 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource27 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource28 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule4 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource29 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule5 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource30 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource31 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule6 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule7 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SiteSetup))
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule5 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.SubReportUsers = New Telerik.Reporting.SubReport()
        Me.SubReportHolidays = New Telerik.Reporting.SubReport()
        Me.SubReportInputs = New Telerik.Reporting.SubReport()
        Me.SubReportReaders = New Telerik.Reporting.SubReport()
        Me.SubReportDoors = New Telerik.Reporting.SubReport()
        Me.SubReportAuxiliaryOutputs = New Telerik.Reporting.SubReport()
        Me.SubReportInputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportGroups = New Telerik.Reporting.SubReport()
        Me.SubReportReaderSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportDoorSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportAuxiliaryOutputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBOutputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportPresent3 = New Telerik.Reporting.SubReport()
        Me.SubReportFloorSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportGlobalIOs = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBInputs = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBOutputs = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBRules = New Telerik.Reporting.SubReport()
        Me.SubReportIOCBInputSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportPanels = New Telerik.Reporting.SubReport()
        Me.SubReportDoorGALs = New Telerik.Reporting.SubReport()
        Me.SubReportBanks = New Telerik.Reporting.SubReport()
        Me.SubReportFloors = New Telerik.Reporting.SubReport()
        Me.SubReportElevatorGALs = New Telerik.Reporting.SubReport()
        Me.SubReportEPlexDoors = New Telerik.Reporting.SubReport()
        Me.SubReportEPlexDoorSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportEPlexGroupAccessLevels = New Telerik.Reporting.SubReport()
        Me.SubReportBestDoors = New Telerik.Reporting.SubReport()
        Me.SubReportBestDoorGroupSchedules = New Telerik.Reporting.SubReport()
        Me.SubReportBestDoorGALs = New Telerik.Reporting.SubReport()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.SiteDescription = New Telerik.Reporting.TextBox()
        Me.SiteImage = New Telerik.Reporting.PictureBox()
        Me.DefaultGroupAccessHeader = New Telerik.Reporting.TextBox()
        Me.PoolingSuspended = New Telerik.Reporting.CheckBox()
        Me.DefaultGroupAccess = New Telerik.Reporting.TextBox()
        Me.ExtendedMemory = New Telerik.Reporting.CheckBox()
        Me.ADAgent = New Telerik.Reporting.CheckBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.TextBox2 = New Telerik.Reporting.TextBox()
        Me.ReportFooter = New Telerik.Reporting.ReportFooterSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(3.5199999809265137R)
        Me.GroupFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SubReportUsers, Me.SubReportHolidays, Me.SubReportInputs, Me.SubReportReaders, Me.SubReportDoors, Me.SubReportAuxiliaryOutputs, Me.SubReportInputSchedules, Me.SubReportGroups, Me.SubReportReaderSchedules, Me.SubReportDoorSchedules, Me.SubReportAuxiliaryOutputSchedules, Me.SubReportIOCBOutputSchedules, Me.SubReportPresent3, Me.SubReportFloorSchedules, Me.SubReportGlobalIOs, Me.SubReportIOCBInputs, Me.SubReportIOCBOutputs, Me.SubReportIOCBRules, Me.SubReportIOCBInputSchedules, Me.SubReportSchedules, Me.SubReportPanels, Me.SubReportDoorGALs, Me.SubReportBanks, Me.SubReportFloors, Me.SubReportElevatorGALs, Me.SubReportEPlexDoors, Me.SubReportEPlexDoorSchedules, Me.SubReportEPlexGroupAccessLevels, Me.SubReportBestDoors, Me.SubReportBestDoorGroupSchedules, Me.SubReportBestDoorGALs})
        Me.GroupFooter.KeepTogether = False
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = True
        '
        'SubReportUsers
        '
        Me.SubReportUsers.KeepTogether = False
        Me.SubReportUsers.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.SubReportUsers.Name = "SubReportUsers"
        InstanceReportSource1.ReportDocument = Nothing
        Me.SubReportUsers.ReportSource = InstanceReportSource1
        Me.SubReportUsers.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportUsers.Style.Visible = True
        '
        'SubReportHolidays
        '
        Me.SubReportHolidays.KeepTogether = False
        Me.SubReportHolidays.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R))
        Me.SubReportHolidays.Name = "SubReportHolidays"
        InstanceReportSource2.ReportDocument = Nothing
        Me.SubReportHolidays.ReportSource = InstanceReportSource2
        Me.SubReportHolidays.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportInputs
        '
        Me.SubReportInputs.KeepTogether = False
        Me.SubReportInputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.SubReportInputs.Name = "SubReportInputs"
        InstanceReportSource3.ReportDocument = Nothing
        Me.SubReportInputs.ReportSource = InstanceReportSource3
        Me.SubReportInputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportReaders
        '
        Me.SubReportReaders.KeepTogether = False
        Me.SubReportReaders.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.699999988079071R))
        Me.SubReportReaders.Name = "SubReportReaders"
        InstanceReportSource4.ReportDocument = Nothing
        Me.SubReportReaders.ReportSource = InstanceReportSource4
        Me.SubReportReaders.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportDoors
        '
        Me.SubReportDoors.KeepTogether = False
        Me.SubReportDoors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.SubReportDoors.Name = "SubReportDoors"
        InstanceReportSource5.ReportDocument = Nothing
        Me.SubReportDoors.ReportSource = InstanceReportSource5
        Me.SubReportDoors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportAuxiliaryOutputs
        '
        Me.SubReportAuxiliaryOutputs.KeepTogether = False
        Me.SubReportAuxiliaryOutputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.800000011920929R))
        Me.SubReportAuxiliaryOutputs.Name = "SubReportAuxiliaryOutputs"
        InstanceReportSource6.ReportDocument = Nothing
        Me.SubReportAuxiliaryOutputs.ReportSource = InstanceReportSource6
        Me.SubReportAuxiliaryOutputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportInputSchedules
        '
        Me.SubReportInputSchedules.KeepTogether = False
        Me.SubReportInputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R))
        Me.SubReportInputSchedules.Name = "SubReportInputSchedules"
        InstanceReportSource7.ReportDocument = Nothing
        Me.SubReportInputSchedules.ReportSource = InstanceReportSource7
        Me.SubReportInputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportGroups
        '
        Me.SubReportGroups.KeepTogether = False
        Me.SubReportGroups.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.SubReportGroups.Name = "SubReportGroups"
        InstanceReportSource8.ReportDocument = Nothing
        Me.SubReportGroups.ReportSource = InstanceReportSource8
        Me.SubReportGroups.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportReaderSchedules
        '
        Me.SubReportReaderSchedules.KeepTogether = False
        Me.SubReportReaderSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.0R))
        Me.SubReportReaderSchedules.Name = "SubReportReaderSchedules"
        InstanceReportSource9.ReportDocument = Nothing
        Me.SubReportReaderSchedules.ReportSource = InstanceReportSource9
        Me.SubReportReaderSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportDoorSchedules
        '
        Me.SubReportDoorSchedules.KeepTogether = False
        Me.SubReportDoorSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R))
        Me.SubReportDoorSchedules.Name = "SubReportDoorSchedules"
        InstanceReportSource10.ReportDocument = Nothing
        Me.SubReportDoorSchedules.ReportSource = InstanceReportSource10
        Me.SubReportDoorSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportAuxiliaryOutputSchedules
        '
        Me.SubReportAuxiliaryOutputSchedules.KeepTogether = False
        Me.SubReportAuxiliaryOutputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.0999999046325684R))
        Me.SubReportAuxiliaryOutputSchedules.Name = "SubReportAuxiliaryOutputSchedules"
        InstanceReportSource11.ReportDocument = Nothing
        Me.SubReportAuxiliaryOutputSchedules.ReportSource = InstanceReportSource11
        Me.SubReportAuxiliaryOutputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBOutputSchedules
        '
        Me.SubReportIOCBOutputSchedules.KeepTogether = False
        Me.SubReportIOCBOutputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.4000000953674316R))
        Me.SubReportIOCBOutputSchedules.Name = "SubReportIOCBOutputSchedules"
        InstanceReportSource12.ReportDocument = Nothing
        Me.SubReportIOCBOutputSchedules.ReportSource = InstanceReportSource12
        Me.SubReportIOCBOutputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportPresent3
        '
        Me.SubReportPresent3.KeepTogether = False
        Me.SubReportPresent3.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.0999999046325684R))
        Me.SubReportPresent3.Name = "SubReportPresent3"
        InstanceReportSource13.ReportDocument = Nothing
        Me.SubReportPresent3.ReportSource = InstanceReportSource13
        Me.SubReportPresent3.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportFloorSchedules
        '
        Me.SubReportFloorSchedules.KeepTogether = False
        Me.SubReportFloorSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.5R))
        Me.SubReportFloorSchedules.Name = "SubReportFloorSchedules"
        InstanceReportSource14.ReportDocument = Nothing
        Me.SubReportFloorSchedules.ReportSource = InstanceReportSource14
        Me.SubReportFloorSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportGlobalIOs
        '
        Me.SubReportGlobalIOs.KeepTogether = False
        Me.SubReportGlobalIOs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2999999523162842R))
        Me.SubReportGlobalIOs.Name = "SubReportGlobalIOs"
        InstanceReportSource15.ReportDocument = Nothing
        Me.SubReportGlobalIOs.ReportSource = InstanceReportSource15
        Me.SubReportGlobalIOs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBInputs
        '
        Me.SubReportIOCBInputs.KeepTogether = False
        Me.SubReportIOCBInputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.SubReportIOCBInputs.Name = "SubReportIOCBInputs"
        InstanceReportSource16.ReportDocument = Nothing
        Me.SubReportIOCBInputs.ReportSource = InstanceReportSource16
        Me.SubReportIOCBInputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBOutputs
        '
        Me.SubReportIOCBOutputs.KeepTogether = False
        Me.SubReportIOCBOutputs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.100000023841858R))
        Me.SubReportIOCBOutputs.Name = "SubReportIOCBOutputs"
        InstanceReportSource17.ReportDocument = Nothing
        Me.SubReportIOCBOutputs.ReportSource = InstanceReportSource17
        Me.SubReportIOCBOutputs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportIOCBOutputs.Style.BackgroundColor = System.Drawing.Color.Empty
        '
        'SubReportIOCBRules
        '
        Me.SubReportIOCBRules.KeepTogether = False
        Me.SubReportIOCBRules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.SubReportIOCBRules.Name = "SubReportIOCBRules"
        InstanceReportSource18.ReportDocument = Nothing
        Me.SubReportIOCBRules.ReportSource = InstanceReportSource18
        Me.SubReportIOCBRules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportIOCBInputSchedules
        '
        Me.SubReportIOCBInputSchedules.KeepTogether = False
        Me.SubReportIOCBInputSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.SubReportIOCBInputSchedules.Name = "SubReportIOCBInputSchedules"
        InstanceReportSource19.ReportDocument = Nothing
        Me.SubReportIOCBInputSchedules.ReportSource = InstanceReportSource19
        Me.SubReportIOCBInputSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportSchedules
        '
        Me.SubReportSchedules.KeepTogether = False
        Me.SubReportSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.600000023841858R))
        Me.SubReportSchedules.Name = "SubReportSchedules"
        InstanceReportSource20.ReportDocument = Nothing
        Me.SubReportSchedules.ReportSource = InstanceReportSource20
        Me.SubReportSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportPanels
        '
        Me.SubReportPanels.KeepTogether = False
        Me.SubReportPanels.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R))
        Me.SubReportPanels.Name = "SubReportPanels"
        InstanceReportSource21.ReportDocument = Nothing
        Me.SubReportPanels.ReportSource = InstanceReportSource21
        Me.SubReportPanels.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportDoorGALs
        '
        Me.SubReportDoorGALs.KeepTogether = False
        Me.SubReportDoorGALs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.700000047683716R))
        Me.SubReportDoorGALs.Name = "SubReportDoorGALs"
        InstanceReportSource22.ReportDocument = Nothing
        Me.SubReportDoorGALs.ReportSource = InstanceReportSource22
        Me.SubReportDoorGALs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportBanks
        '
        Me.SubReportBanks.KeepTogether = False
        Me.SubReportBanks.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.SubReportBanks.Name = "SubReportBanks"
        InstanceReportSource23.ReportDocument = Nothing
        Me.SubReportBanks.ReportSource = InstanceReportSource23
        Me.SubReportBanks.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportFloors
        '
        Me.SubReportFloors.KeepTogether = False
        Me.SubReportFloors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.SubReportFloors.Name = "SubReportFloors"
        InstanceReportSource24.ReportDocument = Nothing
        Me.SubReportFloors.ReportSource = InstanceReportSource24
        Me.SubReportFloors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportElevatorGALs
        '
        Me.SubReportElevatorGALs.KeepTogether = False
        Me.SubReportElevatorGALs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.799999952316284R))
        Me.SubReportElevatorGALs.Name = "SubReportElevatorGALs"
        InstanceReportSource25.ReportDocument = Nothing
        Me.SubReportElevatorGALs.ReportSource = InstanceReportSource25
        Me.SubReportElevatorGALs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportEPlexDoors
        '
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule1.Style.Visible = False
        Me.SubReportEPlexDoors.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.SubReportEPlexDoors.KeepTogether = False
        Me.SubReportEPlexDoors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.SubReportEPlexDoors.Name = "SubReportEPlexDoors"
        InstanceReportSource26.ReportDocument = Nothing
        Me.SubReportEPlexDoors.ReportSource = InstanceReportSource26
        Me.SubReportEPlexDoors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportEPlexDoorSchedules
        '
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule2.Style.Visible = False
        Me.SubReportEPlexDoorSchedules.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule2})
        Me.SubReportEPlexDoorSchedules.KeepTogether = False
        Me.SubReportEPlexDoorSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7999999523162842R))
        Me.SubReportEPlexDoorSchedules.Name = "SubReportEPlexDoorSchedules"
        InstanceReportSource27.ReportDocument = Nothing
        Me.SubReportEPlexDoorSchedules.ReportSource = InstanceReportSource27
        Me.SubReportEPlexDoorSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportEPlexGroupAccessLevels
        '
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule3.Style.Visible = False
        Me.SubReportEPlexGroupAccessLevels.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3})
        Me.SubReportEPlexGroupAccessLevels.KeepTogether = False
        Me.SubReportEPlexGroupAccessLevels.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R))
        Me.SubReportEPlexGroupAccessLevels.Name = "SubReportEPlexGroupAccessLevels"
        InstanceReportSource28.ReportDocument = Nothing
        Me.SubReportEPlexGroupAccessLevels.ReportSource = InstanceReportSource28
        Me.SubReportEPlexGroupAccessLevels.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportBestDoors
        '
        FormattingRule4.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule4.Style.Visible = False
        Me.SubReportBestDoors.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule4})
        Me.SubReportBestDoors.KeepTogether = False
        Me.SubReportBestDoors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportBestDoors.Name = "SubReportBestDoors"
        InstanceReportSource29.ReportDocument = Nothing
        Me.SubReportBestDoors.ReportSource = InstanceReportSource29
        Me.SubReportBestDoors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportBestDoorGroupSchedules
        '
        FormattingRule5.Filters.Add(New Telerik.Reporting.Filter("= My.EPlexVisible()", Telerik.Reporting.FilterOperator.Equal, "False"))
        FormattingRule5.Style.Visible = False
        Me.SubReportBestDoorGroupSchedules.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule5})
        Me.SubReportBestDoorGroupSchedules.KeepTogether = False
        Me.SubReportBestDoorGroupSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.899999976158142R))
        Me.SubReportBestDoorGroupSchedules.Name = "SubReportBestDoorGroupSchedules"
        InstanceReportSource30.ReportDocument = Nothing
        Me.SubReportBestDoorGroupSchedules.ReportSource = InstanceReportSource30
        Me.SubReportBestDoorGroupSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'SubReportBestDoorGALs
        '
        Me.SubReportBestDoorGALs.KeepTogether = False
        Me.SubReportBestDoorGALs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.0R))
        Me.SubReportBestDoorGALs.Name = "SubReportBestDoorGALs"
        InstanceReportSource31.ReportDocument = Nothing
        Me.SubReportBestDoorGALs.ReportSource = InstanceReportSource31
        Me.SubReportBestDoorGALs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = False
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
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
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = "Title"
        Me.ReportTitle.Value = "= My.Localize(""SiteSetupReport"")"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Double
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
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
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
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
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(6.5540008544921875R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName, Me.SiteDescription, Me.SiteImage, Me.DefaultGroupAccessHeader, Me.PoolingSuspended, Me.DefaultGroupAccess, Me.ExtendedMemory, Me.ADAgent, Me.TextBox1, Me.TextBox2})
        Me.ReportHeader.KeepTogether = False
        Me.ReportHeader.Name = "ReportHeader"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.SiteName.Style.Visible = True
        Me.SiteName.StyleName = ""
        Me.SiteName.Value = "=Fields.Name"
        '
        'SiteDescription
        '
        Me.SiteDescription.CanGrow = True
        Me.SiteDescription.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(4.700000286102295R))
        Me.SiteDescription.Name = "SiteDescription"
        Me.SiteDescription.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(1.5999997854232788R))
        Me.SiteDescription.Style.Font.Name = "Arial"
        Me.SiteDescription.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.SiteDescription.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.SiteDescription.StyleName = "Data"
        Me.SiteDescription.Value = "=Fields.Description"
        '
        'SiteImage
        '
        Me.SiteImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R), Telerik.Reporting.Drawing.Unit.Cm(0.30000001192092896R))
        Me.SiteImage.MimeType = ""
        Me.SiteImage.Name = "SiteImage"
        Me.SiteImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(6.0R))
        Me.SiteImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.SiteImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.SiteImage.Value = "=Fields.Contents"
        '
        'DefaultGroupAccessHeader
        '
        Me.DefaultGroupAccessHeader.CanGrow = True
        Me.DefaultGroupAccessHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.DefaultGroupAccessHeader.Name = "DefaultGroupAccessHeader"
        Me.DefaultGroupAccessHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.900000095367432R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DefaultGroupAccessHeader.StyleName = "Caption"
        Me.DefaultGroupAccessHeader.Value = "= My.Localize(""DefaultGroupAccess"")"
        '
        'PoolingSuspended
        '
        Me.PoolingSuspended.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(4.0R))
        Me.PoolingSuspended.Name = "PoolingSuspended"
        Me.PoolingSuspended.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PoolingSuspended.StyleName = "Caption"
        Me.PoolingSuspended.Text = "= My.Localize(""PollingSuspended"")"
        Me.PoolingSuspended.Value = "= Fields.PollingSuspended"
        '
        'DefaultGroupAccess
        '
        Me.DefaultGroupAccess.CanGrow = True
        FormattingRule6.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.DefaultTimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        FormattingRule6.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        FormattingRule6.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule6.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        FormattingRule7.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.DefaultTimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        FormattingRule7.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        FormattingRule7.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule7.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DefaultGroupAccess.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule6, FormattingRule7})
        Me.DefaultGroupAccess.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.DefaultGroupAccess.Name = "DefaultGroupAccess"
        Me.DefaultGroupAccess.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DefaultGroupAccess.Style.Color = System.Drawing.Color.FromArgb(136, 183, 224)
        Me.DefaultGroupAccess.Style.Font.Name = "Arial"
        Me.DefaultGroupAccess.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.DefaultGroupAccess.StyleName = "Data"
        Me.DefaultGroupAccess.Value = "= My.NoAccessTimeZone(Fields.TimeZoneName)"
        '
        'ExtendedMemory
        '
        Me.ExtendedMemory.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(3.3000001907348633R))
        Me.ExtendedMemory.Name = "ExtendedMemory"
        Me.ExtendedMemory.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedMemory.StyleName = "Caption"
        Me.ExtendedMemory.Text = "= My.Localize(""Enable90000CredentialSupport"")"
        Me.ExtendedMemory.Value = "= Fields.ExtendedMemory"
        '
        'ADAgent
        '
        Me.ADAgent.Bindings.Add(New Telerik.Reporting.Binding("Visible", "= My.ADLicense()"))
        Me.ADAgent.CanShrink = True
        Me.ADAgent.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.099999904632568R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.ADAgent.Name = "ADAgent"
        Me.ADAgent.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.899999618530273R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ADAgent.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.ADAgent.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ADAgent.Style.Visible = True
        Me.ADAgent.StyleName = "Caption"
        Me.ADAgent.Text = "= My.Localize(""ADAgent"")"
        Me.ADAgent.Value = "= Fields.ADAgent"
        '
        'TextBox1
        '
        Me.TextBox1.CanGrow = True
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.000208854675293R), Telerik.Reporting.Drawing.Unit.Cm(1.8999998569488525R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TextBox1.Style.Color = System.Drawing.Color.Black
        Me.TextBox1.Style.Font.Name = "Arial"
        Me.TextBox1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9.0R)
        Me.TextBox1.StyleName = "Data"
        Me.TextBox1.Value = "= My.SiteResetAntiPassback(Fields.ResetAntipassbackTime)"
        '
        'TextBox2
        '
        Me.TextBox2.CanGrow = True
        Me.TextBox2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.100000381469727R), Telerik.Reporting.Drawing.Unit.Cm(1.8999998569488525R))
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.900000095367432R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TextBox2.StyleName = "Caption"
        Me.TextBox2.Value = "= My.Localize(""ResetAntiPassback"")"
        '
        'ReportFooter
        '
        Me.ReportFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R)
        Me.ReportFooter.Name = "ReportFooter"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R)
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'SiteSetup
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.PageFooter, Me.ReportHeader, Me.ReportFooter, Me.Detail})
        Me.Name = "SiteSetup"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.FromArgb(255, 170, 1)
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
        StyleRule1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule2.Style.Color = System.Drawing.Color.Black
        StyleRule2.Style.Font.Bold = True
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule3.Style.Font.Name = "Arial"
        StyleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("PageInfo")})
        StyleRule4.Style.Font.Name = "Arial"
        StyleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(11.0R)
        StyleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule5.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        StyleRule5.Style.Color = System.Drawing.Color.Navy
        StyleRule5.Style.Font.Bold = True
        StyleRule5.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        StyleRule5.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3, StyleRule4, StyleRule5})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooter As Telerik.Reporting.ReportFooterSection
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents SiteDescription As Telerik.Reporting.TextBox
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents SubReportHolidays As Telerik.Reporting.SubReport
    Friend WithEvents SubReportInputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportReaders As Telerik.Reporting.SubReport
    Friend WithEvents SubReportDoors As Telerik.Reporting.SubReport
    Friend WithEvents SubReportAuxiliaryOutputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportInputSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportGroups As Telerik.Reporting.SubReport
    Friend WithEvents SubReportReaderSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportDoorSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportAuxiliaryOutputSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBOutputSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportPresent3 As Telerik.Reporting.SubReport
    Friend WithEvents SubReportFloorSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportGlobalIOs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBInputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBOutputs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBRules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportIOCBInputSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportUsers As Telerik.Reporting.SubReport
    Friend WithEvents SubReportPanels As Telerik.Reporting.SubReport
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents SiteImage As Telerik.Reporting.PictureBox
    Friend WithEvents PoolingSuspended As Telerik.Reporting.CheckBox
    Friend WithEvents SubReportDoorGALs As Telerik.Reporting.SubReport
    Friend WithEvents SubReportBanks As Telerik.Reporting.SubReport
    Friend WithEvents SubReportFloors As Telerik.Reporting.SubReport
    Friend WithEvents SubReportElevatorGALs As Telerik.Reporting.SubReport
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ExtendedMemory As Telerik.Reporting.CheckBox
    Friend WithEvents ADAgent As Telerik.Reporting.CheckBox
    Friend WithEvents DefaultGroupAccessHeader As Telerik.Reporting.TextBox
    Friend WithEvents DefaultGroupAccess As Telerik.Reporting.TextBox
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox2 As Telerik.Reporting.TextBox
    Friend WithEvents SubReportEPlexDoors As Telerik.Reporting.SubReport
    Friend WithEvents SubReportEPlexDoorSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportEPlexGroupAccessLevels As Telerik.Reporting.SubReport
    Friend WithEvents SubReportBestDoors As Telerik.Reporting.SubReport
    Friend WithEvents SubReportBestDoorGroupSchedules As Telerik.Reporting.SubReport
    Friend WithEvents SubReportBestDoorGALs As Telerik.Reporting.SubReport
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
