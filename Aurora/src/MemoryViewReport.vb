''' <summary>
''' An ACU memory bank, one row per memory location (MemoryView: MemLoc and the sixteen bytes Zero to
''' Fifteen); the title shows the ACUName and BankNumber parameters that the caller adds.
''' </summary>
Public Class MemoryViewReport
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents MemLocHeader As Telerik.Reporting.TextBox
    Friend WithEvents MemLoc As Telerik.Reporting.TextBox
    Friend WithEvents ZeroByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents ZeroByte As Telerik.Reporting.TextBox
    Friend WithEvents OneByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents OneByte As Telerik.Reporting.TextBox
    Friend WithEvents TwoByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents TwoByte As Telerik.Reporting.TextBox
    Friend WithEvents ThreeByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents ThreeByte As Telerik.Reporting.TextBox
    Friend WithEvents FourByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents FourByte As Telerik.Reporting.TextBox
    Friend WithEvents FiveByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents FiveByte As Telerik.Reporting.TextBox
    Friend WithEvents SixByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents SixByte As Telerik.Reporting.TextBox
    Friend WithEvents SevenByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents SevenByte As Telerik.Reporting.TextBox
    Friend WithEvents EightByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents EightByte As Telerik.Reporting.TextBox
    Friend WithEvents NineByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents NineByte As Telerik.Reporting.TextBox
    Friend WithEvents TenByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents TenByte As Telerik.Reporting.TextBox
    Friend WithEvents ElevenByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents ElevenByte As Telerik.Reporting.TextBox
    Friend WithEvents TwelveByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents TwelveByte As Telerik.Reporting.TextBox
    Friend WithEvents ThirteenByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents ThirteenByte As Telerik.Reporting.TextBox
    Friend WithEvents FourteenByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents FourteenByte As Telerik.Reporting.TextBox
    Friend WithEvents FifteenByteHeader As Telerik.Reporting.TextBox
    Friend WithEvents FifteenByte As Telerik.Reporting.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine = New Telerik.Reporting.Shape()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.MemLocHeader = New Telerik.Reporting.TextBox()
        Me.MemLoc = New Telerik.Reporting.TextBox()
        Me.ZeroByteHeader = New Telerik.Reporting.TextBox()
        Me.ZeroByte = New Telerik.Reporting.TextBox()
        Me.OneByteHeader = New Telerik.Reporting.TextBox()
        Me.OneByte = New Telerik.Reporting.TextBox()
        Me.TwoByteHeader = New Telerik.Reporting.TextBox()
        Me.TwoByte = New Telerik.Reporting.TextBox()
        Me.ThreeByteHeader = New Telerik.Reporting.TextBox()
        Me.ThreeByte = New Telerik.Reporting.TextBox()
        Me.FourByteHeader = New Telerik.Reporting.TextBox()
        Me.FourByte = New Telerik.Reporting.TextBox()
        Me.FiveByteHeader = New Telerik.Reporting.TextBox()
        Me.FiveByte = New Telerik.Reporting.TextBox()
        Me.SixByteHeader = New Telerik.Reporting.TextBox()
        Me.SixByte = New Telerik.Reporting.TextBox()
        Me.SevenByteHeader = New Telerik.Reporting.TextBox()
        Me.SevenByte = New Telerik.Reporting.TextBox()
        Me.EightByteHeader = New Telerik.Reporting.TextBox()
        Me.EightByte = New Telerik.Reporting.TextBox()
        Me.NineByteHeader = New Telerik.Reporting.TextBox()
        Me.NineByte = New Telerik.Reporting.TextBox()
        Me.TenByteHeader = New Telerik.Reporting.TextBox()
        Me.TenByte = New Telerik.Reporting.TextBox()
        Me.ElevenByteHeader = New Telerik.Reporting.TextBox()
        Me.ElevenByte = New Telerik.Reporting.TextBox()
        Me.TwelveByteHeader = New Telerik.Reporting.TextBox()
        Me.TwelveByte = New Telerik.Reporting.TextBox()
        Me.ThirteenByteHeader = New Telerik.Reporting.TextBox()
        Me.ThirteenByte = New Telerik.Reporting.TextBox()
        Me.FourteenByteHeader = New Telerik.Reporting.TextBox()
        Me.FourteenByte = New Telerik.Reporting.TextBox()
        Me.FifteenByteHeader = New Telerik.Reporting.TextBox()
        Me.FifteenByte = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.MemLocHeader, Me.ZeroByteHeader, Me.OneByteHeader, Me.TwoByteHeader, Me.ThreeByteHeader, Me.FourByteHeader, Me.FiveByteHeader, Me.SixByteHeader, Me.SevenByteHeader, Me.EightByteHeader, Me.NineByteHeader, Me.TenByteHeader, Me.ElevenByteHeader, Me.TwelveByteHeader, Me.ThirteenByteHeader, Me.FourteenByteHeader, Me.FifteenByteHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""MemoryView"") + ' ' + Parameters.ACUName.Value + ' ' + My.Localize(""Bank"") + ' ' + Parameters.BankNumber.Value"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'MemLocHeader
        '
        Me.MemLocHeader.CanGrow = True
        Me.MemLocHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.MemLocHeader.Name = "MemLocHeader"
        Me.MemLocHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.6R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.MemLocHeader.StyleName = "Caption"
        Me.MemLocHeader.Value = "= My.Localize(""MemoryLocation"")"
        '
        'MemLoc
        '
        Me.MemLoc.CanGrow = True
        Me.MemLoc.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.MemLoc.Name = "MemLoc"
        Me.MemLoc.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.6R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.MemLoc.StyleName = "Data"
        Me.MemLoc.Value = "=Fields.MemLoc"
        '
        'ZeroByteHeader
        '
        Me.ZeroByteHeader.CanGrow = True
        Me.ZeroByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.6R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.ZeroByteHeader.Name = "ZeroByteHeader"
        Me.ZeroByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ZeroByteHeader.StyleName = "Caption"
        Me.ZeroByteHeader.Value = "0"
        '
        'ZeroByte
        '
        Me.ZeroByte.CanGrow = True
        Me.ZeroByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.6R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ZeroByte.Name = "ZeroByte"
        Me.ZeroByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ZeroByte.StyleName = "Data"
        Me.ZeroByte.Value = "=Fields.Zero"
        '
        'OneByteHeader
        '
        Me.OneByteHeader.CanGrow = True
        Me.OneByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.625R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.OneByteHeader.Name = "OneByteHeader"
        Me.OneByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.OneByteHeader.StyleName = "Caption"
        Me.OneByteHeader.Value = "1"
        '
        'OneByte
        '
        Me.OneByte.CanGrow = True
        Me.OneByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.625R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.OneByte.Name = "OneByte"
        Me.OneByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.OneByte.StyleName = "Data"
        Me.OneByte.Value = "=Fields.One"
        '
        'TwoByteHeader
        '
        Me.TwoByteHeader.CanGrow = True
        Me.TwoByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.65R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.TwoByteHeader.Name = "TwoByteHeader"
        Me.TwoByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TwoByteHeader.StyleName = "Caption"
        Me.TwoByteHeader.Value = "2"
        '
        'TwoByte
        '
        Me.TwoByte.CanGrow = True
        Me.TwoByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.65R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TwoByte.Name = "TwoByte"
        Me.TwoByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TwoByte.StyleName = "Data"
        Me.TwoByte.Value = "=Fields.Two"
        '
        'ThreeByteHeader
        '
        Me.ThreeByteHeader.CanGrow = True
        Me.ThreeByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.675000000000001R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.ThreeByteHeader.Name = "ThreeByteHeader"
        Me.ThreeByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ThreeByteHeader.StyleName = "Caption"
        Me.ThreeByteHeader.Value = "3"
        '
        'ThreeByte
        '
        Me.ThreeByte.CanGrow = True
        Me.ThreeByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.675000000000001R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ThreeByte.Name = "ThreeByte"
        Me.ThreeByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ThreeByte.StyleName = "Data"
        Me.ThreeByte.Value = "=Fields.Three"
        '
        'FourByteHeader
        '
        Me.FourByteHeader.CanGrow = True
        Me.FourByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.700000000000001R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.FourByteHeader.Name = "FourByteHeader"
        Me.FourByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FourByteHeader.StyleName = "Caption"
        Me.FourByteHeader.Value = "4"
        '
        'FourByte
        '
        Me.FourByte.CanGrow = True
        Me.FourByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.700000000000001R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FourByte.Name = "FourByte"
        Me.FourByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FourByte.StyleName = "Data"
        Me.FourByte.Value = "=Fields.Four"
        '
        'FiveByteHeader
        '
        Me.FiveByteHeader.CanGrow = True
        Me.FiveByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.725000000000001R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.FiveByteHeader.Name = "FiveByteHeader"
        Me.FiveByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FiveByteHeader.StyleName = "Caption"
        Me.FiveByteHeader.Value = "5"
        '
        'FiveByte
        '
        Me.FiveByte.CanGrow = True
        Me.FiveByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.725000000000001R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FiveByte.Name = "FiveByte"
        Me.FiveByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FiveByte.StyleName = "Data"
        Me.FiveByte.Value = "=Fields.Five"
        '
        'SixByteHeader
        '
        Me.SixByteHeader.CanGrow = True
        Me.SixByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.750000000000002R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.SixByteHeader.Name = "SixByteHeader"
        Me.SixByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SixByteHeader.StyleName = "Caption"
        Me.SixByteHeader.Value = "6"
        '
        'SixByte
        '
        Me.SixByte.CanGrow = True
        Me.SixByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.750000000000002R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SixByte.Name = "SixByte"
        Me.SixByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SixByte.StyleName = "Data"
        Me.SixByte.Value = "=Fields.Six"
        '
        'SevenByteHeader
        '
        Me.SevenByteHeader.CanGrow = True
        Me.SevenByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.775000000000002R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.SevenByteHeader.Name = "SevenByteHeader"
        Me.SevenByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SevenByteHeader.StyleName = "Caption"
        Me.SevenByteHeader.Value = "7"
        '
        'SevenByte
        '
        Me.SevenByte.CanGrow = True
        Me.SevenByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.775000000000002R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SevenByte.Name = "SevenByte"
        Me.SevenByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SevenByte.StyleName = "Data"
        Me.SevenByte.Value = "=Fields.Seven"
        '
        'EightByteHeader
        '
        Me.EightByteHeader.CanGrow = True
        Me.EightByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.800000000000002R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.EightByteHeader.Name = "EightByteHeader"
        Me.EightByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.EightByteHeader.StyleName = "Caption"
        Me.EightByteHeader.Value = "8"
        '
        'EightByte
        '
        Me.EightByte.CanGrow = True
        Me.EightByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.800000000000002R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.EightByte.Name = "EightByte"
        Me.EightByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.EightByte.StyleName = "Data"
        Me.EightByte.Value = "=Fields.Eight"
        '
        'NineByteHeader
        '
        Me.NineByteHeader.CanGrow = True
        Me.NineByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.825000000000003R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.NineByteHeader.Name = "NineByteHeader"
        Me.NineByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.NineByteHeader.StyleName = "Caption"
        Me.NineByteHeader.Value = "9"
        '
        'NineByte
        '
        Me.NineByte.CanGrow = True
        Me.NineByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.825000000000003R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.NineByte.Name = "NineByte"
        Me.NineByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.NineByte.StyleName = "Data"
        Me.NineByte.Value = "=Fields.Nine"
        '
        'TenByteHeader
        '
        Me.TenByteHeader.CanGrow = True
        Me.TenByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.850000000000003R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.TenByteHeader.Name = "TenByteHeader"
        Me.TenByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TenByteHeader.StyleName = "Caption"
        Me.TenByteHeader.Value = "A"
        '
        'TenByte
        '
        Me.TenByte.CanGrow = True
        Me.TenByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.850000000000003R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TenByte.Name = "TenByte"
        Me.TenByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TenByte.StyleName = "Data"
        Me.TenByte.Value = "=Fields.Ten"
        '
        'ElevenByteHeader
        '
        Me.ElevenByteHeader.CanGrow = True
        Me.ElevenByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.875000000000004R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.ElevenByteHeader.Name = "ElevenByteHeader"
        Me.ElevenByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ElevenByteHeader.StyleName = "Caption"
        Me.ElevenByteHeader.Value = "B"
        '
        'ElevenByte
        '
        Me.ElevenByte.CanGrow = True
        Me.ElevenByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.875000000000004R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ElevenByte.Name = "ElevenByte"
        Me.ElevenByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ElevenByte.StyleName = "Data"
        Me.ElevenByte.Value = "=Fields.Eleven"
        '
        'TwelveByteHeader
        '
        Me.TwelveByteHeader.CanGrow = True
        Me.TwelveByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.900000000000004R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.TwelveByteHeader.Name = "TwelveByteHeader"
        Me.TwelveByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TwelveByteHeader.StyleName = "Caption"
        Me.TwelveByteHeader.Value = "C"
        '
        'TwelveByte
        '
        Me.TwelveByte.CanGrow = True
        Me.TwelveByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.900000000000004R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TwelveByte.Name = "TwelveByte"
        Me.TwelveByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TwelveByte.StyleName = "Data"
        Me.TwelveByte.Value = "=Fields.Twelve"
        '
        'ThirteenByteHeader
        '
        Me.ThirteenByteHeader.CanGrow = True
        Me.ThirteenByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.925000000000004R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.ThirteenByteHeader.Name = "ThirteenByteHeader"
        Me.ThirteenByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ThirteenByteHeader.StyleName = "Caption"
        Me.ThirteenByteHeader.Value = "D"
        '
        'ThirteenByte
        '
        Me.ThirteenByte.CanGrow = True
        Me.ThirteenByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.925000000000004R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ThirteenByte.Name = "ThirteenByte"
        Me.ThirteenByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ThirteenByte.StyleName = "Data"
        Me.ThirteenByte.Value = "=Fields.Thirteen"
        '
        'FourteenByteHeader
        '
        Me.FourteenByteHeader.CanGrow = True
        Me.FourteenByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.950000000000003R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.FourteenByteHeader.Name = "FourteenByteHeader"
        Me.FourteenByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FourteenByteHeader.StyleName = "Caption"
        Me.FourteenByteHeader.Value = "E"
        '
        'FourteenByte
        '
        Me.FourteenByte.CanGrow = True
        Me.FourteenByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.950000000000003R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FourteenByte.Name = "FourteenByte"
        Me.FourteenByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FourteenByte.StyleName = "Data"
        Me.FourteenByte.Value = "=Fields.Fourteen"
        '
        'FifteenByteHeader
        '
        Me.FifteenByteHeader.CanGrow = True
        Me.FifteenByteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.975R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.FifteenByteHeader.Name = "FifteenByteHeader"
        Me.FifteenByteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FifteenByteHeader.StyleName = "Caption"
        Me.FifteenByteHeader.Value = "F"
        '
        'FifteenByte
        '
        Me.FifteenByte.CanGrow = True
        Me.FifteenByte.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(17.975R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FifteenByte.Name = "FifteenByte"
        Me.FifteenByte.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.025R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FifteenByte.StyleName = "Data"
        Me.FifteenByte.Value = "=Fields.Fifteen"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.MemLoc, Me.ZeroByte, Me.OneByte, Me.TwoByte, Me.ThreeByte, Me.FourByte, Me.FiveByte, Me.SixByte, Me.SevenByte, Me.EightByte, Me.NineByte, Me.TenByte, Me.ElevenByte, Me.TwelveByte, Me.ThirteenByte, Me.FourteenByte, Me.FifteenByte})
        Me.Detail.Name = "Detail"
        '
        'MemoryViewReport
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "MemoryViewReport"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        styleRule3.Style.Color = System.Drawing.Color.Navy
        styleRule3.Style.Font.Bold = True
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
