' View models for one site on a block-add screen, where the user picks which of the site's groups
' to assign. The parent loads the site's groups lazily, subscribes to each group's change events
' and keeps the assigned groups in a shared collection. Each read of ActiveGroups builds a fresh
' set of child row view models, filtered by the visitor role. A row's IsBeingAdded setter adds to
' or removes from the parent's collection, enforces the per-site group limit and switches the
' parent's IsAssigned. Clearing IsAssigned or disposing unsubscribes from the groups.
Imports Valvivio.HelperClasses
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.ResourceTools
Imports System.Windows

Public Class BlockAddSiteViewModel
    Implements INotifyPropertyChanged, IDisposable

    Private _site As Site
    Private _siteGroups As GroupList
    Private _assignedSite As Boolean
    ''' <summary>
    ''' Created on first read of AssignedGroups, and shared with every child row through its parent
    ''' reference.
    ''' </summary>
    Private _assignedGroups As MTObservableCollection(Of Group)
    Private _numberOfCredentials As Integer

    Friend ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property
    Public ReadOnly Property SiteName As String
        Get
            Return _site.DisplayName
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The first read caches the site's groups and subscribes to each one. Later reads reuse that
    ''' cache until unassigning or Dispose resets it; the next read then subscribes again.
    ''' </summary>
    Private ReadOnly Property SiteGroups As GroupList
        Get
            If _siteGroups Is Nothing Then
                _siteGroups = _site.Groups
                For Each group As Group In _siteGroups
                    AddHandler group.PropertyChanged, AddressOf Group_PropertyChangedHandler
                Next
            End If
            Return _siteGroups
        End Get
    End Property

    Public Property IsAssigned As Boolean
        Get
            Return _assignedSite
        End Get
        Set(value As Boolean)
            ' Handlers are removed and assignments cleared only if the group list was loaded.
            ' ActiveGroups is signalled in either case so bound lists rebuild.
            If Not value Then
                If _siteGroups IsNot Nothing Then
                    For Each group As Group In _siteGroups
                        RemoveHandler group.PropertyChanged, AddressOf Group_PropertyChangedHandler
                    Next
                    _siteGroups = Nothing
                    Me.AssignedGroups.Clear()
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveGroups"))
            End If
            _assignedSite = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssigned"))
        End Set
    End Property

    Public ReadOnly Property ActiveGroups As ICollectionView
        Get

            ' Visitor-role users see only groups that are both Active and IsVisitor; everyone else
            ' sees all Active groups. Each read wraps the groups in new child view models bound to
            ' this parent.
            Dim GroupViewModels = From group As Group
                            In Me.SiteGroups
                            Where If(System.Threading.Thread.CurrentPrincipal.IsInRole("VisitorUser"), group.Active AndAlso group.IsVisitor, group.Active)
                                  Select New BlockAddGroupSiteViewModel(Me, group)

            Dim _view = CollectionViewSource.GetDefaultView(GroupViewModels)
            ' Sorts by the child view model's Name, which passes through the group's name.
            _view.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            Return _view
        End Get
    End Property

    ''' <summary>
    ''' Uses the same role filter as ActiveGroups, plus IsEPlex. It reads the site's groups
    ''' directly, without caching or subscribing, and returns Nothing once Dispose has cleared the
    ''' site.
    ''' </summary>
    Public ReadOnly Property ActiveEPlexGroups As IEnumerable(Of Group)
        Get
            If _Site IsNot Nothing Then
                If System.Threading.Thread.CurrentPrincipal.IsInRole("VisitorUser") Then
                    Dim siteGroups = _Site.Groups.ToList()
                    Return siteGroups.FindAll(Function(g) g.Active AndAlso g.IsEPlex AndAlso g.IsVisitor)
                Else
                    Dim siteGroups = _Site.Groups.ToList()
                    Return siteGroups.FindAll(Function(g) g.Active AndAlso g.IsEPlex)
                End If

            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property AssignedGroups As MTObservableCollection(Of Group)
        Get
            If _assignedGroups Is Nothing Then
                _assignedGroups = New MTObservableCollection(Of Group)
            End If
            Return _assignedGroups
        End Get
    End Property

    Private Sub Group_PropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' Only Active or Name changes matter. A group that turns inactive leaves the assigned
        ' list, so it no longer counts toward the limit: with {A, B} assigned and A deactivated,
        ' the list becomes {B}. IsAssigned stays as it is even if the list empties.
        If e.PropertyName = "Active" Or e.PropertyName = "Name" Then
            Dim group As Group = TryCast(sender, Group)
            If group IsNot Nothing AndAlso Not group.Active AndAlso Me.AssignedGroups.Contains(group) Then Me.AssignedGroups.Remove(group)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveGroups"))
        End If
    End Sub
    Private Sub InactiveGroupChange()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveGroups"))
    End Sub

    Friend Sub New(ByVal site As Site)
        _site = site
    End Sub

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' For example, with MaxGroups 5 and six groups assigned, one error is added for this site.
        If Me.AssignedGroups.Count > CredentialSettingsBySite.MaxGroups Then
            validationErrors.Add(New ValvivioValidationError(Me.Site, New String() {"AssignedGroups"}, String.Format(Utils.GetResource("ExceededMaxGroupsPerSite"), CredentialSettingsBySite.MaxGroups)))
        End If
        ' The result reflects the whole list, so errors already added by other callers also make
        ' it False.
        Return validationErrors.Count = 0
    End Function

    Public Property NumberOfCredentials As Integer
        Get
            Return _numberOfCredentials
        End Get
        Set(ByVal value As Integer)
            ' Notifies on every set, even when the value is unchanged.
            _numberOfCredentials = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumberOfCredentials"))
        End Set
    End Property

#Region "IDisposable"
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second call does nothing. The flag below is set even when disposing is False, and in
        ' that case no handlers are removed.
        If Not Me.disposedValue Then
            If disposing Then
                If _siteGroups IsNot Nothing Then
                    For Each group As Group In _siteGroups
                        RemoveHandler group.PropertyChanged, AddressOf Group_PropertyChangedHandler
                    Next
                    _siteGroups = Nothing
                End If
                ' Once this is cleared, SiteName and the group cache cannot be rebuilt, because
                ' both read the site.
                If _site IsNot Nothing Then _Site = Nothing
                If _assignedGroups IsNot Nothing Then
                    Me._assignedGroups.Clear()
                    Me._assignedGroups = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
Public Class BlockAddGroupSiteViewModel
    Implements INotifyPropertyChanged

    Friend Shared Event InactiveGroupChange()

    Private _parent As BlockAddSiteViewModel
    Private _group As Group

    Friend Sub New(ByVal parent As BlockAddSiteViewModel, group As Group)
        _parent = parent
        _group = group
    End Sub

    Friend ReadOnly Property Group As Group
        Get
            Return _group
        End Get
    End Property
    Friend ReadOnly Property Site As Site
        Get
            Return _parent.Site
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return _group.Name
        End Get
    End Property
    Public ReadOnly Property Active As Boolean
        Get
            Return _group.Active
        End Get
    End Property
    Public Property IsBeingAdded As Boolean
        Get
            ' Checked state is not stored here. It is derived from whether the parent's shared
            ' collection holds this group.
            Return _parent.AssignedGroups.Contains(_group)
        End Get
        Set(ByVal value As Boolean)
            ' Checking a group that is already assigned does nothing. With MaxGroups 3 and three
            ' groups assigned, checking a fourth only shows an information message. Adding the
            ' first group also marks the parent as assigned.
            If value Then
                If Not _parent.AssignedGroups.Contains(_group) Then
                    If Not _parent.AssignedGroups.Count + 1 > CredentialSettingsBySite.MaxGroups Then
                        Try
                            _parent.AssignedGroups.Add(_group)
                            If Not _parent.IsAssigned Then _parent.IsAssigned = True
                        Catch e As ValidationException
                            MessageBox.Show(e.Message, _parent.ToString, MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try
                    Else
                        MessageBox.Show(String.Format(Utils.GetResource("ExceededMaxGroupsPerSite"), CredentialSettingsBySite.MaxGroups), CStr(LocalizationExtension.GetResource("BlockLoad", Nothing)), MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
            Else
                ' Removing the last group sets IsAssigned to False. That unsubscribes the parent
                ' from the site's groups and raises ActiveGroups.
                _parent.AssignedGroups.Remove(_group)
                If _parent.AssignedGroups.Count <= 0 Then
                    _parent.IsAssigned = False
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property IsEnabled As Boolean
        Get
            ' Enabled state is delegated to the converter, which is given the group's IsVisitor
            ' flag; its result is cast to Boolean.
            Return CType(New IsEnabledForVisitorConverter().Convert(Me.Group.IsVisitor, GetType(Boolean), Nothing, Nothing), Boolean)
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
