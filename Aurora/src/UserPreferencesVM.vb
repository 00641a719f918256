' Backs a user preferences screen through data binding. Each setting property reads and writes the
' Preferences object of the principal held by AssociatedUser, raises PropertyChanged under its own
' name, and usually sets _wasModified so that WasModified can report unsaved edits. While no user
' is logged in, getters return defaults and setters do nothing. Card and visit template choices
' are matched by ID string against ApplicationSettings.GlobalCardTemplates and loaded into four
' read-only AuroraCardTemplate viewers. Preferred sites are split between SiteOptions and
' SitesSelected, both sorted by Name through their default collection views; the constructor
' builds this state once, and CheckUser and ResetPreferredSites rebuild it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.Commands
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' Every change notification is raised with a literal property name, so renaming a property means
''' changing the matching string in each RaiseEvent, including the batch at the end of CheckUser.
''' </summary>
Friend Class UserPreferencesVM
    Implements INotifyPropertyChanged

    Private _associatedUser As ValvivioPrincipal
    Public ReadOnly Property AssociatedUser As ValvivioPrincipal
        Get
            ' The principal is captured on the first read after login and kept, so later changes
            ' to Thread.CurrentPrincipal are not seen by this instance. The assignment converts
            ' the principal to ValvivioPrincipal at run time.
            If UserLoggedIn AndAlso _associatedUser Is Nothing Then _associatedUser = Thread.CurrentPrincipal
            Return _associatedUser
        End Get
    End Property

    Public ReadOnly Property UserLoggedIn As Boolean
        Get
            Dim principal As System.Security.Principal.IPrincipal = System.Threading.Thread.CurrentPrincipal
            ' AndAlso binds tighter than OrElse, so this is true when the identity is
            ' authenticated with type ValvivioAuthentication, Kerberos, NTLM or Negotiate, or when
            ' the type is "Negotiated" regardless of IsAuthenticated.
            If principal.Identity.IsAuthenticated AndAlso
                (Not (principal.Identity.AuthenticationType <> "ValvivioAuthentication" AndAlso
                 principal.Identity.AuthenticationType <> "Kerberos" AndAlso
                 principal.Identity.AuthenticationType <> "NTLM" AndAlso
                 principal.Identity.AuthenticationType <> "Negotiate") OrElse
                 principal.Identity.AuthenticationType = "Negotiated") Then Return True
            Return False
        End Get
    End Property

    Public Property HealthProblemsMuteAlarmSound As Boolean
        Get
            ' Returning Nothing from a Boolean getter yields False, so every Boolean setting reads
            ' as off when no user is logged in. In that case the setter ignores the write and
            ' raises no notification.
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.HealthProblemsMuteAlarmSound Else Return Nothing
        End Get
        Set(value As Boolean)
            If AssociatedUser IsNot Nothing Then
                AssociatedUser.Preferences.HealthProblemsMuteAlarmSound = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HealthProblemsMuteAlarmSound"))
                _wasModified = True
            End If
        End Set
    End Property

    Public Property DefaultUsersSelectedOnCreateSite As CreateSiteDefaultSelectedUsers
        Get
            ' For this enum type, Nothing becomes the enum's zero value when there is no user.
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.DefaultUsersSelectedOnCreateSite Else Return Nothing
        End Get
        Set(value As CreateSiteDefaultSelectedUsers)
            If AssociatedUser IsNot Nothing Then
                AssociatedUser.Preferences.DefaultUsersSelectedOnCreateSite = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DefaultUsersSelectedOnCreateSite"))
                _wasModified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from the preference it maps to (NewPersonAddedToAllSites), and the
    ''' notification uses the property name so that bindings refresh.
    ''' </summary>
    Public Property EnrollNewPeopleInAllSites As Boolean
        Get
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.NewPersonAddedToAllSites Else Return Nothing
        End Get
        Set(value As Boolean)
            If AssociatedUser IsNot Nothing Then
                AssociatedUser.Preferences.NewPersonAddedToAllSites = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnrollNewPeopleInAllSites"))
                _wasModified = True
            End If
        End Set
    End Property

    Public Property AutoEnrollCredToAllPersonsSites As Boolean
        Get
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.AutoEnrollCredToAllPersonsSites Else Return Nothing
        End Get
        Set(value As Boolean)
            If AssociatedUser IsNot Nothing Then
                ' The write goes straight to the shared Preferences object, so any other code
                ' reading the same principal's preferences sees it at once, before any
                ' notification is raised.
                AssociatedUser.Preferences.AutoEnrollCredToAllPersonsSites = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoEnrollCredToAllPersonsSites"))
                _wasModified = True
            End If
        End Set
    End Property

    Public Property UseAdvancedSearch As Boolean
        Get
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.UseAdvancedSearch Else Return Nothing
        End Get
        Set(value As Boolean)
            If AssociatedUser IsNot Nothing Then
                AssociatedUser.Preferences.UseAdvancedSearch = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UseAdvancedSearch"))
                _wasModified = True
            End If
        End Set
    End Property


    Public Property CorporateID As String
        Get
            ' Returns String.Empty rather than Nothing when there is no user, so bound text never
            ' receives a null.
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.CorporateID Else Return String.Empty
        End Get
        Set(value As String)
            If AssociatedUser IsNot Nothing Then
                AssociatedUser.Preferences.CorporateID = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CorporateID"))
                _wasModified = True
            End If
        End Set
    End Property

    Public Property BypassPasswordResetRequirement As Boolean
        Get
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.BypassPasswordResetRequirement Else Return Nothing
        End Get
        Set(value As Boolean)
            If AssociatedUser IsNot Nothing Then
                AssociatedUser.Preferences.BypassPasswordResetRequirement = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BypassPasswordResetRequirement"))
                _wasModified = True
            End If
        End Set
    End Property

    Public Property EnableManualPeopleSearch As Boolean
        Get
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.EnableManualPeopleSearch Else Return Nothing
        End Get
        Set(value As Boolean)
            If AssociatedUser IsNot Nothing Then
                AssociatedUser.Preferences.EnableManualPeopleSearch = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnableManualPeopleSearch"))
                _wasModified = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Records edits made through this view model. It is combined with the Preferences object's own
    ''' flag in WasModified.
    ''' </summary>
    Private _wasModified As Boolean
    Public Property WasModified As Boolean
        Get
            ' Reports a change if either this instance or the Preferences object has one. With no
            ' user, Nothing converts to False.
            If AssociatedUser IsNot Nothing Then Return _wasModified OrElse AssociatedUser.Preferences.WasModified Else Return Nothing
        End Get
        Set(value As Boolean)
            ' Only the local flag is reset here, so the value read back can still be True if
            ' Preferences.WasModified is set.
            _wasModified = value
        End Set
    End Property

