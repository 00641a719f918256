Option Explicit On
Option Strict On
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls


Partial Public Class ApplicationUtilities

    Inherits Page
    Implements INotifyPropertyChanged

#Region "Public Properties"

#Region "RoutedCommands"

#End Region

#End Region

#Region "Variable Declarations"

    Private EliteEditionImageFile As Byte()
    Private _ivFile As Byte()
    Private RefreshTimerValue As Integer

    Private _gatewayTypes As GatewayTypeVM

#End Region

#Region "Numeric Validations"

    Dim CreatingKey As Boolean

#End Region

#Region "Property Changed"

    ''' <summary>
    ''' Bindings re-read a property only when this event is raised with a name that matches the
    ''' property exactly. A misspelled name leaves the screen showing the old value.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Asynchronous Data Loading"

    ''' <summary>
    ''' DoWork runs on a thread-pool thread, so it must not touch the controls below.
    ''' ProgressChanged and RunWorkerCompleted are raised back on the thread that started the
    ''' worker when that thread has a dispatcher.
    ''' </summary>
    Private _backgroundWorker As System.ComponentModel.BackgroundWorker

#End Region

#Region "Controls"

    ''' <summary>
    ''' WithEvents ties the Handles clauses to the field rather than to one object. Assigning a
    ''' new CommandBinding here moves those handlers to it and unhooks them from the old one.
    ''' </summary>
    Friend WithEvents CalibrateScanner As System.Windows.Input.CommandBinding
    Friend WithEvents CleanScanner As System.Windows.Input.CommandBinding
    Friend WithEvents CreateRSAKey As System.Windows.Input.CommandBinding
    Friend WithEvents ExportPublicKey As System.Windows.Input.CommandBinding
    Friend WithEvents CreateCARootCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents CreateServerCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents ExportCARootCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents ExportServerCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents DeleteServerCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents ExportServerPublicCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents ImportRootCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents ImportServerCertificate As System.Windows.Input.CommandBinding
    Friend WithEvents InsertEPlexFirmware As System.Windows.Input.CommandBinding
    Friend WithEvents DeleteEPlexFirmware As System.Windows.Input.CommandBinding
    Friend WithEvents AddGateway As System.Windows.Input.CommandBinding

    ''' <summary>
    ''' These fields hold the named elements of the page, and Handles clauses refer to them.
    ''' They stay Nothing until the page's components are initialized.
    ''' </summary>
    Friend WithEvents MainGrid As Grid
    Friend WithEvents GeneralTab As TabItem
    Friend WithEvents GeneralSettings1stColumn As Grid
    Friend WithEvents MiscSettings As Grid
    Friend WithEvents RefreshTimeTextBox As TextBox
    Friend WithEvents LoggingLevel As ComboBox
    Friend WithEvents AutoClearDaysComboBox As ComboBox
    Friend WithEvents AutoClearAllCheckBox As CheckBox
    Friend WithEvents PeopleSettings As GroupBox
    Friend WithEvents EnforcePeopleSiteEnrollmentCheckBox As CheckBox
    Friend WithEvents UserSettings As GroupBox
    Friend WithEvents ComplexPasswordsCheckBox As CheckBox
    Friend WithEvents PasswordExpirationTime As ComboBox
    Friend WithEvents AllowedLoginAttempts As ComboBox
    Friend WithEvents BypassPasswordResetRequirementCheckBox As CheckBox
    Friend WithEvents GeneralSettings2ndColumn As Grid
    Friend WithEvents CardSettings As GroupBox
    Friend WithEvents SymelorModeChk As CheckBox
    Friend WithEvents CorporateIDTextBox As TextBox
    Friend WithEvents PersonTypeGroupBox As GroupBox
    Friend WithEvents PersonTypeAddButton As Button
    ''' <summary>
    ''' RadGridView comes from Telerik UI for WPF, not from System.Windows.Controls.
    ''' </summary>
    Friend WithEvents PersonTypeGridView As Telerik.Windows.Controls.RadGridView
    Friend WithEvents AdvancedTab As TabItem
    Friend WithEvents AdvancedSettingsSetup As Grid
    Friend WithEvents Advanced1stColumn As Grid
    Friend WithEvents DLScannerSettings As GroupBox
    Friend WithEvents CalibrateScannerButton As Button
    Friend WithEvents PhotoSettings As GroupBox
    Friend WithEvents ReducePhotosOverSize As ComboBox
    Friend WithEvents ReducePhotosToSize As ComboBox
    Friend WithEvents ActiveDirectorySettings As GroupBox
    Friend WithEvents ADGrid As Grid
    Friend WithEvents CredentialType As ComboBox
    Friend WithEvents CredentialProperty As TextBox
    Friend WithEvents SiteProperty As TextBox
    Friend WithEvents SyncGroup As TextBox
    Friend WithEvents ADSyncButton As Button
    Friend WithEvents DisabledLoggingReasonsSettings As GroupBox
    Friend WithEvents LoggingReasonAddButton As Button
    Friend WithEvents LoggingReasonsItemsControl As ItemsControl
    Friend WithEvents Advanced2ndColumn As Grid
    Friend WithEvents EliteEditionSettings As GroupBox
    Friend WithEvents CustomLogoSection As Grid
    Friend WithEvents CustomLogoControls As Grid
    Friend WithEvents PickEncryptedEliteEditionImage As Button
    Friend WithEvents ClearEliteEditionBrandingButton As Button
    Friend WithEvents CustomLogo As System.Windows.Controls.Image
    Friend WithEvents CustomLogoMissingMessage As TextBlock
    Friend WithEvents EnableEliteEditionBrandingButton As Button
    Friend WithEvents SiteIdentifierSettings As GroupBox
    Friend WithEvents CustomSiteIDSetup As Grid
    Friend WithEvents PersonIdentifierSettings As GroupBox
    Friend WithEvents CustomPersonIDSetup As Grid
    Friend WithEvents CMACFeatureSettings As GroupBox
    Friend WithEvents CMACFeatures As Grid
    Friend WithEvents SecurityTab As TabItem
    Friend WithEvents RootDetails As DockPanel
    Friend WithEvents RootStatus As System.Windows.Shapes.Path
    Friend WithEvents CertificatesList As ListBox
    Friend WithEvents NewCertificateCN As TextBox
    Friend WithEvents ServerTab As TabItem
    Friend WithEvents ServerSettings As Grid
    Friend WithEvents ComunicationServerSettings As GroupBox

#End Region

End Class
