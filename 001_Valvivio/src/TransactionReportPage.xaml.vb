Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Timers
Imports System.Windows.Markup
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data

Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region "Global Variables"

    Private CurrentReport As TransactionReport
    Private DoorReaders As DataTable
    Private SearchedReportCredentials As DataTable
    Private TransactionTypes As List(Of TransTypes)

    ''' <summary>
    ''' There is one Boolean per filter list, and each starts as False.
    ''' </summary>
    Private UpdatingTransactions As Boolean
    Private ReadOnly UpdatingPeople As Boolean
    Private UpdatingCredentials As Boolean
    Private UpdatingPanels As Boolean
    Private UpdatingDoors As Boolean
    Private UpdatingEPlexDoors As Boolean
    Private UpdatingBestDoors As Boolean
    Private UpdatingAuxiliaryOutputs As Boolean
    Private UpdatingInputs As Boolean
    Private UpdatingIOCBs As Boolean
    Private UpdatingFloors As Boolean
    Private UpdatingElevatorCabs As Boolean
    Private UpdatingPartitions As Boolean
    Private UpdatingAreas As Boolean
    Private UpdatingZones As Boolean
    Private UpdatingSchedules As Boolean
    Private UpdatingSites As Boolean
    Private UpdatingCommonOptionalFields As Boolean

    ''' <summary>
    ''' Timer resolves to System.Timers.Timer through the Imports above. Its Elapsed event is raised
    ''' on a thread-pool thread unless SynchronizingObject is set, so any handler that touches
    ''' controls on this page must go through the Dispatcher. Because the field is WithEvents,
    ''' assigning a new Timer moves Handles-bound handlers to the new instance and detaches them
    ''' from the old one.
    ''' </summary>
    Protected WithEvents WaitTimer As Timer
    Private ManualSearch As Boolean

#End Region

    ''' <summary>
    ''' WithEvents lets handlers in this class attach through Handles clauses. Setting one of these
    ''' fields to a different control rewires those handlers to it, and setting it to Nothing
    ''' detaches them.
    ''' </summary>
    Friend WithEvents MainGroupBox As System.Windows.Controls.GroupBox
    Friend WithEvents AddButton As System.Windows.Controls.Button
    Friend WithEvents DeleteButton As System.Windows.Controls.Button
    Friend WithEvents ReportComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents MainGrid As System.Windows.Controls.Grid
    Friend WithEvents IncludeGraphCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents IncludeReportSettingsCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents ExportReportButton As System.Windows.Controls.Button
    Friend WithEvents RunReportButton As System.Windows.Controls.Button
    Friend WithEvents SiteGridView As RadGridView
    Friend WithEvents DateRangeRadioButton As System.Windows.Controls.RadioButton
    Friend WithEvents LastDaysRadioButton As System.Windows.Controls.RadioButton
    Friend WithEvents OneDayRadioButton As System.Windows.Controls.RadioButton
    Friend WithEvents DayPicker As System.Windows.Controls.TextBox
    Friend WithEvents FromDateTime As RadDateTimePicker
    Friend WithEvents ToDateTime As RadDateTimePicker
    Friend WithEvents FromTime As RadTimePicker
    Friend WithEvents ToTime As RadTimePicker
    Friend WithEvents SelectedTimeOnlyCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents GeoZoneComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents SiteCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents PanelCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents DeviceCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents TransactionCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents PersonCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents CredentialCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents DateCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents PersonTypeCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents CommonOptionalFieldsGridView As RadGridView
    Friend WithEvents IOCBGridView As RadGridView
    Friend WithEvents FloorGridView As RadGridView
    Friend WithEvents ElevatorCabsGridView As RadGridView
    Friend WithEvents PartitionGridView As RadGridView
    Friend WithEvents ZoneGridView As RadGridView
    Friend WithEvents AreaGridView As RadGridView
    Friend WithEvents AllSchedulesCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents ScheduleGridView As RadGridView

End Class