#Region "Templates Properties"
    Private _selectedCardTemplate As Template

    ''' <summary>
    ''' Holds the Template object itself, while the preferences store only its ID as a string. The
    ''' constructor and CheckUser map that string back by comparing it with t.ID.ToString.
    ''' </summary>
    Public Property SelectedCardTemplate As Template
        Get
            Return _selectedCardTemplate
        End Get
        Set(value As Template)
            If AssociatedUser IsNot Nothing Then
                _selectedCardTemplate = value
                ' The viewer is loaded before the ID is stored and before the notifications are
                ' raised, so listeners of AuroraCardTemplate already see the new content. A
                ' Nothing value is also passed to Load.
                AuroraCardTemplate.Load(_selectedCardTemplate, True, 0.5)
                ' Storing Nothing clears the preference, and any Template stores the string form
                ' of its ID.
                If value Is Nothing Then AssociatedUser.Preferences.CardTemplateFrontID = Nothing Else AssociatedUser.Preferences.CardTemplateFrontID = value.ID.ToString
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardTemplate"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCardTemplate"))
                _wasModified = True
            End If
        End Set
    End Property

    Private _selectedCardBackTemplate As Template

    Public Property SelectedCardBackTemplate As Template
        Get
            Return _selectedCardBackTemplate
        End Get
        Set(value As Template)
            If AssociatedUser IsNot Nothing Then
                _selectedCardBackTemplate = value
                AuroraCardBackTemplate.Load(_selectedCardBackTemplate, True, 0.5)
                If value Is Nothing Then AssociatedUser.Preferences.CardTemplateBackID = Nothing Else AssociatedUser.Preferences.CardTemplateBackID = value.ID.ToString
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardBackTemplate"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCardBackTemplate"))
                _wasModified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The four viewer fields are created once in the constructor and never replaced. Bindings
    ''' therefore keep the same instance, and only its content changes through Load.
    ''' </summary>
    Private _auroraCardTemplate As AuroraCardTemplate

    Public ReadOnly Property AuroraCardTemplate As AuroraCardTemplate
        Get
            Return _auroraCardTemplate
        End Get
    End Property

    Private _auroraCardBackTemplate As AuroraCardTemplate

    Public ReadOnly Property AuroraCardBackTemplate As AuroraCardTemplate
        Get
            Return _auroraCardBackTemplate
        End Get
    End Property

    Private _selectedVisitTemplate As Template

    ''' <summary>
    ''' Mirrors SelectedCardTemplate for the visit front viewer and the VisitCardTemplateFrontID
    ''' preference.
    ''' </summary>
    Public Property SelectedVisitTemplate As Template
        Get
            Return _selectedVisitTemplate
        End Get
        Set(value As Template)
            If AssociatedUser IsNot Nothing Then
                _selectedVisitTemplate = value
                AuroraVisitTemplate.Load(_selectedVisitTemplate, True, 0.5)
                If value Is Nothing Then AssociatedUser.Preferences.VisitCardTemplateFrontID = Nothing Else AssociatedUser.Preferences.VisitCardTemplateFrontID = value.ID.ToString
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraVisitTemplate"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedVisitTemplate"))
            End If
        End Set
    End Property

    Private _selectedVisitBackTemplate As Template

    ''' <summary>
    ''' Mirrors SelectedCardBackTemplate for the visit back viewer and the VisitCardTemplateBackID
    ''' preference.
    ''' </summary>
    Public Property SelectedVisitBackTemplate As Template
        Get
            Return _selectedVisitBackTemplate
        End Get
        Set(value As Template)
            If AssociatedUser IsNot Nothing Then
                _selectedVisitBackTemplate = value
                AuroraVisitBackTemplate.Load(_selectedVisitBackTemplate, True, 0.5)
                If value Is Nothing Then AssociatedUser.Preferences.VisitCardTemplateBackID = Nothing Else AssociatedUser.Preferences.VisitCardTemplateBackID = value.ID.ToString
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraVisitBackTemplate"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedVisitBackTemplate"))
            End If
        End Set
    End Property

    Private _auroraVisitTemplate As AuroraCardTemplate

    Public ReadOnly Property AuroraVisitTemplate As AuroraCardTemplate
        Get
            Return _auroraVisitTemplate
        End Get
    End Property

    Private _auroraVisitBackTemplate As AuroraCardTemplate

    Public ReadOnly Property AuroraVisitBackTemplate As AuroraCardTemplate
        Get
            Return _auroraVisitBackTemplate
        End Get
    End Property

    ''' <summary>
    ''' The list is typed as Object because it mixes a placeholder ComboBoxItem with Template
    ''' entries.
    ''' </summary>
    Private _frontCredentialTemplateOptions As List(Of Object)

    Public ReadOnly Property FrontCredentialTemplateOptions As List(Of Object)
        Get
            ' Built lazily on first read from the current GlobalCardTemplates, keeping only Front
            ' and Both templates. A ComboBoxItem labelled with the "NotUsed" resource is inserted
            ' at index 0, ahead of the templates.
            If _frontCredentialTemplateOptions Is Nothing Then _frontCredentialTemplateOptions = New List(Of Object)(From t In ApplicationSettings.GlobalCardTemplates Where t.CardTemplateType = Enums.CardTemplateType.Front Or t.CardTemplateType = Enums.CardTemplateType.Both) : _frontCredentialTemplateOptions.Insert(0, New ComboBoxItem With {.Content = GetResource("NotUsed", Nothing)})
            Return _frontCredentialTemplateOptions
        End Get
    End Property

    Private _frontVisitTemplateOptions As List(Of Object)

    Public ReadOnly Property FrontVisitTemplateOptions As List(Of Object)
        Get
            ' Keeps only Visit templates, with the same "NotUsed" placeholder at index 0.
            If _frontVisitTemplateOptions Is Nothing Then _frontVisitTemplateOptions = New List(Of Object)(From t In ApplicationSettings.GlobalCardTemplates Where t.CardTemplateType = Enums.CardTemplateType.Visit) : _frontVisitTemplateOptions.Insert(0, New ComboBoxItem With {.Content = GetResource("NotUsed", Nothing)})
            Return _frontVisitTemplateOptions
        End Get
    End Property

    Private _backCredentialTemplateOptions As List(Of Object)

    Public ReadOnly Property BackCredentialTemplateOptions As List(Of Object)
        Get
            ' Built with the same Front-or-Both filter as the front credential list, plus its own
            ' placeholder at index 0.
            If _backCredentialTemplateOptions Is Nothing Then _backCredentialTemplateOptions = New List(Of Object)(From t In ApplicationSettings.GlobalCardTemplates Where t.CardTemplateType = Enums.CardTemplateType.Front Or t.CardTemplateType = Enums.CardTemplateType.Both) : _backCredentialTemplateOptions.Insert(0, New ComboBoxItem With {.Content = GetResource("NotUsed", Nothing)})
            Return _backCredentialTemplateOptions
        End Get
    End Property

    Private _backVisitTemplateOptions As List(Of Object)

    Public ReadOnly Property BackVisitTemplateOptions As List(Of Object)
        Get
            If _backVisitTemplateOptions Is Nothing Then _backVisitTemplateOptions = New List(Of Object)(From t In ApplicationSettings.GlobalCardTemplates Where t.CardTemplateType = Enums.CardTemplateType.Visit) : _backVisitTemplateOptions.Insert(0, New ComboBoxItem With {.Content = GetResource("NotUsed", Nothing)})
            Return _backVisitTemplateOptions
        End Get
    End Property

    ''' <summary>
    ''' Drops all four cached option lists and notifies bindings, whose rereads rebuild the lists
    ''' from the current GlobalCardTemplates. Each cache must already be built, because Clear is
    ''' called on it before it is set to Nothing.
    ''' </summary>
    Public Sub RefreshTemplateOptions()
        _frontCredentialTemplateOptions.Clear()
        _frontCredentialTemplateOptions = Nothing

        _backCredentialTemplateOptions.Clear()
        _backCredentialTemplateOptions = Nothing

        _frontVisitTemplateOptions.Clear()
        _frontVisitTemplateOptions = Nothing

        _backVisitTemplateOptions.Clear()
        _backVisitTemplateOptions = Nothing

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FrontCredentialTemplateOptions"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BackCredentialTemplateOptions"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FrontVisitTemplateOptions"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BackVisitTemplateOptions"))
    End Sub

#End Region

    ''' <summary>
    ''' Fixed to four language-only cultures in the constructor. CurrentCulture accepts only these.
    ''' </summary>
    Private ReadOnly _supportedCultures As New ObservableCollection(Of CultureListItem)

    Public ReadOnly Property SupportedCultures As ObservableCollection(Of CultureListItem)
        Get
            Return _supportedCultures
        End Get
    End Property

    Private _previousCulture As CultureInfo

    Public Property PreviousCulture As CultureInfo
        Get
            Return _previousCulture
        End Get
        Set(value As CultureInfo)
            _previousCulture = value
        End Set
    End Property

    Public Property CurrentCulture As CultureInfo
        Get
            ' With no user this returns Nothing, and bindings receive no culture.
            If AssociatedUser IsNot Nothing Then Return AssociatedUser.Preferences.PreferredCulture Else Return Nothing
        End Get
        Set(value As CultureInfo)
            ' A value is accepted only if it equals the Culture of a SupportedCultures entry. For
            ' example, New CultureInfo("fr") is accepted, but "fr-CA" is not and falls through to
            ' the fallback below.
            If SupportedCultures.Any(Function(x) Object.Equals(x.Culture, value)) Then
                If AssociatedUser IsNot Nothing Then
                    AssociatedUser.Preferences.PreferredCulture = value
                End If
            Else
                ' Fallback culture: take the language part of the thread's UI culture, and use it
                ' if supported, otherwise "en". For example, a UI culture of "pt-BR" splits into
                ' "pt" and "BR", and "pt" is supported, so it becomes "pt". A UI culture of
                ' "de-DE" gives "de", which is not listed, so "en" is kept.
                Dim defaultCulture As New CultureInfo("en")
                Dim uiCulture = Threading.Thread.CurrentThread.CurrentUICulture
                Dim cultureNameParts = uiCulture.ToString.Split("-")
                If cultureNameParts.Length > 0 Then
                    Dim languageOnlyCulture As CultureInfo = New CultureInfo(cultureNameParts(0))
                    If SupportedCultures.Any(Function(x) Object.Equals(x.Culture, languageOnlyCulture)) Then defaultCulture = languageOnlyCulture
                End If
                If AssociatedUser IsNot Nothing Then
                    AssociatedUser.Preferences.PreferredCulture = defaultCulture
                End If
            End If
            ' Raised even when there is no user and nothing was stored, so a bound selector snaps
            ' back to the getter's value.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentCulture"))
        End Set
    End Property

    ''' <summary>
    ''' Both commands are wired in the constructor, and their parameter is passed on as the IList of
    ''' sites to move.
    ''' </summary>
    Public Property AddSite As RelayCommand

    Public Property RemoveSite As RelayCommand

    Private _siteOptions As ObservableCollection(Of Site)
    Public ReadOnly Property SiteOptions As ObservableCollection(Of Site)
        Get
            Return _siteOptions
        End Get
    End Property

    Private _sitesSelected As ObservableCollection(Of Site)
    Public ReadOnly Property SitesSelected As ObservableCollection(Of Site)
        Get
            Return _sitesSelected
        End Get
    End Property


    Private Sub AddPreferredSite(params As IList)
        If params Is Nothing Then Exit Sub
        ' The items are first copied into a separate list, so the second loop does not enumerate
        ' params while it changes _siteOptions and _sitesSelected; params may be a live view of
        ' one of them. Each item is converted to Site here, and a non-Site item throws.
        Dim holder As List(Of Site) = New List(Of Site)

        For Each item As Object In params
            holder.Add(item)
        Next

        For Each item As Site In holder
            ' Moves the site from the available list to the selected list. The Contains checks
            ' make repeated or duplicate items harmless.
            If _siteOptions.Contains(item) Then _siteOptions.Remove(item)
            If Not _sitesSelected.Contains(item) Then _sitesSelected.Add(item)
            If Not AssociatedUser Is Nothing Then
                ' The preference list is changed only if it does not already hold the site, and
                ' only a real addition marks the view model as modified.
                If Not AssociatedUser.Preferences.PreferredSites.Contains(item) Then
                    AssociatedUser.Preferences.PreferredSites.Add(item)
                    _wasModified = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inverse of AddPreferredSite: sites go back to the available list and leave the preference
    ''' list, and only an actual removal sets _wasModified.
    ''' </summary>
    Private Sub RemovePreferredSite(params As IList)
        If params Is Nothing Then Exit Sub
        Dim holder As List(Of Site) = New List(Of Site)

        For Each item As Object In params
            holder.Add(item)
        Next

        For Each item As Site In holder
            If Not _siteOptions.Contains(item) Then _siteOptions.Add(item)
            If _sitesSelected.Contains(item) Then _sitesSelected.Remove(item)
            If Not AssociatedUser Is Nothing Then
                If AssociatedUser.Preferences.PreferredSites.Contains(item) Then
                    AssociatedUser.Preferences.PreferredSites.Remove(item)
                    _wasModified = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds both lists in place rather than replacing them, because _view and _viewSelected are
    ''' the default views of these exact instances. New instances would lose the sort and the
    ''' filter. The available list starts as all enrolled sites, and each preferred site is then
    ''' moved out of it.
    ''' </summary>
    Public Sub ResetPreferredSites()
        _siteOptions.Clear()
        _sitesSelected.Clear()
        If Not AssociatedUser Is Nothing Then
            For Each enrolledSite In AssociatedUser.EnrolledSites
                _siteOptions.Add(enrolledSite)
            Next
            For Each item In AssociatedUser.Preferences.PreferredSites
                _siteOptions.Remove(item)
                _sitesSelected.Add(item)
            Next
        End If
    End Sub

    Private _siteFilterText As String

    Public Property SiteFilterText As String
        Get
            Return _siteFilterText
        End Get
        Set(value As String)
            ' The view is refreshed before the notification, so the filtered list already matches
            ' the new text when bindings react.
            _siteFilterText = value
            If _view IsNot Nothing Then _view.Refresh()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SiteFilterText"))
        End Set
    End Property

    ''' <summary>
    ''' Filter for _view. An empty or Nothing filter text, or a non-Site item, always passes.
    ''' Otherwise the match is a case-insensitive substring test through ToUpper; for example,
    ''' "north" matches a site named "Northgate".
    ''' </summary>
    Private Function AvailableSiteFilter(item As Object) As Boolean
        If String.IsNullOrEmpty(SiteFilterText) Then Return True
        Dim siteItem As Site = TryCast(item, Site)
        If siteItem Is Nothing Then Return True
        Return siteItem.Name.ToUpper().Contains(SiteFilterText.ToUpper())
    End Function

    Private _sortByOptions As Dictionary(Of String, String)

    ''' <summary>
    ''' The keys are the values stored for sorting, and the values are localized display text from
    ''' resources. The dictionary is built once per instance.
    ''' </summary>
    Public ReadOnly Property SortByOptions As Dictionary(Of String, String)
        Get
            If _sortByOptions Is Nothing Then
                _sortByOptions = New Dictionary(Of String, String)
                _sortByOptions.Add("GivenName", GetResource("GivenName", Nothing))
                _sortByOptions.Add("Surname", GetResource("Surname", Nothing))
                _sortByOptions.Add("Type", GetResource("Type", Nothing))
            End If
            Return _sortByOptions
        End Get
    End Property

    Private _sortDirection As Dictionary(Of String, String)

    ''' <summary>
    ''' The keys "ASC" and "DESC" are the stored values, and the values are their localized labels.
    ''' </summary>
    Public ReadOnly Property SortDirectionOptions As Dictionary(Of String, String)
        Get
            If _sortDirection Is Nothing Then
                _sortDirection = New Dictionary(Of String, String)
                _sortDirection.Add("ASC", GetResource("Ascending", Nothing))
                _sortDirection.Add("DESC", GetResource("Descending", Nothing))
            End If
            Return _sortDirection
        End Get
    End Property

    ''' <summary>
    ''' _view wraps _siteOptions with a Name sort and the SiteFilterText filter, while _viewSelected
    ''' wraps _sitesSelected with a Name sort only. Both are set once in the constructor.
    ''' </summary>
    Private _view As ICollectionView
    Private _viewSelected As ICollectionView

    Public ReadOnly Property PersonTypeOptions As IEnumerable(Of PersonType)
        Get
            If AssociatedUser IsNot Nothing Then
                ' Users in the "ViewVisitorsOnly" role see only visitor person types, and all
                ' other users see the full list. With no user the result is Nothing.
                If AssociatedUser.IsInRole("ViewVisitorsOnly") Then Return (From t In ApplicationSettings.PersonTypes Where t.IsVisitor Select t) Else Return ApplicationSettings.PersonTypes
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Re-syncs the whole view model with the user's stored preferences. It rebuilds the option
    ''' caches, reselects templates by ID, refills the site lists, and then notifies bindings of
    ''' every affected property.
    ''' </summary>
    Public Sub CheckUser()
        _frontCredentialTemplateOptions = Nothing
        _backCredentialTemplateOptions = Nothing
        _frontVisitTemplateOptions = Nothing
        _backVisitTemplateOptions = Nothing
        ' Reading each property after clearing its field forces the lazy getter to rebuild the
        ' list from the current GlobalCardTemplates.
        _frontCredentialTemplateOptions = FrontCredentialTemplateOptions
        _backCredentialTemplateOptions = BackCredentialTemplateOptions
        _frontVisitTemplateOptions = FrontVisitTemplateOptions
        _backVisitTemplateOptions = BackVisitTemplateOptions

        ' The selections are cleared first, so an ID that matches no template leaves the selection
        ' Nothing. In that case Load is not called, and the viewer keeps whatever it last showed.
        _selectedCardTemplate = Nothing
        _selectedCardBackTemplate = Nothing
        Dim cardFrontTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.CardTemplateFrontID)
        Dim cardBackTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.CardTemplateBackID)
        ' Front and back IDs are compared with every template in one pass. If several templates
        ' share an ID string, the last match wins.
        For Each t As Template In ApplicationSettings.GlobalCardTemplates
            If cardFrontTemplateID IsNot Nothing Then
                If cardFrontTemplateID.Equals(t.ID.ToString) Then
                    _selectedCardTemplate = t
                    AuroraCardTemplate.Load(_selectedCardTemplate, True, 0.5)
                End If
            End If
            If cardBackTemplateID IsNot Nothing Then
                If cardBackTemplateID.Equals(t.ID.ToString) Then
                    _selectedCardBackTemplate = t
                    AuroraCardBackTemplate.Load(_selectedCardBackTemplate, True, 0.5)
                End If
            End If
        Next

        _selectedVisitTemplate = Nothing
        _selectedVisitBackTemplate = Nothing
        Dim visitCardFrontTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.VisitCardTemplateFrontID)
        Dim visitCardBackTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.VisitCardTemplateBackID)
        For Each t As Template In ApplicationSettings.GlobalCardTemplates
            If visitCardFrontTemplateID IsNot Nothing Then
                If visitCardFrontTemplateID.Equals(t.ID.ToString) Then
                    _selectedVisitTemplate = t
                    AuroraVisitTemplate.Load(_selectedVisitTemplate, True, 0.5)
                End If
            End If
            If visitCardBackTemplateID IsNot Nothing Then
                If visitCardBackTemplateID.Equals(t.ID.ToString) Then
                    _selectedVisitBackTemplate = t
                    AuroraVisitBackTemplate.Load(_selectedVisitBackTemplate, True, 0.5)
                End If
            End If
        Next

        ' Both site collections are cleared in place where they already exist, so the sorted and
        ' filtered default views built in the constructor stay attached.
        If _sitesSelected Is Nothing Then
            _sitesSelected = New ObservableCollection(Of Site)()
        Else
            _sitesSelected.Clear()
        End If
        If _siteOptions Is Nothing Then
            ' This branch applies only if the field is still Nothing. With no user, Nothing is
            ' passed as the source collection.
            _siteOptions = New ObservableCollection(Of Site)(If(AssociatedUser Is Nothing, Nothing, AssociatedUser.EnrolledSites))
        Else
            _siteOptions.Clear()

            If AssociatedUser IsNot Nothing Then
                For Each s In AssociatedUser.EnrolledSites
                    _siteOptions.Add(s)
                Next
            End If
        End If
        ' Moves each preferred site from the available list to the selected list, which is the
        ' same split that ResetPreferredSites produces.
        If AssociatedUser IsNot Nothing Then
            For Each item In AssociatedUser.Preferences.PreferredSites
                _siteOptions.Remove(item)
                _sitesSelected.Add(item)
            Next
        End If

        ' Raised after all state is rebuilt, so each binding rereads a consistent view model. The
        ' option-list notifications come last, after the lists were rebuilt above.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UserLoggedIn"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnrollNewPeopleInAllSites"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HealthProblemsMuteAlarmSound"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCardTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCardBackTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardBackTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedVisitTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedVisitBackTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraVisitTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraVisitBackTemplate"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentCulture"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UseAdvancedSearch"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CorporateID"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FrontCredentialTemplateOptions"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BackCredentialTemplateOptions"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FrontVisitTemplateOptions"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BackVisitTemplateOptions"))

    End Sub

    ''' <summary>
    ''' The viewers must be created before the template loops below, because those loops call Load
    ''' on them.
    ''' </summary>
    Sub New()
        _supportedCultures.Add(New CultureListItem(New CultureInfo("en"), "English"))
        _supportedCultures.Add(New CultureListItem(New CultureInfo("fr"), "Français"))
        _supportedCultures.Add(New CultureListItem(New CultureInfo("es"), "Español"))
        _supportedCultures.Add(New CultureListItem(New CultureInfo("pt"), "Português"))

        _auroraCardTemplate = New AuroraCardTemplate()
        ' The four viewers are marked read-only.
        _auroraCardTemplate.ReadOnly = True
        _auroraCardBackTemplate = New AuroraCardTemplate()
        _auroraCardBackTemplate.ReadOnly = True
        _auroraVisitTemplate = New AuroraCardTemplate()
        _auroraVisitTemplate.ReadOnly = True
        _auroraVisitBackTemplate = New AuroraCardTemplate()
        _auroraVisitBackTemplate.ReadOnly = True

        ' At construction there may be no logged-in user. The IDs are then Nothing, no template is
        ' selected, and CheckUser must be called later to load the user's choices.
        Dim cardFrontTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.CardTemplateFrontID)
        Dim cardBackTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.CardTemplateBackID)
        For Each t As Template In ApplicationSettings.GlobalCardTemplates
            If cardFrontTemplateID IsNot Nothing Then
                If cardFrontTemplateID.Equals(t.ID.ToString) Then
                    _selectedCardTemplate = t
                    AuroraCardTemplate.Load(_selectedCardTemplate, True, 0.5)
                End If
            End If
            If cardBackTemplateID IsNot Nothing Then
                If cardBackTemplateID.Equals(t.ID.ToString) Then
                    _selectedCardBackTemplate = t
                    AuroraCardBackTemplate.Load(_selectedCardBackTemplate, True, 0.5)
                End If
            End If
        Next

        ' A second pass over the same templates does the matching for the visit front and back
        ' IDs.
        Dim visitCardFrontTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.VisitCardTemplateFrontID)
        Dim visitCardBackTemplateID = If(AssociatedUser Is Nothing, Nothing, AssociatedUser.Preferences.VisitCardTemplateBackID)
        For Each t As Template In ApplicationSettings.GlobalCardTemplates
            If visitCardFrontTemplateID IsNot Nothing Then
                If visitCardFrontTemplateID.Equals(t.ID.ToString) Then
                    _selectedVisitTemplate = t
                    AuroraVisitTemplate.Load(_selectedVisitTemplate, True, 0.5)
                End If
            End If
            If visitCardBackTemplateID IsNot Nothing Then
                If visitCardBackTemplateID.Equals(t.ID.ToString) Then
                    _selectedVisitBackTemplate = t
                    AuroraVisitBackTemplate.Load(_selectedVisitBackTemplate, True, 0.5)
                End If
            End If
        Next

        ' The lambdas pass the command parameter straight to the private handlers, which return at
        ' once when it is Nothing.
        AddSite = New RelayCommand(Sub(x) AddPreferredSite(x))
        RemoveSite = New RelayCommand(Sub(x) RemovePreferredSite(x))

        _sitesSelected = New ObservableCollection(Of Site)()

        ' The default view is taken once and sorted by Name, so selected sites display
        ' alphabetically whatever order they are added in.
        If _viewSelected Is Nothing Then
            _viewSelected = CollectionViewSource.GetDefaultView(_sitesSelected)
            _viewSelected.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        End If
        If AssociatedUser IsNot Nothing Then
            _siteOptions = New ObservableCollection(Of Site)(AssociatedUser.EnrolledSites)
        Else
            _siteOptions = New ObservableCollection(Of Site)()
        End If
        ' The filter delegate is attached here, and SiteFilterText only calls Refresh. The view
        ' must exist before the preferred sites are moved below, so the moves go through the
        ' sorted, filtered view.
        If _view Is Nothing Then
            _view = CollectionViewSource.GetDefaultView(_siteOptions)
            _view.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            _view.Filter = New Predicate(Of Object)(AddressOf AvailableSiteFilter)
        End If
        ' The preferred sites move from the available list to the selected list, so no site
        ' appears in both.
        If AssociatedUser IsNot Nothing Then
            For Each item In AssociatedUser.Preferences.PreferredSites
                _siteOptions.Remove(item)
                _sitesSelected.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The single notification channel for all bindings. Most setters raise it only when a user is
    ''' present, except CurrentCulture and SiteFilterText, which always raise it.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
