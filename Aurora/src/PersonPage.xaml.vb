' Declares the state of a WPF page that raises property-change notifications. It holds
' per-instance fields for a popup, the selected credential, a start point, paste behaviours and a
' site-cloning job, plus view-model collections kept in Shared fields. The Friend WithEvents
' fields hold command bindings and controls, so handlers can use Handles clauses to attach to
' their events.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input

Partial Public Class PersonPage
    Inherits Page
    Implements INotifyPropertyChanged
    Private clickSenderPopup As Popup
    Private _currentPrincipal As ValvivioPrincipal
    ''' <summary>
    ''' Shared, so every PersonPage instance sees the same collection; replacing it from one page
    ''' changes it for all of them.
    ''' </summary>
    Private Shared _credentialsiteVMs As ObservableCollection(Of CredentialSiteViewModel)
    Private Shared _personsiteVMs As ObservableCollection(Of PersonSiteViewModel)
    Private Shared _previewfieldVMs As ObservableCollection(Of PreviewOptionalFieldViewModel)
    ''' <summary>
    ''' Also Shared, like the collections above, so one transactions view model serves every page
    ''' instance.
    ''' </summary>
    Private Shared _transactions As PersonTransactionViewModel
    Private _pagingSource As Telerik.Windows.Data.QueryableCollectionView
    Private _selectedCredential As Credential
    Private _startPosition As Point

    ''' <summary>
    ''' Bindings listen to this event; raise it with the exact property name, or bound targets will
    ''' not refresh.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _scanTypes As ScanTypeVM
    ''' <summary>
    ''' The three paste behaviours share one enum type but are stored separately, so each can
    ''' differ.
    ''' </summary>
    Private groupPasteBehaviour As Enums.CopyBehaviourOptions
    Private tempOptsPasteBehaviour As Enums.CopyBehaviourOptions
    Private bestOptsPasteBehaviour As Enums.CopyBehaviourOptions
    Private credSiteSettings As CredentialSettingsBySite
    Private sitesToCloneTo As List(Of Site)
    ''' <summary>
    ''' The BackgroundWorker runs the clone job off the UI thread; its progress and completion
    ''' events return to the thread that started it.
    ''' </summary>
    Private cloneSitesWorker As BackgroundWorker
    Private progressWindow As ValvivioDialogWindow

    ''' <summary>
    ''' Assigning a new instance to a WithEvents field moves its Handles-clause handlers to that
    ''' instance.
    ''' </summary>
    Friend WithEvents AddPerson As CommandBinding
    Friend WithEvents RemovePerson As CommandBinding
    Friend WithEvents PreviousPerson As CommandBinding
    Friend WithEvents NextPerson As CommandBinding
    Friend WithEvents AddCredentialFromTransaction As CommandBinding
    Friend WithEvents PrintVisitorCard As CommandBinding
    Friend WithEvents Scan As CommandBinding
    Friend WithEvents OpenMobileBLECredentialsFile As CommandBinding
    Friend WithEvents SendToPhone As CommandBinding
    Friend WithEvents PersonContent As DockPanel
    Friend WithEvents PersonInfo As Grid
    Friend WithEvents PhotoSection As Grid
    Friend WithEvents PhotoControls As Grid
    Friend WithEvents MiddleName As TextBox
    Friend WithEvents CustomPersonID As TextBox
    Friend WithEvents SecurityLevel As ComboBox
    Friend WithEvents PersonActiveCheckBox As CheckBox
    Friend WithEvents PersonPager As Grid
    ''' <summary>
    ''' A BindingGroup validates and commits its bindings as a single unit.
    ''' </summary>
    Friend WithEvents CredentialNumberBindingGroup As BindingGroup
    Friend WithEvents OpenMobileBLEFileButton As Button
    Friend WithEvents CloneAs As ListBox
    Friend WithEvents CredentialPagerStackPanel As DockPanel
    Friend WithEvents CredentialAssignmentContent As ContentControl
    Friend WithEvents SiteChangeCommandBinding As CommandBinding
    Friend WithEvents TransactionInfo As Grid
    Friend WithEvents TransactionRefreshDisplay As TextBlock
    Friend WithEvents VisitDetailsGroupbox As GroupBox
    Friend WithEvents VisitEditPanel As Grid
    Friend WithEvents VisitorPersonNameCriteria As TextBox

End Class
