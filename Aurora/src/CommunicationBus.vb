Imports System.ComponentModel
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports System.Resources

''' <summary>
''' The Letter page leaves 19.0 cm between margins (21.59 minus 1.32 left and 1.27 right), so 19 cm
''' boxes fit exactly. The one group has no grouping expression, so its header and footer wrap the
''' whole panel list once.
''' </summary>
Public Class CommunicationBus
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Holds the 113 by 34 pixel logo at the left and the title from 3 cm to 18.5 cm, so the two do
    ''' not overlap within the 1.7 cm band.
    ''' </summary>
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    ''' <summary>
    ''' Detail boxes sit at 0, 5.5, 11 and 13.5 cm, under the matching header titles; move both
    ''' together.
    ''' </summary>
    Friend WithEvents PersonDetailSection As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    ''' <summary>
    ''' The warning box spans 0.6 to 1.2 cm, filling the lower half of this band.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    ''' <summary>
    ''' Rows step by 0.6 cm: the description sits at 0.5, then label and value pairs at 1.4, 2.0,
    ''' 2.6 and 3.2 cm, with labels in the first 6 cm and values from 6 cm; the column titles at 4.4
    ''' cm end exactly at the 5 cm bottom.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Footer boxes start at 0, 7 and 14 cm, each 5 cm wide, so the last one ends at 19 cm.
    ''' </summary>
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents Serial As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents Type As Telerik.Reporting.TextBox
    Friend WithEvents ACU As Telerik.Reporting.TextBox
    Friend WithEvents ACUHeader As Telerik.Reporting.TextBox
    Friend WithEvents TypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents SiteHeader As Telerik.Reporting.TextBox
    Friend WithEvents SerialHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommunicationBusDescription As Telerik.Reporting.TextBox
    Friend WithEvents CommunicationTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommunicationType As Telerik.Reporting.TextBox
    Friend WithEvents Server As Telerik.Reporting.TextBox
    Friend WithEvents ServerHeader As Telerik.Reporting.TextBox
    Friend WithEvents PortHeader As Telerik.Reporting.TextBox
    Friend WithEvents Port As Telerik.Reporting.TextBox
    Friend WithEvents IPAddressHeader As Telerik.Reporting.TextBox
    Friend WithEvents IPAddress As Telerik.Reporting.TextBox
    Friend WithEvents CommunicationBusWarning As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CommunicationBus))
        Dim reportGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.CommunicationBusWarning = New Telerik.Reporting.TextBox()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ACUHeader = New Telerik.Reporting.TextBox()
        Me.TypeHeader = New Telerik.Reporting.TextBox()
        Me.SiteHeader = New Telerik.Reporting.TextBox()
        Me.SerialHeader = New Telerik.Reporting.TextBox()
        Me.CommunicationBusDescription = New Telerik.Reporting.TextBox()
        Me.CommunicationTypeHeader = New Telerik.Reporting.TextBox()
        Me.CommunicationType = New Telerik.Reporting.TextBox()
        Me.Server = New Telerik.Reporting.TextBox()
        Me.ServerHeader = New Telerik.Reporting.TextBox()
        Me.PortHeader = New Telerik.Reporting.TextBox()
        Me.Port = New Telerik.Reporting.TextBox()
        Me.IPAddressHeader = New Telerik.Reporting.TextBox()
        Me.IPAddress = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.PersonDetailSection = New Telerik.Reporting.DetailSection()
        Me.Serial = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.Type = New Telerik.Reporting.TextBox()
        Me.ACU = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R)
        Me.GroupFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.CommunicationBusWarning})
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = True
        '
        'CommunicationBusWarning
        '
        Me.CommunicationBusWarning.Action = Nothing
        Me.CommunicationBusWarning.CanGrow = True
        Me.CommunicationBusWarning.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CommunicationBusWarning.Name = "CommunicationBusWarning"
        Me.CommunicationBusWarning.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CommunicationBusWarning.Style.Color = System.Drawing.Color.Navy
        Me.CommunicationBusWarning.Style.Font.Bold = True
        Me.CommunicationBusWarning.Style.Font.Name = "Arial"
        Me.CommunicationBusWarning.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.CommunicationBusWarning.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CommunicationBusWarning.Value = ""
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(5.0R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ACUHeader, Me.TypeHeader, Me.SiteHeader, Me.SerialHeader, Me.CommunicationBusDescription, Me.CommunicationTypeHeader, Me.CommunicationType, Me.Server, Me.ServerHeader, Me.PortHeader, Me.Port, Me.IPAddressHeader, Me.IPAddress})
        Me.GroupHeader.Name = "GroupHeader"
        '
        'ACUHeader
        '
        Me.ACUHeader.CanGrow = True
        Me.ACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(4.3999996185302734R))
        Me.ACUHeader.Name = "ACUHeader"
        Me.ACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.ACUHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.ACUHeader.Style.Color = System.Drawing.Color.Black
        Me.ACUHeader.Style.Font.Bold = True
        Me.ACUHeader.Style.LineColor = System.Drawing.Color.Black
        Me.ACUHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ACUHeader.StyleName = ""
        Me.ACUHeader.Value = "= My.Localize(""ACU"")"
        '
        'TypeHeader
        '
        Me.TypeHeader.CanGrow = True
        Me.TypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(4.3999996185302734R))
        Me.TypeHeader.Name = "TypeHeader"
        Me.TypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.TypeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.TypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.TypeHeader.Style.Color = System.Drawing.Color.Black
        Me.TypeHeader.Style.Font.Bold = True
        Me.TypeHeader.Style.LineColor = System.Drawing.Color.Black
        Me.TypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TypeHeader.StyleName = ""
        Me.TypeHeader.Value = "= My.Localize(""Type"")"
        '
        'SiteHeader
        '
        Me.SiteHeader.CanGrow = True
        Me.SiteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.5R), Telerik.Reporting.Drawing.Unit.Cm(4.3999996185302734R))
        Me.SiteHeader.Name = "SiteHeader"
        Me.SiteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SiteHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.SiteHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.SiteHeader.Style.Color = System.Drawing.Color.Black
        Me.SiteHeader.Style.Font.Bold = True
        Me.SiteHeader.Style.LineColor = System.Drawing.Color.Black
        Me.SiteHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SiteHeader.StyleName = ""
        Me.SiteHeader.Value = "= My.Localize(""Site"")"
        '
        'SerialHeader
        '
        Me.SerialHeader.CanGrow = True
        Me.SerialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(4.3999996185302734R))
        Me.SerialHeader.Name = "SerialHeader"
        Me.SerialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SerialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.SerialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.SerialHeader.Style.Color = System.Drawing.Color.Black
        Me.SerialHeader.Style.Font.Bold = True
        Me.SerialHeader.Style.LineColor = System.Drawing.Color.Black
        Me.SerialHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SerialHeader.StyleName = ""
        Me.SerialHeader.Value = "= My.Localize(""SerialNo"")"
        '
        'CommunicationBusDescription
        '
        Me.CommunicationBusDescription.Action = Nothing
        Me.CommunicationBusDescription.CanGrow = True
        Me.CommunicationBusDescription.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.CommunicationBusDescription.Name = "CommunicationBusDescription"
        Me.CommunicationBusDescription.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CommunicationBusDescription.Style.Color = System.Drawing.Color.Navy
        Me.CommunicationBusDescription.Style.Font.Bold = True
        Me.CommunicationBusDescription.Style.Font.Name = "Arial"
        Me.CommunicationBusDescription.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.CommunicationBusDescription.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CommunicationBusDescription.Value = ""
        '
        'CommunicationTypeHeader
        '
        Me.CommunicationTypeHeader.Action = Nothing
        Me.CommunicationTypeHeader.CanGrow = True
        Me.CommunicationTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3999999761581421R))
        Me.CommunicationTypeHeader.Name = "CommunicationTypeHeader"
        Me.CommunicationTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.999375343322754R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CommunicationTypeHeader.Style.Color = System.Drawing.Color.Black
        Me.CommunicationTypeHeader.Style.Font.Bold = True
        Me.CommunicationTypeHeader.Style.Font.Name = "Arial"
        Me.CommunicationTypeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CommunicationTypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CommunicationTypeHeader.Value = "=My.Localize(""Communication"") + "": """
        '
        'CommunicationType
        '
        Me.CommunicationType.CanGrow = True
        Me.CommunicationType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(1.4000000953674316R))
        Me.CommunicationType.Name = "CommunicationType"
        Me.CommunicationType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.998446464538574R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.CommunicationType.StyleName = "Data"
        Me.CommunicationType.Value = "= My.PanelCommunicationType(Fields.CommsType)"
        '
        'Server
        '
        Me.Server.CanGrow = True
        Me.Server.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(2.000000238418579R))
        Me.Server.Name = "Server"
        Me.Server.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.998446464538574R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Server.StyleName = "Data"
        Me.Server.Value = "= Fields.ServerName"
        '
        'ServerHeader
        '
        Me.ServerHeader.Action = Nothing
        Me.ServerHeader.CanGrow = True
        Me.ServerHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.0R))
        Me.ServerHeader.Name = "ServerHeader"
        Me.ServerHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.999800205230713R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ServerHeader.Style.Color = System.Drawing.Color.Black
        Me.ServerHeader.Style.Font.Bold = True
        Me.ServerHeader.Style.Font.Name = "Arial"
        Me.ServerHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ServerHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ServerHeader.Value = "= My.Localize(""Server"") + "": """
        '
        'PortHeader
        '
        Me.PortHeader.Action = Nothing
        Me.PortHeader.CanGrow = True
        Me.PortHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.PortHeader.Name = "PortHeader"
        Me.PortHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.999175548553467R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PortHeader.Style.Color = System.Drawing.Color.Black
        Me.PortHeader.Style.Font.Bold = True
        Me.PortHeader.Style.Font.Name = "Arial"
        Me.PortHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PortHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PortHeader.Value = "= My.Localize(""Port"") + "": """
        '
        'Port
        '
        Me.Port.CanGrow = True
        Me.Port.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.Port.Name = "Port"
        Me.Port.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.998446464538574R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.Port.StyleName = "Data"
        Me.Port.Value = "= Fields.CommsPort"
        '
        'IPAddressHeader
        '
        Me.IPAddressHeader.Action = Nothing
        Me.IPAddressHeader.CanGrow = True
        Me.IPAddressHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R))
        Me.IPAddressHeader.Name = "IPAddressHeader"
        Me.IPAddressHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.999175548553467R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IPAddressHeader.Style.Color = System.Drawing.Color.Black
        Me.IPAddressHeader.Style.Font.Bold = True
        Me.IPAddressHeader.Style.Font.Name = "Arial"
        Me.IPAddressHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.IPAddressHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.IPAddressHeader.Value = "= My.Localize(""IPAddress"") + "": """
        '
        'IPAddress
        '
        Me.IPAddress.CanGrow = True
        Me.IPAddress.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R))
        Me.IPAddress.Name = "IPAddress"
        Me.IPAddress.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.998446464538574R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.IPAddress.StyleName = "Data"
        Me.IPAddress.Value = "= Fields.CommsIPAddress"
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
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.499996185302734R), Telerik.Reporting.Drawing.Unit.Cm(0.89999997615814209R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.Value = "= My.Localize(""HealthProblemCommsService"")"
        '
        'PersonDetailSection
        '
        Me.PersonDetailSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.50019961595535278R)
        Me.PersonDetailSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Serial, Me.SiteName, Me.Type, Me.ACU})
        Me.PersonDetailSection.Name = "PersonDetailSection"
        '
        'Serial
        '
        Me.Serial.CanGrow = True
        Me.Serial.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Serial.Name = "Serial"
        Me.Serial.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.2999999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.Serial.StyleName = "Data"
        Me.Serial.Value = "=Fields.SerialNumber"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.499999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.SiteName.StyleName = "Data"
        Me.SiteName.Value = "=Fields.SiteName"
        '
        'Type
        '
        Me.Type.CanGrow = True
        Me.Type.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.5R), Telerik.Reporting.Drawing.Unit.Cm(0.00019943872757721692R))
        Me.Type.Name = "Type"
        Me.Type.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.3000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.50000005960464478R))
        Me.Type.StyleName = "Data"
        Me.Type.Value = "= My.PanelType(Fields.Type)"
        '
        'ACU
        '
        Me.ACU.CanGrow = True
        Me.ACU.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.00019943872757721692R))
        Me.ACU.Name = "ACU"
        Me.ACU.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.3000001907348633R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ACU.StyleName = "Data"
        Me.ACU.Value = "= Fields.PanelName"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.AuroraVersion, Me.PageNumber})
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
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'Group1
        '
        reportGroup.GroupFooter = Me.GroupFooter
        reportGroup.GroupHeader = Me.GroupHeader
        reportGroup.Name = "Group1"
        '
        'CommunicationBus
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {reportGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.PersonDetailSection, Me.PageFooter})
        Me.Name = "CommunicationBusReport"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    ''' <summary>
    ''' Builds the layout only; the value expressions are evaluated when the report renders.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
