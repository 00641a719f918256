Partial Public Class AssignTimeZones
    Inherits System.Windows.Controls.Page

    Friend WithEvents WindowContent As Global.System.Windows.Controls.Grid

    Friend WithEvents SiteInfoSection As Global.System.Windows.Controls.Grid

    Friend WithEvents SiteSelectionSection As Global.System.Windows.Controls.StackPanel

    Friend WithEvents SitesListing As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TimeZoneAssignmentContent As Global.System.Windows.Controls.Grid

    Friend WithEvents UntilDetailsContent As Global.System.Windows.Controls.TabControl

    Friend WithEvents DoorsTab As Global.System.Windows.Controls.TabItem

    Friend WithEvents DoorsStackPanel As Global.System.Windows.Controls.StackPanel

    Friend WithEvents TimeZoneToDoorOptions As Global.Valvivio.TimeZoneComboBox

    Friend WithEvents AssignTZToDoors As Global.System.Windows.Controls.Button

    Friend WithEvents DoorTimeZoneAssignmentGrid As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents ReadersTab As Global.System.Windows.Controls.TabItem

    Friend WithEvents ReadersStackPanel As Global.System.Windows.Controls.Grid

    Friend WithEvents TimeZoneToReaderOptions As Global.Valvivio.TimeZoneComboBox

    Friend WithEvents OnModeOptions As Global.System.Windows.Controls.ComboBox

    Friend WithEvents OffModeOptions As Global.System.Windows.Controls.ComboBox

    Friend WithEvents AssignTZToReaders As Global.System.Windows.Controls.Button

    Friend WithEvents ReaderTimeZoneAssignmentGrid As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents AuxiliaryOutputsTab As Global.System.Windows.Controls.TabItem

    Friend WithEvents AuxiliaryOutputsStackPanel As Global.System.Windows.Controls.StackPanel

    Friend WithEvents TimeZoneToAuxOutputOptions As Global.Valvivio.TimeZoneComboBox

    Friend WithEvents AssignTZToAuxOutputs As Global.System.Windows.Controls.Button

    Friend WithEvents AuxOutputTimeZoneAssignmentGrid As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents InputsTab As Global.System.Windows.Controls.TabItem

    Friend WithEvents InputsStackPanel As Global.System.Windows.Controls.StackPanel

    Friend WithEvents TimeZoneToInputOptions As Global.Valvivio.TimeZoneComboBox

    Friend WithEvents InputTimeZoneModeOptions As Global.System.Windows.Controls.ComboBox

    Friend WithEvents AssignTZToInputs As Global.System.Windows.Controls.Button

    Friend WithEvents InputsTimeZoneAssignmentGrid As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents IOCBsTab As Global.System.Windows.Controls.TabItem

    Friend WithEvents IOCBsStackPanel As Global.System.Windows.Controls.StackPanel

    Friend WithEvents TimeZoneToIOCBInputOptions As Global.Valvivio.TimeZoneComboBox

    Friend WithEvents AssignTZToIOCBDevices As Global.System.Windows.Controls.Button

    Friend WithEvents IOCBInputsTimeZoneAssignmentGrid As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents IOCBOutputsTimeZoneAssignmentGrid As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents ElevatorsTab As Global.System.Windows.Controls.TabItem

    Friend WithEvents FloorTZAssigmentContent As Global.System.Windows.Controls.Grid

    Friend WithEvents ElevatorsStackPanel As Global.System.Windows.Controls.StackPanel

    Friend WithEvents TimeZoneToFloorOptions As Global.Valvivio.TimeZoneComboBox

    Friend WithEvents AssignTZToFloors As Global.System.Windows.Controls.Button

    Friend WithEvents FloorTimeZoneAssignmentGrid As Global.Telerik.Windows.Controls.RadGridView

    Friend WithEvents FrontOnModeCol As Global.Telerik.Windows.Controls.GridViewCheckBoxColumn

    Friend WithEvents FrontOffModeCol As Global.Telerik.Windows.Controls.GridViewCheckBoxColumn

    Friend WithEvents RearOnModeCol As Global.Telerik.Windows.Controls.GridViewCheckBoxColumn

    Friend WithEvents RearOffModeCol As Global.Telerik.Windows.Controls.GridViewCheckBoxColumn
End Class
