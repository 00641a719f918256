' Two WPF view models over a Person. PreviewOptionalFieldViewModel shows and edits one optional
' field value for a cardholder. A field with no Site is read from the person's CommonFields; a
' field with a Site is read from the SiteFields of the matching enrolled-site entry. It subscribes
' to the person, to that field collection and to the field item, and re-raises "Value" and
' "IsEnabled" so bindings refresh. PersonTransactionViewModel creates a TransactionList for the
' person the first time Transactions is read, disposes it when the person changes, and passes Live
' and IncludeNotFoundTransactions through to it.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Data

Public Class PreviewOptionalFieldViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Value dereferences this without a null check, so Person must be set before Value is read or
    ''' written; the PreviewOptionalField constructor leaves it Nothing.
    ''' </summary>
    Private _person As Person

    Private _previewOptionalField As PreviewOptionalField

    ''' <summary>
    ''' Filled once by GetExistingValues and then kept; it stays Nothing until that method runs.
    ''' </summary>
    Private _existingOptionalFieldValues As List(Of Object)

    ''' <summary>
    ''' The SiteFields collection currently hooked for CollectionChanged, kept so
    ''' Person_PropertyChanged can unhook it when EnrolledSites changes; only the setter and that
    ''' handler assign it, and only for site fields.
    ''' </summary>
    Private _siteFields As PersonOptionalFieldList

    Public ReadOnly Property IsEnabled As Boolean
        Get
            Dim enabled = False
            ' Three outcomes: a non-global field with a Site depends on the two checks below; a
            ' global field is always enabled; a non-global field with no Site stays False. For
            ' example, a non-global field for a site the person has no settings for gives False,
            ' whatever the principal's sites are.
            If Not _previewOptionalField.OptionalField.IsGlobal And Not _previewOptionalField.Site Is Nothing Then
                ' A site field is enabled only when the cardholder has settings for that site
                ' and the current principal's site list contains it. The cast requires the
                ' thread principal to be a ValvivioPrincipal.
                enabled = (_person.HasSettingsForSite(_previewOptionalField.Site)) AndAlso CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(_previewOptionalField.Site)
            ElseIf _previewOptionalField.OptionalField.IsGlobal Then
                enabled = True
            End If
            Return enabled
        End Get
    End Property
    Friend Sub New(previewOptionalField As PreviewOptionalField)
        _previewOptionalField = previewOptionalField
    End Sub
    ''' <summary>
    ''' Builds a common (siteless) preview field and appends it to the current principal's preview
    ''' preferences. _previewOptionalField must be assigned before Person, because the Person setter
    ''' reads its Site to choose which collection to hook.
    ''' </summary>
    Friend Sub New(personOptionalFieldVM As PersonOptionalFieldViewModel)
        _previewOptionalField = New PreviewOptionalField(personOptionalFieldVM.OptionalField)
        Me.Person = personOptionalFieldVM.Person
        CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.Add(_previewOptionalField)
    End Sub
    ''' <summary>
    ''' Same as the previous constructor, but for a field tied to the given site, so the Person
    ''' setter hooks that site's SiteFields instead of CommonFields.
    ''' </summary>
    Friend Sub New(personSiteOptionalFieldVM As PersonSiteOptionalFieldViewModel)
        _previewOptionalField = New PreviewOptionalField(personSiteOptionalFieldVM.OptionalField, personSiteOptionalFieldVM.Site)
        Me.Person = personSiteOptionalFieldVM.Person
        CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.Add(_previewOptionalField)
    End Sub
    Friend Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            ' Detach from the old person first, walking the same path used when attaching, so the
            ' old person's objects stop raising events into this view model. RemoveHandler on a
            ' handler that was never added has no effect.
            If Not _person Is Nothing Then
                If _previewOptionalField.Site Is Nothing Then
                    RemoveHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                    Dim personOptionalField = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                    If Not personOptionalField Is Nothing Then
                        RemoveHandler personOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                    End If
                Else
                    ' The enrolled-site entry is found by calling Equals on each EnrolledSites
                    ' element with the Site; if none matches, there is nothing to detach.
                    Dim personSettings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                    If Not personSettings Is Nothing Then
                        RemoveHandler personSettings.SiteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                        Dim personOptionalField = personSettings.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                        If Not personOptionalField Is Nothing Then
                            RemoveHandler personOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                        End If
                    End If
                End If
                ' The person-level handler is attached for both field kinds, so it is removed for
                ' both.
                RemoveHandler _person.PropertyChanged, AddressOf Person_PropertyChanged
            End If
            _person = value
            If Not _person Is Nothing Then
                AddHandler _person.PropertyChanged, AddressOf Person_PropertyChanged
                If _previewOptionalField.Site Is Nothing Then
                    ' Unlike the detach path, attaching guards against a Nothing CommonFields,
                    ' EnrolledSites or SiteFields, and hooks nothing when one is missing.
                    If Not _person.CommonFields Is Nothing Then
                        AddHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                        Dim personOptionalField = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                        If Not personOptionalField Is Nothing Then
                            AddHandler personOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                        End If
                    End If
                Else
                    If Not _person.EnrolledSites Is Nothing Then
                        Dim personSettings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                        If Not personSettings Is Nothing Then
                            If Not personSettings.SiteFields Is Nothing Then
                                AddHandler personSettings.SiteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                                ' Remembered so the EnrolledSites handler can later unhook this
                                ' exact collection, even after the person's site list has been
                                ' replaced.
                                _siteFields = personSettings.SiteFields
                                Dim personOptionalField = personSettings.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                                If Not personOptionalField Is Nothing Then
                                    AddHandler personOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Both notifications are raised on every assignment, including Nothing or the same
            ' person, so bindings re-read Value and IsEnabled.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
        End Set
    End Property

    Friend ReadOnly Property OptionalField As OptionalField
        Get
            Return _previewOptionalField.OptionalField
        End Get
    End Property
    Public ReadOnly Property OptionalFieldName As String
        Get
            Return _previewOptionalField.OptionalField.Name
        End Get
    End Property
    Friend ReadOnly Property Site As Site
        Get
            Return _previewOptionalField.Site
        End Get
    End Property
    Public ReadOnly Property SiteName As String
        Get
            ' A common field has no site and yields Nothing, not an empty string.
            Return If(_previewOptionalField.Site Is Nothing, Nothing, _previewOptionalField.Site.Name)
        End Get
    End Property
    ''' <summary>
    ''' Resolves the field the same way as the Person setter. It returns String.Empty when the
    ''' person has no entry for the field, or is not enrolled at the field's site.
    ''' </summary>
    Public Property Value As String
        Get
            Dim personOptionalField As PersonOptionalField
            If _previewOptionalField.Site Is Nothing Then
                personOptionalField = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
            Else
                Dim personSettings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                personOptionalField = If(personSettings Is Nothing, Nothing, personSettings.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField))
            End If
            Return If(personOptionalField Is Nothing, String.Empty, personOptionalField.Value)
        End Get
        Set(value As String)
            ' Creates the person's field entry on first write. For a site field where the person
            ' is not enrolled at that site, nothing is found or created, and the value is dropped
            ' without error.
            Dim personOptionalField As PersonOptionalField = Nothing
            If _previewOptionalField.Site Is Nothing Then
                personOptionalField = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                If personOptionalField Is Nothing Then
                    personOptionalField = _person.CommonFields.Create(_previewOptionalField.OptionalField)
                End If
            Else
                Dim personSettings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                If Not personSettings Is Nothing Then
                    personOptionalField = personSettings.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                    If personOptionalField Is Nothing Then
                        personOptionalField = personSettings.SiteFields.Create(_previewOptionalField.OptionalField)
                    End If
                End If
            End If
            If Not personOptionalField Is Nothing Then
                personOptionalField.Value = value
            End If
        End Set
    End Property
    Friend ReadOnly Property PreviewOptionalField As PreviewOptionalField
        Get
            Return _previewOptionalField
        End Get
    End Property
    ''' <summary>
    ''' Relays only the item's Value changes; other property names are ignored.
    ''' </summary>
    Private Sub PersonOptionalField_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Value"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Select
    End Sub
    ''' <summary>
    ''' Only the first element of NewItems or OldItems is used, and the handler is attached to
    ''' whatever item is added, whichever optional field it holds. An Add raises "Value" so a newly
    ''' created entry shows at once.
    ''' </summary>
    Private Sub PersonOptionalField_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            Dim personOptionalField As PersonOptionalField = CType(e.NewItems(0), PersonOptionalField)
            AddHandler personOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            Dim personOptionalField As PersonOptionalField = CType(e.OldItems(0), PersonOptionalField)
            RemoveHandler personOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
        ElseIf e.Action = NotifyCollectionChangedAction.Reset Then
            If Not _previewOptionalField.OptionalField.IsGlobal Then
                If Not Me.IsEnabled Then      'no access to site -- cleared
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' When EnrolledSites changes, the cached _siteFields may belong to a replaced list. The
    ''' handler unhooks it, then looks the site up again in the new list.
    ''' </summary>
    Private Sub Person_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "EnrolledSites"
                If Not _siteFields Is Nothing Then
                    RemoveHandler _siteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                    Dim oldField = _siteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                    If Not oldField Is Nothing Then RemoveHandler oldField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                    _siteFields = Nothing
                End If
                ' Re-attaches only for site fields whose person still has an enrolled-site entry
                ' with a SiteFields collection; otherwise _siteFields stays Nothing.
                If Not _person Is Nothing AndAlso Not _person.EnrolledSites Is Nothing AndAlso Not _previewOptionalField.Site Is Nothing Then
                    Dim personSettings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                    If Not personSettings Is Nothing AndAlso Not personSettings.SiteFields Is Nothing Then
                        AddHandler personSettings.SiteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                        _siteFields = personSettings.SiteFields
                        Dim personOptionalField = personSettings.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                        If Not personOptionalField Is Nothing Then
                            AddHandler personOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                        End If
                    End If
                End If
                ' Global fields do not depend on site enrolment, so no notification is raised for
                ' them.
                If Not _previewOptionalField.OptionalField.IsGlobal Then
                    'sites changed so the current value may or may not be enabled
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
                End If
        End Select
    End Sub

    Public ReadOnly Property ExistingValues As List(Of Object)
        Get
            Return _existingOptionalFieldValues
        End Get
    End Property
    ''' <summary>
    ''' Loads the values once, per field and, for site fields, per site. Later calls do nothing, so
    ''' the list is never refreshed for this instance.
    ''' </summary>
    Friend Sub GetExistingValues()
        If _existingOptionalFieldValues Is Nothing Then
            If _previewOptionalField.Site Is Nothing Then
                _existingOptionalFieldValues = PersonOptionalField.GetExistingValues(_previewOptionalField.OptionalField)
            Else
                _existingOptionalFieldValues = PersonOptionalField.GetExistingValues(_previewOptionalField.OptionalField, _previewOptionalField.Site)
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExistingValues"))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
''' <summary>
''' Exposes a person's transactions as a sorted collection view with live and refresh controls.
''' </summary>
Public Class PersonTransactionViewModel
    Implements INotifyPropertyChanged

    Private _person As Person
    ''' <summary>
    ''' Created lazily by the Transactions getter and disposed whenever Person changes to a
    ''' different object.
    ''' </summary>
    Private _transactions As TransactionList
    ''' <summary>
    ''' Kept separately so a list created later starts in the chosen mode.
    ''' </summary>
    Private _live As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            ' Reference comparison: reassigning the same person keeps the current list, while a
            ' different person disposes it. Raising "Transactions" makes bindings re-read that
            ' property, which builds a new list.
            If Not _person Is value Then
                If Not _transactions Is Nothing Then
                    _transactions.Dispose()
                    _transactions = Nothing
                End If
                _person = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Person"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Transactions"))
            End If
        End Set
    End Property
    Public ReadOnly Property Transactions As ICollectionView
        Get
            ' Building the list inside the getter raises "Transactions" again, and also
            ' "LastRefresh" and "IncludeNotFoundTransactions", which stay at their defaults until
            ' a list exists.
            If _transactions Is Nothing Then
                _transactions = New TransactionList(_person)
                _transactions.OnlineTransactions(Live)
                AddHandler _transactions.PropertyChanged, AddressOf TransactionsPropertyChanged
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Transactions"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LastRefresh"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeNotFoundTransactions"))
                ' WPF's CollectionViewSource returns the same default view for the same source
                ' object, so the date-descending sort added here, once per list, persists for the
                ' return below.
                Dim dataView = CollectionViewSource.GetDefaultView(_transactions)
                dataView.SortDescriptions.Add(New SortDescription("Date", ListSortDirection.Descending))
            End If
            Return CollectionViewSource.GetDefaultView(_transactions)
        End Get
    End Property
    Public Property Live As Boolean
        Get
            Return _live
        End Get
        Set(value As Boolean)
            ' The flag is stored even when no list exists yet, and is applied when the
            ' Transactions getter creates one.
            _live = value
            If Not _transactions Is Nothing Then
                _transactions.OnlineTransactions(value)
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Live"))
        End Set
    End Property
    ''' <summary>
    ''' The getter reports False until a list exists. The setter writes to _transactions directly,
    ''' so Transactions must be read before this is set.
    ''' </summary>
    Public Property IncludeNotFoundTransactions As Boolean
        Get
            Return If(_transactions Is Nothing, False, _transactions.IncludeNotFoundTransactions)
        End Get
        Set(value As Boolean)
            _transactions.IncludeNotFoundTransactions = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeNotFoundTransactions"))
        End Set
    End Property
    ''' <summary>
    ''' DateTime.MinValue stands for "no list yet". Later changes arrive through
    ''' TransactionsPropertyChanged.
    ''' </summary>
    Public ReadOnly Property LastRefresh As DateTime
        Get
            Return If(_transactions Is Nothing, DateTime.MinValue, _transactions.LastRefresh)
        End Get
    End Property
    ''' <summary>
    ''' Only the list's LastRefresh change is forwarded; its other notifications are not.
    ''' </summary>
    Private Sub TransactionsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "LastRefresh"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LastRefresh"))
        End Select
    End Sub
    ''' <summary>
    ''' Does nothing before Transactions has been read, because there is no list to refresh.
    ''' </summary>
    Public Sub Refresh()
        If Not _transactions Is Nothing Then
            _transactions.Refresh(False)
        End If
    End Sub
End Class
