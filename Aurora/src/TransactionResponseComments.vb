''' <summary>
''' Layout for one transaction. The first group's header prints the transaction fields. The second
''' group's header prints the response instructions and its footer the comments. The detail section
''' has zero height, so data shows only through these group sections.
''' </summary>
Public Class TransactionResponseComments
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' The constructor only runs InitializeComponent, which builds every section, binds each text
    ''' box to its field expression and registers the two groups, so the report is usable only after
    ''' construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim instanceReportSource1 As New Telerik.Reporting.InstanceReportSource()
        Dim instanceReportSource2 As New Telerik.Reporting.InstanceReportSource()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TransactionResponseComments))
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim group2 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.groupFooterSection = New Telerik.Reporting.GroupFooterSection()
        Me.groupHeaderSection = New Telerik.Reporting.GroupHeaderSection()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.ACU = New Telerik.Reporting.TextBox()
        Me.Person = New Telerik.Reporting.TextBox()
        Me.Device = New Telerik.Reporting.TextBox()
        Me.Transaction = New Telerik.Reporting.TextBox()
        Me.DateValue = New Telerik.Reporting.TextBox()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.TransactionHeader = New Telerik.Reporting.TextBox()
        Me.LastUpdated = New Telerik.Reporting.TextBox()
        Me.CredentialLabel = New Telerik.Reporting.TextBox()
        Me.DateLabel = New Telerik.Reporting.TextBox()
        Me.TransactionLabel = New Telerik.Reporting.TextBox()
        Me.DeviceLabel = New Telerik.Reporting.TextBox()
        Me.PersonLabel = New Telerik.Reporting.TextBox()
        Me.ACULabel = New Telerik.Reporting.TextBox()
        Me.SiteNameLabel = New Telerik.Reporting.TextBox()
        Me.LastUpdatedLabel = New Telerik.Reporting.TextBox()
        Me.groupFooterSection1 = New Telerik.Reporting.GroupFooterSection()
        Me.ResponseCommentsHeader = New Telerik.Reporting.TextBox()
        Me.ResponseComments = New Telerik.Reporting.TextBox()
        Me.ResponseInstructionsSection = New Telerik.Reporting.GroupHeaderSection()
        Me.ResponseInstructionsHeader = New Telerik.Reporting.TextBox()
        Me.Location = New Telerik.Reporting.TextBox()
        Me.Instructions = New Telerik.Reporting.TextBox()
        Me.ContactSubReport = New Telerik.Reporting.SubReport()
        Me.EmergencyContactsSubReport = New Telerik.Reporting.SubReport()
        Me.InstructionsLabel = New Telerik.Reporting.TextBox()
        Me.LocationLabel = New Telerik.Reporting.TextBox()
        Me.pageHeaderSection1 = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.pageFooterSection1 = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'groupFooterSection
        '
        Me.groupFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.groupFooterSection.Name = "groupFooterSection"
        '
        'groupHeaderSection
        '
        Me.groupHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(6.2000002861022949R)
        Me.groupHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName, Me.ACU, Me.Person, Me.Device, Me.Transaction, Me.DateValue, Me.Credential, Me.TransactionHeader, Me.LastUpdated, Me.CredentialLabel, Me.DateLabel, Me.TransactionLabel, Me.DeviceLabel, Me.PersonLabel, Me.ACULabel, Me.SiteNameLabel, Me.LastUpdatedLabel})
        Me.groupHeaderSection.KeepTogether = False
        Me.groupHeaderSection.Name = "groupHeaderSection"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(1.4000000953674316R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SiteName.StyleName = "Data"
        Me.SiteName.Value = "=Fields.Site"
        '
        'ACU
        '
        Me.ACU.CanGrow = True
        Me.ACU.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(2.0000002384185791R))
        Me.ACU.Name = "ACU"
        Me.ACU.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACU.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ACU.StyleName = "Data"
        Me.ACU.Value = "=Fields.Panel"
        '
        'Person
        '
        Me.Person.CanGrow = True
        Me.Person.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(3.2000000476837158R))
        Me.Person.Name = "Person"
        Me.Person.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Person.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Person.StyleName = "Data"
        Me.Person.Value = "=Fields.Person"
        '
        'Device
        '
        Me.Device.CanGrow = True
        Me.Device.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.Device.Name = "Device"
        Me.Device.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Device.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Device.StyleName = "Data"
        Me.Device.Value = "=Fields.Device"
        '
        'Transaction
        '
        Me.Transaction.CanGrow = True
        Me.Transaction.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(4.3999996185302734R))
        Me.Transaction.Name = "Transaction"
        Me.Transaction.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Transaction.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Transaction.StyleName = "Data"
        Me.Transaction.Value = "=Fields.Type"
        '
        'DateValue
        '
        Me.DateValue.CanGrow = True
        Me.DateValue.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(5.0000004768371582R))
        Me.DateValue.Name = "DateValue"
        Me.DateValue.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DateValue.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DateValue.StyleName = "Data"
        Me.DateValue.Value = "=Fields.Date"
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(3.8000001907348633R))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Credential.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "=Fields.Credential_Number"
        '
        'TransactionHeader
        '
        Me.TransactionHeader.CanGrow = True
        Me.TransactionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.TransactionHeader.Name = "TransactionHeader"
        Me.TransactionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TransactionHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.TransactionHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.TransactionHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TransactionHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.TransactionHeader.Style.Color = System.Drawing.Color.Navy
        Me.TransactionHeader.Style.Font.Bold = True
        Me.TransactionHeader.Style.Font.Name = "Arial"
        Me.TransactionHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        Me.TransactionHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TransactionHeader.StyleName = ""
        Me.TransactionHeader.Value = "= My.Localize(""Transaction"")"
        '
        'LastUpdated
        '
        Me.LastUpdated.CanGrow = True
        Me.LastUpdated.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(5.5999994277954102R))
        Me.LastUpdated.Name = "LastUpdated"
        Me.LastUpdated.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.LastUpdated.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.LastUpdated.StyleName = "Data"
        Me.LastUpdated.Value = "= My.LastUpdateOnNoDateConversion(Fields.Response.LastUpdate, Fields.Response.La" &
    "stUpdateBy.Name)"
        '
        'CredentialLabel
        '
        Me.CredentialLabel.CanGrow = True
        Me.CredentialLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(3.8000001907348633R))
        Me.CredentialLabel.Name = "CredentialLabel"
        Me.CredentialLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CredentialLabel.Style.Font.Bold = True
        Me.CredentialLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialLabel.StyleName = "Caption"
        Me.CredentialLabel.Value = "= My.Localize(""Credential"")"
        '
        'DateLabel
        '
        Me.DateLabel.CanGrow = True
        Me.DateLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(5.0000004768371582R))
        Me.DateLabel.Name = "DateLabel"
        Me.DateLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DateLabel.Style.Font.Bold = True
        Me.DateLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DateLabel.StyleName = "Caption"
        Me.DateLabel.Value = "= My.Localize(""Date1"")"
        '
        'TransactionLabel
        '
        Me.TransactionLabel.CanGrow = True
        Me.TransactionLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(4.3999996185302734R))
        Me.TransactionLabel.Name = "TransactionLabel"
        Me.TransactionLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TransactionLabel.Style.Font.Bold = True
        Me.TransactionLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TransactionLabel.StyleName = "Caption"
        Me.TransactionLabel.Value = "= My.Localize(""Transaction"")"
        '
        'DeviceLabel
        '
        Me.DeviceLabel.CanGrow = True
        Me.DeviceLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.DeviceLabel.Name = "DeviceLabel"
        Me.DeviceLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.DeviceLabel.Style.Font.Bold = True
        Me.DeviceLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DeviceLabel.StyleName = "Caption"
        Me.DeviceLabel.Value = "= My.Localize(""Device"")"
        '
        'PersonLabel
        '
        Me.PersonLabel.CanGrow = True
        Me.PersonLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(3.2000000476837158R))
        Me.PersonLabel.Name = "PersonLabel"
        Me.PersonLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonLabel.Style.Font.Bold = True
        Me.PersonLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonLabel.StyleName = "Caption"
        Me.PersonLabel.Value = "= My.Localize(""Person"")"
        '
        'ACULabel
        '
        Me.ACULabel.CanGrow = True
        Me.ACULabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(2R))
        Me.ACULabel.Name = "ACULabel"
        Me.ACULabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACULabel.Style.Font.Bold = True
        Me.ACULabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ACULabel.StyleName = "Caption"
        Me.ACULabel.Value = "= My.Localize(""ACU"")"
        '
        'SiteNameLabel
        '
        Me.SiteNameLabel.CanGrow = True
        Me.SiteNameLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(1.3999999761581421R))
        Me.SiteNameLabel.Name = "SiteNameLabel"
        Me.SiteNameLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteNameLabel.Style.Font.Bold = True
        Me.SiteNameLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SiteNameLabel.StyleName = "Caption"
        Me.SiteNameLabel.Value = "= My.Localize(""Site"")"
        '
        'LastUpdatedLabel
        '
        Me.LastUpdatedLabel.CanGrow = True
        Me.LastUpdatedLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(5.5999994277954102R))
        Me.LastUpdatedLabel.Name = "LastUpdatedLabel"
        Me.LastUpdatedLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.LastUpdatedLabel.Style.Font.Bold = True
        Me.LastUpdatedLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.LastUpdatedLabel.StyleName = "Caption"
        Me.LastUpdatedLabel.Value = "= My.Localize(""LastUpdated"")"
        '
        'groupFooterSection1
        '
        Me.groupFooterSection1.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
        Me.groupFooterSection1.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ResponseCommentsHeader, Me.ResponseComments})
        Me.groupFooterSection1.KeepTogether = False
        Me.groupFooterSection1.Name = "groupFooterSection1"
        '
        'ResponseCommentsHeader
        '
        Me.ResponseCommentsHeader.CanGrow = True
        Me.ResponseCommentsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ResponseCommentsHeader.Name = "ResponseCommentsHeader"
        Me.ResponseCommentsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ResponseCommentsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.ResponseCommentsHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ResponseCommentsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ResponseCommentsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.ResponseCommentsHeader.Style.Color = System.Drawing.Color.Navy
        Me.ResponseCommentsHeader.Style.Font.Bold = True
        Me.ResponseCommentsHeader.Style.Font.Name = "Arial"
        Me.ResponseCommentsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        Me.ResponseCommentsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ResponseCommentsHeader.StyleName = ""
        Me.ResponseCommentsHeader.Value = "= My.Localize(""ResponseComments"")"
        '
        'ResponseComments
        '
        Me.ResponseComments.CanGrow = True
        Me.ResponseComments.CanShrink = True
        Me.ResponseComments.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(1.3999999761581421R))
        Me.ResponseComments.Name = "ResponseComments"
        Me.ResponseComments.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ResponseComments.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ResponseComments.StyleName = "Data"
        Me.ResponseComments.Value = "=Fields.Response.Comment"
        '
        'ResponseInstructionsSection
        '
        Me.ResponseInstructionsSection.Height = Telerik.Reporting.Drawing.Unit.Cm(5.5999989509582520R)
        Me.ResponseInstructionsSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ResponseInstructionsHeader, Me.Location, Me.Instructions, Me.ContactSubReport, Me.EmergencyContactsSubReport, Me.InstructionsLabel, Me.LocationLabel})
        Me.ResponseInstructionsSection.KeepTogether = False
        Me.ResponseInstructionsSection.Name = "ResponseInstructionsSection"
        '
        'ResponseInstructionsHeader
        '
        Me.ResponseInstructionsHeader.CanGrow = True
        Me.ResponseInstructionsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ResponseInstructionsHeader.Name = "ResponseInstructionsHeader"
        Me.ResponseInstructionsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ResponseInstructionsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.ResponseInstructionsHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ResponseInstructionsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ResponseInstructionsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.ResponseInstructionsHeader.Style.Color = System.Drawing.Color.Navy
        Me.ResponseInstructionsHeader.Style.Font.Bold = True
        Me.ResponseInstructionsHeader.Style.Font.Name = "Arial"
        Me.ResponseInstructionsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14R)
        Me.ResponseInstructionsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ResponseInstructionsHeader.StyleName = ""
        Me.ResponseInstructionsHeader.Value = "= My.Localize(""ResponseInstructions"")"
        '
        'Location
        '
        Me.Location.CanGrow = True
        Me.Location.CanShrink = True
        Me.Location.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(3.4000000953674316R))
        Me.Location.Name = "Location"
        Me.Location.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Location.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Location.StyleName = "Data"
        Me.Location.Value = "=Fields.ResponseInstruction.Location"
        '
        'Instructions
        '
        Me.Instructions.CanGrow = True
        Me.Instructions.CanShrink = True
        Me.Instructions.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(2R))
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Instructions.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Instructions.StyleName = "Data"
        Me.Instructions.Value = "=Fields.ResponseInstruction.Instruction"
        '
        'ContactSubReport
        '
        Me.ContactSubReport.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(4.1999998092651367R))
        Me.ContactSubReport.Name = "ContactSubReport"
        instanceReportSource1.ReportDocument = Nothing
        Me.ContactSubReport.ReportSource = instanceReportSource1
        Me.ContactSubReport.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(0.59999889135360718R))
        Me.ContactSubReport.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'EmergencyContactsSubReport
        '
        Me.EmergencyContactsSubReport.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(5R))
        Me.EmergencyContactsSubReport.Name = "EmergencyContactsSubReport"
        instanceReportSource2.ReportDocument = Nothing
        Me.EmergencyContactsSubReport.ReportSource = instanceReportSource2
        Me.EmergencyContactsSubReport.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(0.59999889135360718R))
        Me.EmergencyContactsSubReport.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'InstructionsLabel
        '
        Me.InstructionsLabel.CanGrow = True
        Me.InstructionsLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(1.3999999761581421R))
        Me.InstructionsLabel.Name = "InstructionsLabel"
        Me.InstructionsLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.InstructionsLabel.Style.Font.Bold = True
        Me.InstructionsLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.InstructionsLabel.StyleName = "Caption"
        Me.InstructionsLabel.Value = "= My.Localize(""Instructions"")"
        '
        'LocationLabel
        '
        Me.LocationLabel.CanGrow = True
        Me.LocationLabel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(2.7999999523162842R))
        Me.LocationLabel.Name = "LocationLabel"
        Me.LocationLabel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.LocationLabel.Style.Font.Bold = True
        Me.LocationLabel.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.LocationLabel.StyleName = "Caption"
        Me.LocationLabel.Value = "= My.Localize(""Location"")"
        '
        'pageHeaderSection1
        '
        Me.pageHeaderSection1.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.pageHeaderSection1.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.pageHeaderSection1.Name = "pageHeaderSection1"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.40000000596046448R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""TransactionResponseReport"")"
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.detail.Name = "detail"
        '
        'pageFooterSection1
        '
        Me.pageFooterSection1.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.pageFooterSection1.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.AuroraVersion})
        Me.pageFooterSection1.Name = "pageFooterSection1"
        Me.pageFooterSection1.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.099999949336051941R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ReportTime.StyleName = ""
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0.099900230765342712R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = ""
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.39687499403953552R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'group1
        '
        group1.GroupFooter = Me.groupFooterSection
        group1.GroupHeader = Me.groupHeaderSection
        group1.Name = "group"
        '
        'group2
        '
        group2.GroupFooter = Me.groupFooterSection1
        group2.GroupHeader = Me.ResponseInstructionsSection
        group2.Name = "group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1, group2})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.groupHeaderSection, Me.groupFooterSection, Me.ResponseInstructionsSection, Me.groupFooterSection1, Me.pageHeaderSection1, Me.detail, Me.pageFooterSection1})
        Me.Name = "TransactionResponseComments"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.TextItemBase)), New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.HtmlTextBox))})
        styleRule1.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Point(2R)
        styleRule1.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Point(2R)
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents pageHeaderSection1 As Telerik.Reporting.PageHeaderSection
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' The page footer prints the render time from NOW(), page text from My.ReportPages(PageNumber,
    ''' PageCount) and My.AuroraVersion(), above a solid top border.
    ''' </summary>
    Friend WithEvents pageFooterSection1 As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Rows sit 0.6 cm apart from 1.4 to 5.6 cm: each caption starts at 1 cm and is 4 cm wide, and
    ''' its value starts at 5 cm and is 13 cm wide, so values end at 18 cm inside the 19 cm report
    ''' width.
    ''' </summary>
    Friend WithEvents groupHeaderSection As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents groupFooterSection As Telerik.Reporting.GroupFooterSection
    ''' <summary>
    ''' Control names differ from field names: SiteName reads Fields.Site, ACU reads Fields.Panel,
    ''' Transaction reads Fields.Type, and Credential reads Fields.Credential_Number.
    ''' </summary>
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents ACU As Telerik.Reporting.TextBox
    Friend WithEvents Person As Telerik.Reporting.TextBox
    Friend WithEvents Device As Telerik.Reporting.TextBox
    Friend WithEvents Transaction As Telerik.Reporting.TextBox
    Friend WithEvents DateValue As Telerik.Reporting.TextBox
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents TransactionHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Instructions sits at 2 cm, Location at 3.4 cm, and the two subreports at 4.2 and 5 cm, each
    ''' below its caption.
    ''' </summary>
    Friend WithEvents ResponseInstructionsSection As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ResponseInstructionsHeader As Telerik.Reporting.TextBox
    Friend WithEvents groupFooterSection1 As Telerik.Reporting.GroupFooterSection
    Friend WithEvents Location As Telerik.Reporting.TextBox
    Friend WithEvents Instructions As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Both contact subreports start with an InstanceReportSource whose ReportDocument is Nothing,
    ''' so they render empty until a report document is assigned.
    ''' </summary>
    Friend WithEvents ContactSubReport As Telerik.Reporting.SubReport
    Friend WithEvents ResponseCommentsHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Bound to Fields.Response.Comment, with CanGrow and CanShrink so the footer fits the comment
    ''' length.
    ''' </summary>
    Friend WithEvents ResponseComments As Telerik.Reporting.TextBox
    Friend WithEvents EmergencyContactsSubReport As Telerik.Reporting.SubReport
    ''' <summary>
    ''' Bound to Fields.Response.LastUpdate and Fields.Response.LastUpdateBy.Name, so each data item
    ''' needs a Response with these members.
    ''' </summary>
    Friend WithEvents LastUpdated As Telerik.Reporting.TextBox
    Friend WithEvents CredentialLabel As Telerik.Reporting.TextBox
    Friend WithEvents DateLabel As Telerik.Reporting.TextBox
    Friend WithEvents TransactionLabel As Telerik.Reporting.TextBox
    Friend WithEvents DeviceLabel As Telerik.Reporting.TextBox
    Friend WithEvents PersonLabel As Telerik.Reporting.TextBox
    Friend WithEvents ACULabel As Telerik.Reporting.TextBox
    Friend WithEvents SiteNameLabel As Telerik.Reporting.TextBox
    Friend WithEvents LastUpdatedLabel As Telerik.Reporting.TextBox
    Friend WithEvents InstructionsLabel As Telerik.Reporting.TextBox
    Friend WithEvents LocationLabel As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The image loads from the resource "ReportImage.Value" and is scaled proportionally into a
    ''' 113 by 34 pixel box.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
