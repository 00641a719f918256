' Lets the user pick one or more of the sites that the current thread principal can access, for
' copying credential settings to. Each site is wrapped in a ListItem and shown through a sorted,
' name-filtered CollectionView. Every item's PropertyChanged handler keeps the SelectAll checkbox
' in step with the individual ticks, and these handlers are detached whenever the list is rebuilt
' or cleared. On close, the ticked items are copied into SelectedSites. Closing can be stopped by
' a confirmation prompt about mismatched copy behaviours, or by an empty selection.
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.HelperClasses

Friend Class SiteSelectionViewModel
    Inherits DialogViewModel
    Implements ComponentModel.INotifyPropertyChanged

#Region " Fields "
    Private _credSettingsBySite As CredentialSettingsBySite
    ''' <summary>
    ''' The setter also notifies BESTFeaturesVisibility and NonBESTFeaturesVisibility, so any
    ''' bindings that depend on these settings re-read their values.
    ''' </summary>
    Public Property CredSettingsBySite As CredentialSettingsBySite
        Get
            Return _credSettingsBySite
        End Get
        Set(value As CredentialSettingsBySite)
            _credSettingsBySite = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("CredSettingsBySite"))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("BESTFeaturesVisibility"))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("NonBESTFeaturesVisibility"))
        End Set
    End Property

    ''' <summary>
    ''' Remembered so that Reset can drop this site from the options again after it rebuilds the
    ''' list.
    ''' </summary>
    Private _excludedSite As Site

    Private _siteOptions As MTObservableCollection(Of ListItem)
    Public ReadOnly Property SiteOptions As MTObservableCollection(Of ListItem)
        Get
            Return _siteOptions
        End Get
    End Property

    ''' <summary>
    ''' This is the default view over _siteOptions. It is assigned through its backing field in the
    ''' constructor and carries the Name sort and SiteNameFilter.
    ''' </summary>
    Public ReadOnly Property SiteOptionsView As CollectionView

    Private _selectedSites As MTObservableCollection(Of Site)

    Private _selectAll As Boolean

    Private _nameFilterText As String
    Public Property NameFilterText As String
        Get
            Return _nameFilterText
        End Get
        Set(value As String)
            ' Refreshing re-runs SiteNameFilter over every item. SelectAll is then recalculated
            ' against the newly visible set. The value is only stored while the view exists.
            If SiteOptionsView IsNot Nothing Then
                _nameFilterText = value
                SiteOptionsView.Refresh()
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("NameFilterText"))
                CalculateSelectAll()
            End If
        End Set
    End Property

    ''' <summary>
    ''' An item stays visible when it is not a ListItem wrapping a Site, when the filter is blank,
    ''' when its name contains the filter text ignoring case, or when it is ticked. For example,
    ''' with the filter "nor", an unticked "South" is hidden but a ticked "South" stays in view.
    ''' </summary>
    Private Function SiteNameFilter(item As Object) As Boolean
        Dim ret As Boolean = True
        Dim sLI = TryCast(item, ListItem)
        If sLI Is Nothing Then Return ret

        Dim site = TryCast(sLI.Value, Site)

        If site IsNot Nothing Then
            Dim filterNotEmpty As Boolean = Not String.IsNullOrWhiteSpace(NameFilterText)
            If filterNotEmpty AndAlso Not site.Name.ToUpper.Contains(NameFilterText.ToUpper) AndAlso sLI.IsSelected = False Then
                ret = False
            End If
        End If
        Return ret
    End Function
#End Region
#Region " Bindable Properties "
    Public Property Message As String

    Public Property Width As Double?

    Public Property MaxMessageWidth As Double?

    Private _groupCopyBehaviour As Enums.CopyBehaviourOptions
    Public Property GroupCopyBehaviour As Enums.CopyBehaviourOptions
        Get
            Return _groupCopyBehaviour
        End Get
        Set(value As Enums.CopyBehaviourOptions)
            _groupCopyBehaviour = value
        End Set
    End Property

    Private _tempOptionsBehaviour As Enums.CopyBehaviourOptions
    Public Property TempOptionsBehaviour As Enums.CopyBehaviourOptions
        Get
            Return _tempOptionsBehaviour
        End Get
        Set(value As Enums.CopyBehaviourOptions)
            _tempOptionsBehaviour = value
        End Set
    End Property

    Private _bestOptionsBehaviour As Enums.CopyBehaviourOptions
    Public Property BESTOptionsBehaviour As Enums.CopyBehaviourOptions
        Get
            Return _bestOptionsBehaviour
        End Get
        Set(value As Enums.CopyBehaviourOptions)
            _bestOptionsBehaviour = value
        End Set
    End Property

    Private _bestCopyBehaviourOptions As List(Of Enums.CopyBehaviourOptions)
    ''' <summary>
    ''' Built on first read. The BEST options offer only Overwrite and DoNothing.
    ''' </summary>
    Public ReadOnly Property BESTCopyBehaviourOptions As List(Of Enums.CopyBehaviourOptions)
        Get
            If _bestCopyBehaviourOptions Is Nothing Then
                _bestCopyBehaviourOptions = New List(Of Enums.CopyBehaviourOptions) From {Enums.CopyBehaviourOptions.Overwrite, Enums.CopyBehaviourOptions.DoNothing}
            End If
            Return _bestCopyBehaviourOptions
        End Get
    End Property

    Public ReadOnly Property SelectedSites As MTObservableCollection(Of Site)
        Get
            Return _selectedSites
        End Get
    End Property

