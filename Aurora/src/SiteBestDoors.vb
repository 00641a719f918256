''' <summary>
''' Lays out a printable door-settings report. The header section prints a localized title over a
''' double rule once, and the detail section repeats for each data row. Each row shows the door name
''' and group as a heading, then caption/value pairs: captions come from My.Localize keys, and coded
''' values pass through the My.Best helper functions. Guest-card settings sit in a panel that a
''' formatting rule hides for rows without guest operations. The page is Letter with zero margins,
''' and items span the 19 cm report width.
''' </summary>
Public Class SiteBestDoors
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' No data source is set here, so the caller must supply rows with every field the expressions
    ''' use.
    ''' </summary>
    Public Sub New()

        ' This call is required by the telerik Reporting Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim FormattingRule5 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.BestDoorName = New Telerik.Reporting.TextBox()
        Me.DeniedAttemptsLimit = New Telerik.Reporting.TextBox()
        Me.LockModel = New Telerik.Reporting.TextBox()
        Me.LockModelHeader = New Telerik.Reporting.TextBox()
        Me.DeniedAttemptsLimitHeader = New Telerik.Reporting.TextBox()
        Me.ExtendedEntryUnlockTime = New Telerik.Reporting.TextBox()
        Me.DefaultDoorMode = New Telerik.Reporting.TextBox()
        Me.ExtendedEntryUnlockTimeHeader = New Telerik.Reporting.TextBox()
        Me.UnlockTimeHeader = New Telerik.Reporting.TextBox()
        Me.UnlockTime = New Telerik.Reporting.TextBox()
        Me.DefaultDoorModeHeader = New Telerik.Reporting.TextBox()
        Me.BestDoorGroupName = New Telerik.Reporting.TextBox()
        Me.HeaderLine = New Telerik.Reporting.Shape()
        Me.DeniedAttemptsTimeoutHeader = New Telerik.Reporting.TextBox()
        Me.DeniedAttemptsTimeout = New Telerik.Reporting.TextBox()
        Me.ChassisVolumeHeader = New Telerik.Reporting.TextBox()
        Me.ChassisTypeHeader = New Telerik.Reporting.TextBox()
        Me.HardwareNotesHeader = New Telerik.Reporting.TextBox()
        Me.ChassisVolume = New Telerik.Reporting.TextBox()
        Me.ChassisType = New Telerik.Reporting.TextBox()
        Me.HardwareNotes = New Telerik.Reporting.TextBox()
        Me.EnableDualCustody = New Telerik.Reporting.CheckBox()
        Me.GuestOperationsPanel = New Telerik.Reporting.Panel()
        Me.HasGuestOperations = New Telerik.Reporting.CheckBox()
        Me.LookAheadRange = New Telerik.Reporting.TextBox()
        Me.GuestCardRange = New Telerik.Reporting.TextBox()
        Me.LookAheadOffset = New Telerik.Reporting.TextBox()
        Me.LookAheadRangeHeader = New Telerik.Reporting.TextBox()
        Me.GuestCardRangeHeader = New Telerik.Reporting.TextBox()
        Me.LookAheadOffsetHeader = New Telerik.Reporting.TextBox()
        Me.GuestCardNumberStartHeader = New Telerik.Reporting.TextBox()
        Me.GuestCardNumberStart = New Telerik.Reporting.TextBox()
        Me.EnableUseLimit = New Telerik.Reporting.CheckBox()
        Me.EnableLookAhead = New Telerik.Reporting.CheckBox()
        Me.EnableActivationDate = New Telerik.Reporting.CheckBox()
        Me.EnableDeactivationDate = New Telerik.Reporting.CheckBox()
        Me.IsCommonDoor = New Telerik.Reporting.CheckBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(12.600000381469727R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BestDoorName, Me.DeniedAttemptsLimit, Me.LockModel, Me.LockModelHeader, Me.DeniedAttemptsLimitHeader, Me.ExtendedEntryUnlockTime, Me.DefaultDoorMode, Me.ExtendedEntryUnlockTimeHeader, Me.UnlockTimeHeader, Me.UnlockTime, Me.DefaultDoorModeHeader, Me.BestDoorGroupName, Me.HeaderLine, Me.DeniedAttemptsTimeoutHeader, Me.DeniedAttemptsTimeout, Me.ChassisVolumeHeader, Me.ChassisTypeHeader, Me.HardwareNotesHeader, Me.ChassisVolume, Me.ChassisType, Me.HardwareNotes, Me.EnableDualCustody, Me.GuestOperationsPanel})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'BestDoorName
        '
        Me.BestDoorName.CanGrow = True
        Me.BestDoorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R))
        Me.BestDoorName.Name = "BestDoorName"
        Me.BestDoorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.BestDoorName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.BestDoorName.StyleName = "Caption"
        Me.BestDoorName.Value = "=Fields.Name"
        '
        'DeniedAttemptsLimit
        '
        Me.DeniedAttemptsLimit.CanGrow = True
        Me.DeniedAttemptsLimit.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R))
        Me.DeniedAttemptsLimit.Name = "DeniedAttemptsLimit"
        Me.DeniedAttemptsLimit.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DeniedAttemptsLimit.StyleName = "Data"
        Me.DeniedAttemptsLimit.Value = "=Fields.DeniedAttemptsLimit"
        '
        'LockModel
        '
        Me.LockModel.CanGrow = True
        Me.LockModel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.LockModel.Name = "LockModel"
        Me.LockModel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LockModel.StyleName = "Data"
        Me.LockModel.Value = "= My.BestLockModel(Fields.LockModel)"
        '
        'LockModelHeader
        '
        Me.LockModelHeader.CanGrow = True
        Me.LockModelHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.LockModelHeader.Name = "LockModelHeader"
        Me.LockModelHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LockModelHeader.StyleName = "Caption"
        Me.LockModelHeader.Value = "= My.Localize(""LockModel"")"
        '
        'DeniedAttemptsLimitHeader
        '
        Me.DeniedAttemptsLimitHeader.CanGrow = True
        Me.DeniedAttemptsLimitHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(3.200000047683716R))
        Me.DeniedAttemptsLimitHeader.Name = "DeniedAttemptsLimitHeader"
        Me.DeniedAttemptsLimitHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DeniedAttemptsLimitHeader.StyleName = "Caption"
        Me.DeniedAttemptsLimitHeader.Value = "= My.Localize(""DeniedAttemptsLimit"")"
        '
        'ExtendedEntryUnlockTime
        '
        Me.ExtendedEntryUnlockTime.CanGrow = True
        Me.ExtendedEntryUnlockTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.ExtendedEntryUnlockTime.Name = "ExtendedEntryUnlockTime"
        Me.ExtendedEntryUnlockTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedEntryUnlockTime.StyleName = "Data"
        Me.ExtendedEntryUnlockTime.Value = "=Fields.ExtUnlockTime"
        '
        'DefaultDoorMode
        '
        Me.DefaultDoorMode.CanGrow = True
        Me.DefaultDoorMode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(4.400000095367432R))
        Me.DefaultDoorMode.Name = "DefaultDoorMode"
        Me.DefaultDoorMode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DefaultDoorMode.StyleName = "Data"
        Me.DefaultDoorMode.Value = "= My.BestDefaultDoorMode(Fields.OnlineMode)"
        '
        'ExtendedEntryUnlockTimeHeader
        '
        Me.ExtendedEntryUnlockTimeHeader.CanGrow = True
        Me.ExtendedEntryUnlockTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(2.5999999046325684R))
        Me.ExtendedEntryUnlockTimeHeader.Name = "ExtendedEntryUnlockTimeHeader"
        Me.ExtendedEntryUnlockTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedEntryUnlockTimeHeader.StyleName = "Caption"
        Me.ExtendedEntryUnlockTimeHeader.Value = "= My.Localize(""AccessibilityRelayUnlockTime"")"
        '
        'UnlockTimeHeader
        '
        Me.UnlockTimeHeader.CanGrow = True
        Me.UnlockTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(1.9999996423721313R))
        Me.UnlockTimeHeader.Name = "UnlockTimeHeader"
        Me.UnlockTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.UnlockTimeHeader.StyleName = "Caption"
        Me.UnlockTimeHeader.Value = "= My.Localize(""UnlockTime"")"
        '
        'UnlockTime
        '
        Me.UnlockTime.CanGrow = True
        Me.UnlockTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.50333309173584R), Telerik.Reporting.Drawing.Unit.Cm(2.0R))
        Me.UnlockTime.Name = "UnlockTime"
        Me.UnlockTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.UnlockTime.StyleName = "Data"
        Me.UnlockTime.Value = "=Fields.UnlockTime"
        '
        'DefaultDoorModeHeader
        '
        Me.DefaultDoorModeHeader.CanGrow = True
        Me.DefaultDoorModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(4.399999618530273R))
        Me.DefaultDoorModeHeader.Name = "DefaultDoorModeHeader"
        Me.DefaultDoorModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DefaultDoorModeHeader.StyleName = "Caption"
        Me.DefaultDoorModeHeader.Value = "= My.Localize(""DefaultDoorMode"")"
        '
        'BestDoorGroupName
        '
        Me.BestDoorGroupName.CanGrow = True
        Me.BestDoorGroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.4998001158237457R))
        Me.BestDoorGroupName.Name = "BestDoorGroupName"
        Me.BestDoorGroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.BestDoorGroupName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.BestDoorGroupName.StyleName = "Caption"
        Me.BestDoorGroupName.Value = "=Fields.BestDoorGroupName"
        '
        'HeaderLine
        '
        Me.HeaderLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.100000023841858R))
        Me.HeaderLine.Name = "HeaderLine"
        Me.HeaderLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.HeaderLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.HeaderLine.Style.Color = System.Drawing.SystemColors.Highlight
        Me.HeaderLine.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'DeniedAttemptsTimeoutHeader
        '
        Me.DeniedAttemptsTimeoutHeader.CanGrow = True
        Me.DeniedAttemptsTimeoutHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.49999985098838806R), Telerik.Reporting.Drawing.Unit.Cm(3.799999952316284R))
        Me.DeniedAttemptsTimeoutHeader.Name = "DeniedAttemptsTimeoutHeader"
        Me.DeniedAttemptsTimeoutHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DeniedAttemptsTimeoutHeader.StyleName = "Caption"
        Me.DeniedAttemptsTimeoutHeader.Value = "= My.Localize(""DeniedAttemptsTimeout"")"
        '
        'DeniedAttemptsTimeout
        '
        Me.DeniedAttemptsTimeout.CanGrow = True
        Me.DeniedAttemptsTimeout.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.50333309173584R), Telerik.Reporting.Drawing.Unit.Cm(3.799999952316284R))
        Me.DeniedAttemptsTimeout.Name = "DeniedAttemptsTimeout"
        Me.DeniedAttemptsTimeout.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DeniedAttemptsTimeout.StyleName = "Data"
        Me.DeniedAttemptsTimeout.Value = "=Fields.DeniedAttemptsTimeout"
        '
        'ChassisVolumeHeader
        '
        Me.ChassisVolumeHeader.CanGrow = True
        Me.ChassisVolumeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R), Telerik.Reporting.Drawing.Unit.Cm(5.600000381469727R))
        Me.ChassisVolumeHeader.Name = "ChassisVolumeHeader"
        Me.ChassisVolumeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ChassisVolumeHeader.StyleName = "Caption"
        Me.ChassisVolumeHeader.Value = "= My.Localize(""ChassisVolume"")"
        '
        'ChassisTypeHeader
        '
        Me.ChassisTypeHeader.CanGrow = True
        Me.ChassisTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(5.000000476837158R))
        Me.ChassisTypeHeader.Name = "ChassisTypeHeader"
        Me.ChassisTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ChassisTypeHeader.StyleName = "Caption"
        Me.ChassisTypeHeader.Value = "= My.Localize(""ChassisType"")"
        '
        'HardwareNotesHeader
        '
        Me.HardwareNotesHeader.CanGrow = True
        Me.HardwareNotesHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R), Telerik.Reporting.Drawing.Unit.Cm(6.200000286102295R))
        Me.HardwareNotesHeader.Name = "HardwareNotesHeader"
        Me.HardwareNotesHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.HardwareNotesHeader.StyleName = "Caption"
        Me.HardwareNotesHeader.Value = "= My.Localize(""HardwareNotes"")"
        '
        'ChassisVolume
        '
        Me.ChassisVolume.CanGrow = True
        Me.ChassisVolume.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(5.599999904632568R))
        Me.ChassisVolume.Name = "ChassisVolume"
        Me.ChassisVolume.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ChassisVolume.StyleName = "Data"
        Me.ChassisVolume.Value = "=Fields.ChassisVolume"
        '
        'ChassisType
        '
        Me.ChassisType.CanGrow = True
        Me.ChassisType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(5.0R))
        Me.ChassisType.Name = "ChassisType"
        Me.ChassisType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ChassisType.StyleName = "Data"
        Me.ChassisType.Value = "= My.BestChassisType(Fields.ChassisType)"
        '
        'HardwareNotes
        '
        Me.HardwareNotes.CanGrow = True
        Me.HardwareNotes.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.5R), Telerik.Reporting.Drawing.Unit.Cm(6.199999809265137R))
        Me.HardwareNotes.Name = "HardwareNotes"
        Me.HardwareNotes.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.HardwareNotes.StyleName = "Data"
        Me.HardwareNotes.Value = "=Fields.Location"
        '
        'EnableDualCustody
        '
        Me.EnableDualCustody.Bindings.Add(New Telerik.Reporting.Binding("Visible", "= My.ADLicense()"))
        Me.EnableDualCustody.CanShrink = True
        Me.EnableDualCustody.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5000001788139343R), Telerik.Reporting.Drawing.Unit.Cm(6.800000190734863R))
        Me.EnableDualCustody.Name = "EnableDualCustody"
        Me.EnableDualCustody.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.89999771118164R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EnableDualCustody.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EnableDualCustody.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.EnableDualCustody.Style.Visible = True
        Me.EnableDualCustody.StyleName = "Caption"
        Me.EnableDualCustody.Text = "= My.Localize(""EnableDualCustody"")"
        Me.EnableDualCustody.Value = "= Fields.EnableDualCustody"
        '
        'GuestOperationsPanel
        '
        FormattingRule5.Filters.Add(New Telerik.Reporting.Filter("=Fields.EnableGuestOperation", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule5.Style.Visible = False
        Me.GuestOperationsPanel.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule5})
        Me.GuestOperationsPanel.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.HasGuestOperations, Me.LookAheadRange, Me.GuestCardRange, Me.LookAheadOffset, Me.LookAheadRangeHeader, Me.GuestCardRangeHeader, Me.LookAheadOffsetHeader, Me.GuestCardNumberStartHeader, Me.GuestCardNumberStart, Me.EnableUseLimit, Me.EnableLookAhead, Me.EnableActivationDate, Me.EnableDeactivationDate, Me.IsCommonDoor})
        Me.GuestOperationsPanel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.19999989867210388R), Telerik.Reporting.Drawing.Unit.Cm(7.400200366973877R))
        Me.GuestOperationsPanel.Name = "GuestOperationsPanel"
        Me.GuestOperationsPanel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.5R), Telerik.Reporting.Drawing.Unit.Cm(4.800000190734863R))
        Me.GuestOperationsPanel.Style.Visible = True
        '
        'HasGuestOperations
        '
        Me.HasGuestOperations.CanShrink = False
        Me.HasGuestOperations.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000025033950806R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.HasGuestOperations.Name = "HasGuestOperations"
        Me.HasGuestOperations.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.999999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.HasGuestOperations.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.HasGuestOperations.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.HasGuestOperations.Style.Visible = True
        Me.HasGuestOperations.StyleName = "Caption"
        Me.HasGuestOperations.Text = "= My.Localize(""GuestOperations"")"
        Me.HasGuestOperations.Value = "= Fields.EnableGuestOperation"
        '
        'LookAheadRange
        '
        Me.LookAheadRange.CanGrow = True
        Me.LookAheadRange.CanShrink = False
        Me.LookAheadRange.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.299999713897705R), Telerik.Reporting.Drawing.Unit.Cm(2.3999996185302734R))
        Me.LookAheadRange.Name = "LookAheadRange"
        Me.LookAheadRange.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LookAheadRange.StyleName = "Data"
        Me.LookAheadRange.Value = "=Fields.LookAheadRange"
        '
        'GuestCardRange
        '
        Me.GuestCardRange.CanGrow = True
        Me.GuestCardRange.CanShrink = False
        Me.GuestCardRange.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.299999713897705R), Telerik.Reporting.Drawing.Unit.Cm(1.199999451637268R))
        Me.GuestCardRange.Name = "GuestCardRange"
        Me.GuestCardRange.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardRange.StyleName = "Data"
        Me.GuestCardRange.Value = "= Fields.GuestCardRange"
        '
        'LookAheadOffset
        '
        Me.LookAheadOffset.CanGrow = True
        Me.LookAheadOffset.CanShrink = False
        Me.LookAheadOffset.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.299999713897705R), Telerik.Reporting.Drawing.Unit.Cm(1.7999999523162842R))
        Me.LookAheadOffset.Name = "LookAheadOffset"
        Me.LookAheadOffset.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LookAheadOffset.StyleName = "Data"
        Me.LookAheadOffset.Value = "=Fields.LookAheadOffset"
        '
        'LookAheadRangeHeader
        '
        Me.LookAheadRangeHeader.CanGrow = True
        Me.LookAheadRangeHeader.CanShrink = False
        Me.LookAheadRangeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.2884416878223419R), Telerik.Reporting.Drawing.Unit.Cm(2.3999996185302734R))
        Me.LookAheadRangeHeader.Name = "LookAheadRangeHeader"
        Me.LookAheadRangeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LookAheadRangeHeader.StyleName = "Caption"
        Me.LookAheadRangeHeader.Value = "= My.Localize(""LookAheadRange"")"
        '
        'GuestCardRangeHeader
        '
        Me.GuestCardRangeHeader.CanGrow = True
        Me.GuestCardRangeHeader.CanShrink = False
        Me.GuestCardRangeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000004172325134R), Telerik.Reporting.Drawing.Unit.Cm(1.2002007961273193R))
        Me.GuestCardRangeHeader.Name = "GuestCardRangeHeader"
        Me.GuestCardRangeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardRangeHeader.StyleName = "Caption"
        Me.GuestCardRangeHeader.Value = "= My.Localize(""GuestCardRange"")"
        '
        'LookAheadOffsetHeader
        '
        Me.LookAheadOffsetHeader.CanGrow = True
        Me.LookAheadOffsetHeader.CanShrink = False
        Me.LookAheadOffsetHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.2884416878223419R), Telerik.Reporting.Drawing.Unit.Cm(1.7999999523162842R))
        Me.LookAheadOffsetHeader.Name = "LookAheadOffsetHeader"
        Me.LookAheadOffsetHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.LookAheadOffsetHeader.StyleName = "Caption"
        Me.LookAheadOffsetHeader.Value = "= My.Localize(""LookAheadOffset"")"
        '
        'GuestCardNumberStartHeader
        '
        Me.GuestCardNumberStartHeader.CanGrow = True
        Me.GuestCardNumberStartHeader.CanShrink = False
        Me.GuestCardNumberStartHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000004172325134R), Telerik.Reporting.Drawing.Unit.Cm(0.6001999378204346R))
        Me.GuestCardNumberStartHeader.Name = "GuestCardNumberStartHeader"
        Me.GuestCardNumberStartHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardNumberStartHeader.StyleName = "Caption"
        Me.GuestCardNumberStartHeader.Value = "= My.Localize(""GuestCardNumberStart"")"
        '
        'GuestCardNumberStart
        '
        Me.GuestCardNumberStart.CanGrow = True
        Me.GuestCardNumberStart.CanShrink = False
        Me.GuestCardNumberStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.299999713897705R), Telerik.Reporting.Drawing.Unit.Cm(0.6001999378204346R))
        Me.GuestCardNumberStart.Name = "GuestCardNumberStart"
        Me.GuestCardNumberStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardNumberStart.StyleName = "Data"
        Me.GuestCardNumberStart.Value = "=Fields.FirstCardNumber"
        '
        'EnableUseLimit
        '
        Me.EnableUseLimit.CanShrink = False
        Me.EnableUseLimit.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000025033950806R), Telerik.Reporting.Drawing.Unit.Cm(3.5999999046325684R))
        Me.EnableUseLimit.Name = "EnableUseLimit"
        Me.EnableUseLimit.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EnableUseLimit.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EnableUseLimit.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.EnableUseLimit.Style.Visible = True
        Me.EnableUseLimit.StyleName = "Caption"
        Me.EnableUseLimit.Text = "= My.Localize(""EnableUseLimit"")"
        Me.EnableUseLimit.Value = "= Fields.EnableUseLimit"
        '
        'EnableLookAhead
        '
        Me.EnableLookAhead.CanShrink = False
        Me.EnableLookAhead.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(3.5999999046325684R))
        Me.EnableLookAhead.Name = "EnableLookAhead"
        Me.EnableLookAhead.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EnableLookAhead.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EnableLookAhead.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.EnableLookAhead.Style.Visible = True
        Me.EnableLookAhead.StyleName = "Caption"
        Me.EnableLookAhead.Text = "= My.Localize(""EnableLookAhead"")"
        Me.EnableLookAhead.Value = "= Fields.EnableLookAhead"
        '
        'EnableActivationDate
        '
        Me.EnableActivationDate.CanShrink = False
        Me.EnableActivationDate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000025033950806R), Telerik.Reporting.Drawing.Unit.Cm(3.0R))
        Me.EnableActivationDate.Name = "EnableActivationDate"
        Me.EnableActivationDate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EnableActivationDate.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EnableActivationDate.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.EnableActivationDate.Style.Visible = True
        Me.EnableActivationDate.StyleName = "Caption"
        Me.EnableActivationDate.Text = "= My.Localize(""EnableActivationDate"")"
        Me.EnableActivationDate.Value = "= Fields.EnableActivationDate"
        '
        'EnableDeactivationDate
        '
        Me.EnableDeactivationDate.CanShrink = False
        Me.EnableDeactivationDate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.800000190734863R), Telerik.Reporting.Drawing.Unit.Cm(3.000199556350708R))
        Me.EnableDeactivationDate.Name = "EnableDeactivationDate"
        Me.EnableDeactivationDate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EnableDeactivationDate.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EnableDeactivationDate.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.EnableDeactivationDate.Style.Visible = True
        Me.EnableDeactivationDate.StyleName = "Caption"
        Me.EnableDeactivationDate.Text = "= My.Localize(""EnableDeactivationDate"")"
        Me.EnableDeactivationDate.Value = "= Fields.EnableDeactivationDate"
        '
        'IsCommonDoor
        '
        Me.IsCommonDoor.CanShrink = False
        Me.IsCommonDoor.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.30000004172325134R), Telerik.Reporting.Drawing.Unit.Cm(4.200000286102295R))
        Me.IsCommonDoor.Name = "IsCommonDoor"
        Me.IsCommonDoor.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.IsCommonDoor.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.IsCommonDoor.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.IsCommonDoor.Style.Visible = True
        Me.IsCommonDoor.StyleName = "Caption"
        Me.IsCommonDoor.Text = "= My.Localize(""IsCommonDoor"")"
        Me.IsCommonDoor.Value = "= Fields.IsCommon"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.5R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""BestDoors"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'SiteBestDoors
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail, Me.ReportHeader})
        Me.Name = "DoorTimerSettings"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.[Letter]
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Black
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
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
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    ''' <summary>
    ''' Repeats for each data row at 12.6 cm tall; KeepTogether is False, so one door's block may
    ''' split across a page break.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Left half of the heading row (0 to 9.5 cm); BestDoorGroupName fills 9.5 to 19 cm
    ''' right-aligned, so together they span the 19 cm width.
    ''' </summary>
    Friend WithEvents BestDoorName As Telerik.Reporting.TextBox
    Friend WithEvents DeniedAttemptsLimit As Telerik.Reporting.TextBox
    Friend WithEvents LockModel As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' With TitleLine2 0.16 cm lower (1.2 vs 1.36 cm), it draws the double rule under the title.
    ''' </summary>
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    ''' <summary>
    ''' Caption items sit at x 0.5 cm and are 7 cm wide; value items start at 7.5 cm and are 11 cm
    ''' wide, ending at 18.5 cm inside the 19 cm width.
    ''' </summary>
    Friend WithEvents LockModelHeader As Telerik.Reporting.TextBox
    Friend WithEvents DeniedAttemptsLimitHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows Fields.ExtUnlockTime under the AccessibilityRelayUnlockTime caption.
    ''' </summary>
    Friend WithEvents ExtendedEntryUnlockTime As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Passes Fields.OnlineMode through My.BestDefaultDoorMode instead of printing it raw.
    ''' </summary>
    Friend WithEvents DefaultDoorMode As Telerik.Reporting.TextBox
    Friend WithEvents ExtendedEntryUnlockTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents UnlockTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents UnlockTime As Telerik.Reporting.TextBox
    Friend WithEvents DefaultDoorModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents BestDoorGroupName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Rule at 1.1 cm between the name/group heading and the first caption row at 1.4 cm.
    ''' </summary>
    Friend WithEvents HeaderLine As Telerik.Reporting.Shape
    Friend WithEvents DeniedAttemptsTimeoutHeader As Telerik.Reporting.TextBox
    Friend WithEvents DeniedAttemptsTimeout As Telerik.Reporting.TextBox
    Friend WithEvents ChassisVolumeHeader As Telerik.Reporting.TextBox
    Friend WithEvents ChassisTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents HardwareNotesHeader As Telerik.Reporting.TextBox
    Friend WithEvents ChassisVolume As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Converted by My.BestChassisType rather than printed raw, as LockModel is through
    ''' My.BestLockModel.
    ''' </summary>
    Friend WithEvents ChassisType As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Bound to Fields.Location, not to a field named HardwareNotes.
    ''' </summary>
    Friend WithEvents HardwareNotes As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shown only when My.ADLicense() returns true, because the Visible binding overrides the
    ''' Style.Visible = True set in the designer.
    ''' </summary>
    Friend WithEvents EnableDualCustody As Telerik.Reporting.CheckBox
    ''' <summary>
    ''' Hidden by a formatting rule when Fields.EnableGuestOperation is False, and every guest item
    ''' inside is hidden with it; an item moved out of the panel would stay visible.
    ''' </summary>
    Friend WithEvents GuestOperationsPanel As Telerik.Reporting.Panel
    ''' <summary>
    ''' The panel hides when Fields.EnableGuestOperation is False, so a row with False never shows
    ''' this box unchecked.
    ''' </summary>
    Friend WithEvents HasGuestOperations As Telerik.Reporting.CheckBox
    ''' <summary>
    ''' Positions inside the panel are relative to the panel. Rows at 0.6, 1.2, 1.8 and 2.4 cm hold
    ''' the start number, card range, look-ahead offset and look-ahead range.
    ''' </summary>
    Friend WithEvents LookAheadRange As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardRange As Telerik.Reporting.TextBox
    Friend WithEvents LookAheadOffset As Telerik.Reporting.TextBox
    Friend WithEvents LookAheadRangeHeader As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardRangeHeader As Telerik.Reporting.TextBox
    Friend WithEvents LookAheadOffsetHeader As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardNumberStartHeader As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardNumberStart As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The four option boxes form two columns at x 0.3 and 9.8 cm on rows 3.0 and 3.6 cm;
    ''' IsCommonDoor sits alone at 4.2 cm.
    ''' </summary>
    Friend WithEvents EnableUseLimit As Telerik.Reporting.CheckBox
    Friend WithEvents EnableLookAhead As Telerik.Reporting.CheckBox
    Friend WithEvents EnableActivationDate As Telerik.Reporting.CheckBox
    Friend WithEvents EnableDeactivationDate As Telerik.Reporting.CheckBox
    ''' <summary>
    ''' Reads Fields.IsCommon, not a field named IsCommonDoor.
    ''' </summary>
    Friend WithEvents IsCommonDoor As Telerik.Reporting.CheckBox
End Class
