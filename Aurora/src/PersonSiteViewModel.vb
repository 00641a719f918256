' Adapts one person's enrollment in one site for WPF binding: PersonSiteViewModel tracks the
' person, the site and the person's settings for that site, and exposes one
' PersonSiteOptionalFieldViewModel per optional field of the site as a sorted view. Changes flow
' upward through events: the person's EnrolledSites changes refresh the settings and make every
' field view model look up its value object again, and the site's optional-field list adds or
' removes field view models. The field view models are built lazily on the first read of
' OptionalFields and thrown away whenever Person is reassigned. Each field view model reads and
' writes its value through the parent's Settings.SiteFields, creating the value object on first
' write.
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.HelperClasses

Public Class PersonSiteViewModel
    Implements ComponentModel.INotifyPropertyChanged

    Private _person As Person
    Private _site As Site
    ' This will be from Person.EnrolledSites[Site]
    Private _settings As PersonSettingsBySite

    ''' <summary>
    ''' Not read or written anywhere in these two classes.
    ''' </summary>
    Private _intrusionUsersCompositeCollection As CompositeCollection = New CompositeCollection

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Enrollment events arrive for any site of the person, so only the pair matching this view
    ''' model is reported. The notification is queued on the UI dispatcher rather than raised on the
    ''' calling thread, and it is delivered after this handler returns.
    ''' </summary>
    Private Sub EnrolledInSiteHandler(person As Person, site As Site)
        If Object.Equals(person, _person) AndAlso Object.Equals(site, _site) Then
            Application.Current.Dispatcher.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsEnrolledInSite")), System.Windows.Threading.DispatcherPriority.Normal, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The site is fixed for the life of the object; its OptionalFields must really be an
    ''' MTObservableCollection, or the DirectCast throws here.
    ''' </summary>
    Friend Sub New(site As Site)
        _site = site
        AddHandler DirectCast(_site.OptionalFields, MTObservableCollection(Of OptionalField)).CollectionChanged, AddressOf UpdateSiteOptionalFields
    End Sub

    Private _fieldVMs As MTObservableCollection(Of PersonSiteOptionalFieldViewModel)
    Private Sub UpdateSiteOptionalFields(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' The sender's Parent is compared with this view model's site, so changes to another
        ' site's list are ignored.
        If Not Equals(DirectCast(sender, OptionalFieldList).Parent, Site) Then
            Exit Sub
        End If

        ' Before the first read of OptionalFields there are no field view models to update; the
        ' lazy build will pick up the current fields then.
        If _fieldVMs Is Nothing Then
            'We have not been created yet
            Exit Sub
        End If
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each f In e.NewItems
                    If _fieldVMs IsNot Nothing Then 'We may have been deleted
                        Dim n = New PersonSiteOptionalFieldViewModel(Me, DirectCast(f, OptionalField))
                        AddHandler n.PropertyChanged, AddressOf PSOFVMChanged
                        _fieldVMs.Add(n)
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each f In e.OldItems
                    Dim field As OptionalField = DirectCast(f, OptionalField)
                    ' Field view models are matched to removed fields with Object.Equals; a
                    ' removed field with no view model is skipped.
                    Dim z = _fieldVMs.FirstOrDefault(Function(x) Object.Equals(x.OptionalField, field))
                    If z IsNot Nothing Then
                        With z
                            RemoveHandler .PropertyChanged, AddressOf PSOFVMChanged
                            _fieldVMs.Remove(z)
                        End With
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Reassigning the person unhooks the old person and all field view models, then sets _fieldVMs
    ''' to Nothing so the next read of OptionalFields rebuilds them against the new person's
    ''' settings.
    ''' </summary>
    Friend Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            If _person IsNot Nothing Then
                RemoveHandler _person.PropertyChanged, AddressOf Person_PropertyChanged
                _settings = Nothing
            End If
            If _fieldVMs IsNot Nothing Then
                For Each item In _fieldVMs
                    RemoveHandler item.PropertyChanged, AddressOf PSOFVMChanged
                Next
                _fieldVMs = Nothing
            End If

            _person = value

            If _person IsNot Nothing Then
                AddHandler _person.PropertyChanged, AddressOf Person_PropertyChanged
                AddHandler _person.EnrolledByCredentialInSiteEvent, AddressOf EnrolledInSiteHandler
                ' FirstOrDefault gives Nothing when the person has no settings equal to this site,
                ' and IsEnrolledInSite reads that Nothing as not enrolled.
                _settings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_site))
            End If
            ' All four properties derive from _person, so all are raised; OptionalFields then
            ' hands bindings a freshly built view.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Person"))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsEnrolledInSite"))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFields"))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Settings"))
        End Set
    End Property

    Public ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    Public ReadOnly Property SiteName As String
        Get
            Return _site.DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Enrollment is the presence of settings for this site. Setting it does nothing while no
    ''' person is assigned.
    ''' </summary>
    Public Property IsEnrolledInSite As Boolean
        Get
            Return _settings IsNot Nothing
        End Get
        Set(value As Boolean)
            If _person IsNot Nothing Then
                If value Then
                    _person.EnrollInSite(_site)
                    _settings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_site))
                Else
                    ' _settings is not cleared here; it is refreshed when Person_PropertyChanged
                    ' sees the person's EnrolledSites change.
                    _person.RemoveFromSite(_site)
                End If
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Settings"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only an EnrolledSites change matters, compared without regard to case. It re-reads the
    ''' settings for this site, rebinds every field view model, and reports the enrollment and
    ''' settings as changed.
    ''' </summary>
    Private Sub Person_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName.ToLower = "EnrolledSites".ToLower Then
            Try
                If _person IsNot Nothing AndAlso _person.EnrolledSites IsNot Nothing Then
                    ' Enumeration happens on a ToList snapshot taken under a lock on the
                    ' collection. An InvalidOperationException (for example, the collection
                    ' changed during enumeration) sends control to the retry loop below.
                    SyncLock _person.EnrolledSites
                        Dim list = _person.EnrolledSites.ToList
                        _settings = list.FirstOrDefault(Function(x) x.Equals(_site))
                    End SyncLock
                End If
            Catch ex As InvalidOperationException
                Dim n As Integer = 0
                Dim keepTrying As Boolean = True
                ' Retries the same snapshot; the loop ends when one succeeds or after 500 failed
                ' attempts, leaving _settings as it was in that case.
                While keepTrying And n < 500
                    Try
                        If _person IsNot Nothing AndAlso _person.EnrolledSites IsNot Nothing Then
                            SyncLock _person.EnrolledSites
                                Dim list = _person.EnrolledSites.ToList
                                _settings = list.FirstOrDefault(Function(x) x.Equals(_site))
                            End SyncLock
                            keepTrying = False
                        End If
                    Catch ex2 As InvalidOperationException
                        keepTrying = True
                        n += 1 'Damn. Alright, let's try-try again
                    End Try
                End While
            End Try

            ' A newly enrolled or removed person gains or loses the PersonOptionalField objects
            ' that hold the values, so each field view model must look its own up again.
            If _fieldVMs IsNot Nothing Then
                For Each item In _fieldVMs
                    item.RefreshVMPersonOptionalFieldValue()
                Next
            End If

            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsEnrolledInSite"))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Settings"))
        End If
    End Sub

    Public ReadOnly Property Settings As PersonSettingsBySite
        Get
            Return _settings
        End Get
    End Property

    ''' <summary>
    ''' The view models are built on first read from the site's current fields, each hooked for name
    ''' changes. The default view is sorted by field name.
    ''' </summary>
    Public ReadOnly Property OptionalFields As ListCollectionView
        Get
            If _fieldVMs Is Nothing Then
                _fieldVMs = New MTObservableCollection(Of PersonSiteOptionalFieldViewModel)(From field In _site.OptionalFields Select New PersonSiteOptionalFieldViewModel(Me, field))
                For Each item In _fieldVMs
                    AddHandler item.PropertyChanged, AddressOf PSOFVMChanged
                Next
                CollectionViewSource.GetDefaultView(_fieldVMs).SortDescriptions.Add(New ComponentModel.SortDescription("OptionalFieldName", ComponentModel.ListSortDirection.Ascending))
            End If
            ' GetDefaultView returns the same view for the same collection, so the sort added
            ' above stays in effect on later reads.
            Return CollectionViewSource.GetDefaultView(_fieldVMs)
        End Get
    End Property

    ''' <summary>
    ''' A renamed field would keep its old position in the sorted view. EditItem followed by
    ''' CommitEdit makes the view place that one item again. Reading OptionalFields here builds the
    ''' view models if they were dropped.
    ''' </summary>
    Private Sub PSOFVMChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "OptionalFieldName" Then
            With DirectCast(OptionalFields, ComponentModel.IEditableCollectionView)
                .EditItem(sender)
                .CommitEdit()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Detaches from the person and the field view models without clearing any state, so
    ''' AddPersonPropertyChangedListeners can attach again later.
    ''' </summary>
    Friend Sub RemovePersonPropertyChangedListeners()
        If _person IsNot Nothing Then
            RemoveHandler _person.PropertyChanged, AddressOf Person_PropertyChanged
        End If
        If _fieldVMs IsNot Nothing Then
            For Each item In _fieldVMs
                RemoveHandler item.PropertyChanged, AddressOf PSOFVMChanged
            Next
        End If
    End Sub

    Friend Sub AddPersonPropertyChangedListeners()
        If _person IsNot Nothing Then
            AddHandler _person.PropertyChanged, AddressOf Person_PropertyChanged
            AddHandler _person.EnrolledByCredentialInSiteEvent, AddressOf EnrolledInSiteHandler
            ' Settings are read again because enrollment may have changed while the handlers were
            ' detached.
            _settings = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_site))
        End If
    End Sub

    ''' <summary>
    ''' Replays the EnrolledSites path by hand, for callers that know the enrollment changed without
    ''' the person raising the event.
    ''' </summary>
    Friend Sub RaiseEnrolledSitesChanged()
        Person_PropertyChanged(_person, New ComponentModel.PropertyChangedEventArgs("EnrolledSites"))
    End Sub
End Class

''' <summary>
''' Binds one optional field of the parent's site to this person's value for it. The value lives in
''' a PersonOptionalField found in the parent's Settings.SiteFields, which exists only while the
''' person is enrolled and has a value. Events from the field, the value object and the SiteFields
''' list are all turned into this object's own PropertyChanged.
''' </summary>
Public Class PersonSiteOptionalFieldViewModel
    Implements ComponentModel.INotifyPropertyChanged

    Private _parent As PersonSiteViewModel
    Private _optionalField As OptionalField
    Private _personOptionalField As PersonOptionalField

    ''' <summary>
    ''' Stays Nothing until GetExistingValues fills it.
    ''' </summary>
    Private _existingOptionalFieldValues As List(Of Object)

    Friend Sub New(parent As PersonSiteViewModel, optionalField As OptionalField)
        _parent = parent
        _optionalField = optionalField
        _existingOptionalFieldValues = Nothing

        AddHandler _optionalField.PropertyChanged, AddressOf OptionalField_PropertyChangedHandler
        ' Without settings there is no SiteFields list to watch; RefreshVMPersonOptionalFieldValue
        ' attaches once settings appear.
        If _parent.Settings IsNot Nothing Then ' This will be set when the "site assignment" is set. If the Person has not been set yet, then this will be nothing
            AddHandler _parent.Settings.SiteFields.CollectionChanged, AddressOf PersonSettingsBySiteOptionalFieldListChangedHandler
        End If
        ' Looked up through the PersonOptionalField property, so it is Nothing when the person has
        ' no settings or no value for this field yet.
        _personOptionalField = PersonOptionalField
        If _personOptionalField IsNot Nothing Then
            AddHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldValueChangedHandler
        End If
    End Sub

    Friend ReadOnly Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
    End Property

    Friend ReadOnly Property Site As Site
        Get
            Return _parent.Site
        End Get
    End Property

    Friend ReadOnly Property Person As Person
        Get
            Return _parent.Person
        End Get
    End Property

    Public ReadOnly Property OptionalFieldName As String
        Get
            Return _optionalField.Name
        End Get
    End Property

    ''' <summary>
    ''' Reads give Nothing while no value object exists.
    ''' </summary>
    Public Property OptionalFieldValue As Object
        Get
            If _personOptionalField Is Nothing Then
                Return Nothing
            Else
                Return _personOptionalField.Value
            End If
        End Get
        Set(value As Object)
            ' The first write creates the value object through SiteFields.Create. This reads
            ' _parent.Settings, so writes need the person to be enrolled in the site.
            If _personOptionalField Is Nothing Then
                _personOptionalField = _parent.Settings.SiteFields.Create(_optionalField)
            End If
            _personOptionalField.Value = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
        End Set
    End Property

    Friend ReadOnly Property PersonOptionalField As PersonOptionalField
        Get
            If _parent.Settings Is Nothing Then
                Return Nothing
            Else
                Return _parent.Settings.SiteFields.GetPersonOptionalField(_optionalField)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any change on the field, whatever its name, is reported as a name change, which makes the
    ''' parent place this item again in its sorted view.
    ''' </summary>
    Private Sub OptionalField_PropertyChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFieldName"))
    End Sub

    Private Sub PersonOptionalFieldValueChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
    End Sub

    ' These last two are for the Person being ADDED or DELETED from a site, which instantiates or removes the PersonOptionalField instance, which is the type of 
    ' object that contains the value we're interested in.
    Friend Sub RefreshVMPersonOptionalFieldValue()
        ' The old value object and the old settings list are unhooked first so that later events
        ' from them no longer reach this object.
        If _personOptionalField IsNot Nothing Then
            RemoveHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldValueChangedHandler
        End If
        If _parent.Settings IsNot Nothing Then ' This will be set when the "site assignment" is set. If the Person has not been set yet, then this will be nothing
            RemoveHandler _parent.Settings.SiteFields.CollectionChanged, AddressOf PersonSettingsBySiteOptionalFieldListChangedHandler
        End If
        ' The lookup goes through the parent's current Settings, which Person_PropertyChanged has
        ' just refreshed.
        Dim pof = PersonOptionalField
        If pof IsNot Nothing Then
            _personOptionalField = pof
            AddHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldValueChangedHandler
        Else
            ' A person removed from the site has no value object any more, so the old one is
            ' dropped rather than kept showing and taking writes.
            _personOptionalField = Nothing
        End If
        If _parent.Settings IsNot Nothing Then ' This will be set when the "site assignment" is set. If the Person has not been set yet, then this will be nothing
            AddHandler _parent.Settings.SiteFields.CollectionChanged, AddressOf PersonSettingsBySiteOptionalFieldListChangedHandler
        End If
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
    End Sub


    ''' <summary>
    ''' Tracks value objects being created or dropped in the person's SiteFields list. Only the
    ''' first new or old item of each event is examined, and it must match this person, site and
    ''' field by reference.
    ''' </summary>
    Private Sub PersonSettingsBySiteOptionalFieldListChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                Dim pof As PersonOptionalField = CType(e.NewItems(0), PersonOptionalField)
                If pof.Person Is _parent.Person AndAlso pof.Site Is _parent.Site AndAlso pof.OptionalField Is _optionalField Then
                    _personOptionalField = pof
                    AddHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldValueChangedHandler
                    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
                End If
            Case Specialized.NotifyCollectionChangedAction.Remove
                Dim pof As PersonOptionalField = CType(e.OldItems(0), PersonOptionalField)
                If pof.Person Is _parent.Person AndAlso pof.Site Is _parent.Site AndAlso pof.OptionalField Is _optionalField Then
                    RemoveHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldValueChangedHandler
                    _personOptionalField = Nothing
                    ' Together with the next line, this raises OptionalFieldValue twice; both lead
                    ' bindings to read Nothing.
                    PersonOptionalFieldValueChangedHandler(Me, Nothing)
                    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
                End If
            ' A reset is treated as the list being cleared only when it is now empty; a reset that
            ' leaves items keeps the current value object.
            Case Specialized.NotifyCollectionChangedAction.Reset
                Dim pofl As PersonOptionalFieldList = DirectCast(sender, PersonOptionalFieldList)
                If pofl IsNot Nothing AndAlso pofl.Count = 0 Then
                    If _personOptionalField IsNot Nothing Then
                        RemoveHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldValueChangedHandler
                        _personOptionalField = Nothing
                    End If
                    PersonOptionalFieldValueChangedHandler(Me, Nothing)
                    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OptionalFieldValue"))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Nothing until GetExistingValues has run.
    ''' </summary>
    Public ReadOnly Property ExistingValues As List(Of Object)
        Get
            Return _existingOptionalFieldValues
        End Get
    End Property

    ''' <summary>
    ''' The values for this field and site are loaded once. Later calls do nothing unless the loaded
    ''' list was Nothing, and listeners are told when ExistingValues changes.
    ''' </summary>
    Friend Sub GetExistingValues()
        If _existingOptionalFieldValues Is Nothing Then
            _existingOptionalFieldValues = Valvivio.PersonOptionalField.GetExistingValues(_optionalField, _parent.Site)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("ExistingValues"))
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