#End Region
#Region " Constructors/Initialization "
    ''' <summary>
    ''' If the principal is not a ValvivioPrincipal, the list starts empty. Each item gets a handler
    ''' so that ticking it recalculates SelectAll.
    ''' </summary>
    Public Sub New()
        _siteOptions = New MTObservableCollection(Of ListItem)
        _selectedSites = New MTObservableCollection(Of Site)

        'fill list of available sites
        Dim cp As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If cp IsNot Nothing Then
            For Each site In cp.Sites
                Dim li As New ListItem(site)
                _siteOptions.Add(li)
                AddHandler li.PropertyChanged, AddressOf listItem_IsSelectedChanged
            Next
        End If

        'setup view so list is sorted and easily scrollable
        _SiteOptionsView = CType(CollectionViewSource.GetDefaultView(_siteOptions), CollectionView)
        ' Sorts on the ListItem's Name property, so the sites are listed alphabetically.
        _SiteOptionsView.SortDescriptions.Add(New System.ComponentModel.SortDescription("Name", System.ComponentModel.ListSortDirection.Ascending))
        SiteOptionsView.Filter = AddressOf SiteNameFilter

        ' Only the BEST behaviour gets an explicit default here. The group and temporary
        ' behaviours keep the enum's default value.
        _bestOptionsBehaviour = Enums.CopyBehaviourOptions.Overwrite
    End Sub

    Public Sub New(excludeSite As Site)
        Me.New()
        _excludedSite = excludeSite
        ' The excluded site's item is removed and its handler detached, so it can neither be
        ' chosen nor trigger SelectAll updates.
        Dim li = _siteOptions.FirstOrDefault(Function(opt) DirectCast(opt.Value, Site).Equals(excludeSite))
        If li IsNot Nothing Then
            _siteOptions.Remove(li)
            RemoveHandler li.PropertyChanged, AddressOf listItem_IsSelectedChanged
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the options from the principal, which loses any earlier ticks and the SelectAll
    ''' state. ClearSiteOptions detaches the old handlers before the new items are added.
    ''' </summary>
    Public Sub Reset()
        If _selectedSites IsNot Nothing Then _selectedSites.Clear()
        ClearSiteOptions()

        Dim cp As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If cp IsNot Nothing Then
            For Each site In cp.Sites
                Dim li As New ListItem(site)
                _siteOptions.Add(li)
                AddHandler li.PropertyChanged, AddressOf listItem_IsSelectedChanged
            Next
        End If

        If _excludedSite IsNot Nothing Then
            Dim li = _siteOptions.FirstOrDefault(Function(sx) DirectCast(sx.Value, Site).Equals(_excludedSite))
            If li IsNot Nothing Then
                _siteOptions.Remove(li)
                RemoveHandler li.PropertyChanged, AddressOf listItem_IsSelectedChanged
            End If
        End If
    End Sub
#End Region

    Protected Overrides Sub CloseChoice()
        If _selectedSites Is Nothing Then _selectedSites = New MTObservableCollection(Of Site)
        _selectedSites.Clear()
        ' SelectedSites is rebuilt from the ticks on every attempt to close, including attempts
        ' that are then refused below.
        For Each li In _siteOptions
            If li.IsSelected Then _selectedSites.Add(DirectCast(li.Value, Site))
        Next

        Dim cont As Boolean = True

        ' Asks for confirmation only when groups are not copied but temporary options are, and the
        ' settings carry a temporary group. Yes carries on. No or Cancel leaves the dialog open.
        If GroupCopyBehaviour = Enums.CopyBehaviourOptions.DoNothing AndAlso TempOptionsBehaviour <> Enums.CopyBehaviourOptions.DoNothing Then
            If _credSettingsBySite.TemporaryGroup IsNot Nothing Then
                If MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("CopyCredSiteTempGroupMismatch", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("CopyCredentialSiteSettings", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                    cont = True
                Else
                    cont = False
                End If
            End If
        End If

        If cont Then
            ' With nothing ticked, a message is shown and the dialog stays open. The base close
            ' only runs when there is at least one site.
            If _selectedSites.Count = 0 Then
                MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("NoSelectedSite", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("Group", Nothing)))
            Else
                MyBase.CloseChoice()
            End If
        End If
    End Sub

#Region " All/None Property Changers "
    Public Property SelectAll As Boolean
        Get
            Return _selectAll
        End Get
        Set(value As Boolean)
            _selectAll = value

            ' Only items passing the filter are changed. Because ticked items always pass,
            ' unticking all also clears ticked sites whose names don't match the filter text.
            ' Handlers are removed per item so that CalculateSelectAll does not run once for each
            ' item.
            For Each li In _siteOptions
                If SiteNameFilter(li) Then 'cannot add condition to foreach, need IF here
                    RemoveHandler li.PropertyChanged, AddressOf listItem_IsSelectedChanged 'stops calculate from being fired resulting in performance boost
                    li.IsSelected = _selectAll
                    AddHandler li.PropertyChanged, AddressOf listItem_IsSelectedChanged
                End If
            Next
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("SelectAll"))
        End Set
    End Property

    Private Sub listItem_IsSelectedChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        CalculateSelectAll()
    End Sub

    Private Sub CalculateSelectAll()
        ' The ticked count is taken over all options, and the visible count over those passing the
        ' filter. For example, with three sites where one unticked site is filtered out and two
        ' are ticked, the counts are 2 and 2, so SelectAll becomes True.
        Dim selectedCount As Integer = _siteOptions.Where(Function(sLI) sLI.IsSelected).Count
        Dim filteredCount As Integer = _siteOptions.Where(Function(sLI) SiteNameFilter(sLI)).Count

        ' True only when every option that passes the filter is selected. An empty list also counts as
        ' all selected.
        If selectedCount = filteredCount Then
            _selectAll = True
        Else
            _selectAll = False
        End If

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("SelectAll"))
    End Sub
#End Region

    ''' <summary>
    ''' When the window closes, the options and their handlers are released. SelectedSites, already
    ''' filled in CloseChoice, remains the dialog's result.
    ''' </summary>
    Private Sub Closed() Handles MyBase.CloseWindow
        ClearSiteOptions()
    End Sub

    Private Sub ClearSiteOptions()
        For Each li In _siteOptions
            RemoveHandler li.PropertyChanged, AddressOf listItem_IsSelectedChanged 'stop updating itself while clearing since clearing will cause each item to fire state change events
        Next

        _siteOptions.Clear()
        ' The field is reset without raising PropertyChanged, so a bound checkbox is not told
        ' about this change.
        _selectAll = False
    End Sub

    ''' <summary>
    ''' Raised both for the bindable properties here and for the SelectAll recalculations.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
