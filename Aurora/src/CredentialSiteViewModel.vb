' Exposes one credential's settings for one site as bindable properties, for a WPF view. The site
' is fixed at construction. The credential is assigned later, and the class looks up the matching
' CredentialSettingsBySite entry in the credential's SettingsBySite. Every getter reads through
' that entry and treats one marked for deletion as absent. The class subscribes to PropertyChanged
' on the credential, on the current settings entry and on each site group, and re-raises its own
' PropertyChanged for whichever derived properties depend on the change. Each path that changes
' the credential or its settings ends with RefreshEncodingDetails, so values computed from the
' card number and format are re-announced as well.
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Threading

Public Class CredentialSiteViewModel
    Implements System.ComponentModel.INotifyPropertyChanged, IEquatable(Of Object)

    ''' <summary>
    ''' Every settings lookup matches against this site, and it never changes after construction.
    ''' </summary>
    Private _site As Site
    Private _credential As Credential
    ''' <summary>
    ''' The settings entry for _site taken from the credential, or Nothing when there is no
    ''' credential or no entry. The Credential and CredentialSettingsBySite setters and
    ''' Credential_PropertyChanged detach the settings handler from the old instance before they
    ''' replace it.
    ''' </summary>
    Private _credentialSiteSettings As CredentialSettingsBySite
    ''' <summary>
    ''' Makes sure the group subscriptions in ActiveGroups are added only on the first read and not
    ''' on every read.
    ''' </summary>
    Private _groupsLoaded As Boolean

#Region "Initialization"

    ''' <summary>
    ''' Only the site is known at this point, so every settings getter returns Nothing or False
    ''' until Credential is assigned.
    ''' </summary>
    Friend Sub New(site As Site)
        _site = site
        _groupsLoaded = False
    End Sub
#End Region

#Region "Properties"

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

#Region "Credential Properties"

    Public ReadOnly Property ActiveGroups As ICollectionView
        Get
            ' The subscriptions are made lazily, on the first read of this property, not in the
            ' constructor.
            If _groupsLoaded = False Then
                For Each siteGroup As Group In _site.Groups
                    AddHandler siteGroup.PropertyChanged, AddressOf Me.Group_PropertyChangedHandler
                Next
                ' The handler is attached to GroupSiteViewModel by type name, so it subscribes to
                ' a Shared event that is raised for every instance.
                AddHandler GroupSiteViewModel.InactiveGroupChange, AddressOf Me.InactiveGroupChange
                _groupsLoaded = True
            End If
            ' A group is listed if it is active, or if it is inactive but still assigned, so a
            ' deactivated group that is still assigned stays visible. The query object is new on
            ' each read, so the default view, its GroupSiteViewModel wrappers and its sorts are
            ' all built again each time.
            Dim result = CollectionViewSource.GetDefaultView(From siteGroup In _site.Groups Where siteGroup.Active Or (AssignedGroups IsNot Nothing AndAlso AssignedGroups.Contains(siteGroup)) Select New GroupSiteViewModel(Me, siteGroup))
            ' Assigned groups come first, then all groups are sorted by name. The sort names refer
            ' to GroupSiteViewModel properties.
            result.SortDescriptions.Add(New SortDescription("IsAssigned", ListSortDirection.Descending))
            result.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            Return result
        End Get
    End Property

    Friend Property Credential As Credential
        Get
            Return _credential
        End Get
        Set(value As Credential)
            ' The handlers are detached before the switch, so the old credential and its settings
            ' can no longer raise events through this view model.
            If _credential IsNot Nothing Then
                RemoveHandler _credential.PropertyChanged, AddressOf Me.Credential_PropertyChanged
            End If

            If _credentialSiteSettings IsNot Nothing Then
                RemoveHandler _credentialSiteSettings.PropertyChanged, AddressOf Me.CredentialSettingsBySite_PropertyChangedHandler
            End If

            _credential = value

            If _credential Is Nothing Then
                _credentialSiteSettings = Nothing
            Else
                AddHandler _credential.PropertyChanged, AddressOf Me.Credential_PropertyChanged
                ' The match uses the settings entry's own Equals against a Site, not reference
                ' equality with _site.
                _credentialSiteSettings = _credential.SettingsBySite.FirstOrDefault(Function(x) x.Equals(_site))

                If _credentialSiteSettings IsNot Nothing Then
                    AddHandler _credentialSiteSettings.PropertyChanged, AddressOf Me.CredentialSettingsBySite_PropertyChangedHandler
                End If
            End If

            ' Every property that reads the credential or its settings is announced, because all
            ' of them may have changed with the new credential.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Credential)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CredentialNumber)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEnrolled)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ActiveGroups)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsTemporary)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidFrom)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidTo)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LimitedUses)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OriginalLimitedUses)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemporaryGroup)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AssignedGroups)))

            RefreshEncodingDetails()
        End Set
    End Property


    Friend Property CredentialSettingsBySite As CredentialSettingsBySite
        Get
            Return _credentialSiteSettings
        End Get
        Set(value As CredentialSettingsBySite)
            ' Set when settings were copied to this site (PersonPage's copy to sites): the view
            ' model follows the given settings and re-announces everything read from them.
            If _credentialSiteSettings IsNot Nothing Then
                RemoveHandler _credentialSiteSettings.PropertyChanged, AddressOf Me.CredentialSettingsBySite_PropertyChangedHandler
            End If
            _credentialSiteSettings = value
            If _credentialSiteSettings IsNot Nothing Then
                AddHandler _credentialSiteSettings.PropertyChanged, AddressOf Me.CredentialSettingsBySite_PropertyChangedHandler
            End If
            ' An empty property name tells WPF bindings that all properties of this object
            ' changed.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
            RefreshEncodingDetails()
        End Set
    End Property

    Private Sub Credential_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only two credential changes are handled: SettingsBySite swaps the settings entry, and
        ' CardNumber changes the number and its encoding details. All other property names are
        ' ignored.
        If e.PropertyName = NameOf(Credential.SettingsBySite) Then
            If _credentialSiteSettings IsNot Nothing Then
                RemoveHandler _credentialSiteSettings.PropertyChanged, AddressOf Me.CredentialSettingsBySite_PropertyChangedHandler
            End If

            Try
                ' The settings are copied with ToList before the search. The catch handles
                ' InvalidOperationException, which enumeration throws when the collection is
                ' modified during it.
                Dim innerSettings = If(_credential Is Nothing OrElse _credential.SettingsBySite Is Nothing, Nothing, _credential.SettingsBySite.ToList)
                _credentialSiteSettings = If(innerSettings Is Nothing, Nothing, innerSettings.FirstOrDefault(Function(x) x.Equals(_site)))

                If _credentialSiteSettings IsNot Nothing Then
                    AddHandler _credentialSiteSettings.PropertyChanged, AddressOf Me.CredentialSettingsBySite_PropertyChangedHandler
                End If
            Catch ex As System.InvalidOperationException
                ' Retries the same lookup up to 500 times with no delay between attempts, and
                ' stops at the first attempt that completes.
                Dim keepTrying As Boolean = True
                Dim Iterations As Integer = 0

                While keepTrying And Iterations < 500
                    Try
                        Dim innerSettings = If(_credential Is Nothing OrElse _credential.SettingsBySite Is Nothing, Nothing, _credential.SettingsBySite.ToList)
                        _credentialSiteSettings = If(innerSettings Is Nothing, Nothing, innerSettings.FirstOrDefault(Function(x) x.Equals(_site)))

                        If _credentialSiteSettings IsNot Nothing Then
                            AddHandler _credentialSiteSettings.PropertyChanged, AddressOf Me.CredentialSettingsBySite_PropertyChangedHandler
                        End If

                        keepTrying = False
                    Catch x As System.InvalidOperationException
                        keepTrying = True
                        Iterations += 1
                    End Try
                End While
            End Try


            ' CredentialNumber is not raised here, because only the settings changed, not the card
            ' number.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEnrolled)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ActiveGroups)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsTemporary)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidFrom)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidTo)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LimitedUses)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OriginalLimitedUses)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemporaryGroup)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AssignedGroups)))
            RefreshEncodingDetails()
        ElseIf e.PropertyName = NameOf(Credential.CardNumber) Then
            ' A new card number also changes the issue code, the last encoded date and the room
            ' parsing, so the encoding details are refreshed too.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CredentialNumber)))
            RefreshEncodingDetails()
        End If
    End Sub

    Public ReadOnly Property CredentialNumber As String
        Get
            ' Returns Nothing when there is no credential.
            Return If(_credential Is Nothing, Nothing, _credential.CardNumber)
        End Get
    End Property

    ''' <summary>
    ''' Returns the same object as CredentialSettingsBySite, but read-only. The IsEnrolled setter
    ''' raises a change for this name.
    ''' </summary>
    Friend ReadOnly Property Settings As CredentialSettingsBySite
        Get
            Return _credentialSiteSettings
        End Get
    End Property

    Public Property ValidFrom() As Date?
        Get
            ' Settings that are marked for deletion count as not enrolled, so the getter hides
            ' their date.
            If _credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False Then
                Return _credentialSiteSettings.ValidFrom
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date?)
            ' The value is written even when the settings are marked for deletion, and it is
            ' dropped when there are none. No event is raised here, because the settings report
            ' the change through CredentialSettingsBySite_PropertyChangedHandler.
            If _credentialSiteSettings IsNot Nothing Then
                _credentialSiteSettings.ValidFrom = value
            End If
        End Set
    End Property

    Public Property ValidTo() As Date?
        Get
            If _credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False Then
                Return _credentialSiteSettings.ValidTo
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date?)
            If _credentialSiteSettings IsNot Nothing Then
                _credentialSiteSettings.ValidTo = value
            End If
        End Set
    End Property

    Public Property LimitedUses As UInteger?
        Get
            ' The settings store an Integer?, and the view model exposes it as UInteger?. For
            ' example, a stored 3 reads as 3, and a stored Nothing, missing settings or deleted
            ' settings all read as Nothing.
            Dim uses As Integer? = If(_credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False, _credentialSiteSettings.LimitedUses, Nothing)
            Return If(uses.HasValue = False, CType(Nothing, UInteger?), CUInt(uses.Value))
        End Get
        Set(value As UInteger?)
            If _credentialSiteSettings IsNot Nothing Then
                ' The conversion runs the other way on write: 3 is stored as the Integer 3, and
                ' Nothing stays Nothing.
                _credentialSiteSettings.LimitedUses = If(value.HasValue = False, CType(Nothing, Integer?), CInt(value.Value))
            End If
        End Set
    End Property

    Public ReadOnly Property OriginalLimitedUses As UInteger?
        Get
            If _credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False Then
                Return _credentialSiteSettings.OriginalLimitedUses
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property IsEnrolled As Boolean
        Get
            ' Enrolled means a settings entry exists for this site and is not marked for deletion.
            Return _credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False
        End Get
        Set(value As Boolean)
            ' Enrolling only adds the credential when it has no live settings for this site, so
            ' setting True twice does not add it twice. Both branches do nothing without a credential.
            If value = True Then
                If _credential IsNot Nothing AndAlso (_credentialSiteSettings Is Nothing OrElse _credentialSiteSettings.MarkedForDeletion = True) Then
                    _credential.AddToSite(_site)
                End If
            ElseIf _credential IsNot Nothing Then
                _credential.RemoveFromSite(_site)
            End If

            ' _credentialSiteSettings is not read again here. It changes only in
            ' Credential_PropertyChanged when the credential reports a SettingsBySite change, or
            ' through the settings' own MarkedForDeletion event.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEnrolled)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CredentialSiteViewModel.Settings)))

            RefreshEncodingDetails()
        End Set
    End Property

    Public Property IsTemporary As Boolean
        Get
            Return _credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False AndAlso _credentialSiteSettings.IsTemporary
        End Get
        Set(value As Boolean)
            If _credentialSiteSettings IsNot Nothing Then
                _credentialSiteSettings.IsTemporary = value
            End If
        End Set
    End Property

    Public Property TemporaryGroup As Group
        Get
            ' Returns Nothing when there are no settings or when they are marked for deletion,
            ' like the other settings getters.
            Return If(_credentialSiteSettings Is Nothing OrElse _credentialSiteSettings.MarkedForDeletion = True, Nothing, _credentialSiteSettings.TemporaryGroup)
        End Get
        Set(value As Group)
            If _credentialSiteSettings IsNot Nothing Then
                _credentialSiteSettings.TemporaryGroup = value
            End If
        End Set
    End Property

    Public ReadOnly Property CardFormat As CardFormat
        Get
            ' Nothing when there is no credential. The value is re-announced by
            ' RefreshEncodingDetails.
            Return If(_credential IsNot Nothing, _credential.CardFormat, Nothing)
        End Get
    End Property

    Public ReadOnly Property IssueCode As Integer
        Get
            ' -1 means no code is available: there is no credential, BestNumber is empty, or there
            ' are no settings and CardNumber is empty.
            If _credential IsNot Nothing AndAlso String.IsNullOrEmpty(_credential.BestNumber) = False Then
                If _credentialSiteSettings Is Nothing Then
                    If _credential IsNot Nothing AndAlso String.IsNullOrEmpty(_credential.CardNumber) = False Then
                        ' Without settings, the code is looked up from the card number and site
                        ' ID, so a credential that is not enrolled can still show one.
                        Return CredentialSettingsBySite.GetIssueCode(_credential.CardNumber, Me.Site.ID)
                    End If
                Else
                    ' With settings, the stored code is returned even if the settings are marked
                    ' for deletion.
                    Return _credentialSiteSettings.IssueCode
                End If
            End If

            Return -1
        End Get
    End Property

    Public ReadOnly Property LastEncoded As Date?
        Get
            ' Follows the same cases as IssueCode, but returns Nothing where IssueCode returns -1.
            If _credential IsNot Nothing AndAlso String.IsNullOrEmpty(_credential.BestNumber) = False Then
                If _credentialSiteSettings Is Nothing Then
                    If _credential IsNot Nothing AndAlso String.IsNullOrEmpty(_credential.CardNumber) = False AndAlso String.IsNullOrEmpty(_credential.BestNumber) = False Then
                        Return CredentialSettingsBySite.GetLastEncodedDate(_credential.CardNumber, Me.Site.ID)
                    End If
                Else
                    Return _credentialSiteSettings.LastEncoded
                End If
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Re-announces every value derived from the card number, card format or site settings. Each
    ''' change path in this class calls it last, so bindings to these values stay current.
    ''' </summary>
    Public Sub RefreshEncodingDetails()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IssueCode)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LastEncoded)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CardFormat)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EnablePresent2DoorToggle)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EnableDeadboltOverride)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AssignedToRooms)))
    End Sub

    Public Property EnablePresent2DoorToggle As Boolean
        Get
            ' False unless live, non-deleted settings have the flag set.
            Return _credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False AndAlso _credentialSiteSettings.EnablePresent2DoorToggle
        End Get
        Set(value As Boolean)
            If _credentialSiteSettings IsNot Nothing Then
                ' Like the other setters, this writes through and relies on the settings' own
                ' change event for notification.
                _credentialSiteSettings.EnablePresent2DoorToggle = value
            End If
        End Set
    End Property

    Public Property EnableDeadboltOverride As Boolean
        Get
            Return _credentialSiteSettings IsNot Nothing AndAlso _credentialSiteSettings.MarkedForDeletion = False AndAlso _credentialSiteSettings.EnableDeadboltOverride
        End Get
        Set(value As Boolean)
            If _credentialSiteSettings IsNot Nothing Then
                _credentialSiteSettings.EnableDeadboltOverride = value
            End If
        End Set
    End Property

#Region "Assigned Rooms"

    Public ReadOnly Property AssignedToRooms As System.Data.DataTable
        Get
            ' Rooms are looked up only for guest-token card formats on a credential that has
            ' settings for this site.
            If _credentialSiteSettings IsNot Nothing AndAlso _credential IsNot Nothing AndAlso _credential.CardFormat IsNot Nothing AndAlso
                _credential.CardFormat.GuestTokenFormat = True Then
                If Not String.IsNullOrEmpty(_credential.CardNumber) Then
                    If _credential.CardNumber IsNot Nothing Then
                        Dim roomID As Integer
                        ' The room ID comes from the card number. For "12-305" the tokens are "12"
                        ' and "305", so the second token, 305, is used, and for "1-2-3" it is 2.
                        ' With no dash, dots become spaces and the result is trimmed, so "305."
                        ' gives 305, while "3.05" becomes "3 05" and fails to parse.
                        Dim cardToks = _credential.CardNumber.Split("-"c)
                        Dim roomIDToConvert As String
                        If cardToks.Count > 1 Then
                            roomIDToConvert = cardToks(1)
                        Else
                            roomIDToConvert = cardToks(0).Replace(".", " ").Trim()
                        End If

                        If (Integer.TryParse(roomIDToConvert, roomID)) Then
                            Return CredentialSettingsBySite.GetAssignedBestRooms(roomID, _credential.CardFormat, Me.Site)
                        End If
                    End If
                End If
            End If
            ' Nothing when the format is not a guest token format, there is no card number, or the
            ' room ID does not parse.
            Return Nothing
        End Get
    End Property
#End Region

    Public ReadOnly Property AssignedGroups As GroupList
        Get
            ' Unlike the other settings getters, this one returns the list even when the settings
            ' are marked for deletion. The ActiveGroups filter reads it.
            Return If(_credentialSiteSettings Is Nothing, Nothing, _credentialSiteSettings.AssignedGroups)
        End Get
    End Property

#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' Drops only this view model's reference to the settings. The credential's SettingsBySite is
    ''' not touched, and Credential and CredentialNumber are not raised because the credential is
    ''' kept.
    ''' </summary>
    Public Sub ClearSettings()
        _credentialSiteSettings = Nothing

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEnrolled)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ActiveGroups)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsTemporary)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidFrom)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidTo)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LimitedUses)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemporaryGroup)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OriginalLimitedUses)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AssignedGroups)))
        RefreshEncodingDetails()
    End Sub

    Private Sub CredentialSettingsBySite_PropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Ignores events from any settings instance other than the one currently held, as matched
        ' by Equals.
        If CType(sender, CredentialSettingsBySite).Equals(_credentialSiteSettings) Then
            Select Case e.PropertyName
                ' Marking or unmarking for deletion flips every getter guarded by
                ' MarkedForDeletion, so all of those properties are re-raised along with the
                ' encoding details.
                Case NameOf(CredentialSettingsBySite.MarkedForDeletion)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEnrolled)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidFrom)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidTo)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LimitedUses)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsTemporary)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemporaryGroup)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OriginalLimitedUses)))
                    RefreshEncodingDetails()
                Case NameOf(CredentialSettingsBySite.OriginalLimitedUses)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OriginalLimitedUses)))
                Case NameOf(CredentialSettingsBySite.IsTemporary)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsTemporary)))
                Case NameOf(CredentialSettingsBySite.LimitedUses)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LimitedUses)))
                Case NameOf(CredentialSettingsBySite.ValidFrom)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidFrom)))
                Case NameOf(CredentialSettingsBySite.ValidTo)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValidTo)))
                Case NameOf(CredentialSettingsBySite.TemporaryGroup)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemporaryGroup)))

                ' The issue code and last encoded date are also re-raised by
                ' RefreshEncodingDetails, but here a single change raises just its own name.
                Case NameOf(CredentialSettingsBySite.IssueCode)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IssueCode)))
                Case NameOf(CredentialSettingsBySite.LastEncoded)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LastEncoded)))

            End Select
        End If
    End Sub

    Private Sub Group_PropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' A change to Active alters which groups are listed, and a change to Name alters their
        ' order, so either one makes the view re-read ActiveGroups and rebuild it.
        If e.PropertyName = NameOf(Group.Active) Or e.PropertyName = NameOf(Group.Name) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CredentialSiteViewModel.ActiveGroups)))
        End If
    End Sub

    ' Called when a group is made inactive
    Private Sub InactiveGroupChange()
        ' Any subscribed instance re-raises ActiveGroups, whichever site the group belongs to.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ActiveGroups)))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Compared with a Person, two objects are equal when this credential belongs to that person,
    ''' so a list of these view models can be searched by person. Any other argument uses the base
    ''' reference equality.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean Implements IEquatable(Of Object).Equals
        If TypeOf other Is Person Then
            ' Object.Equals also covers a credential whose Person is Nothing, without throwing.
            Return Credential IsNot Nothing AndAlso Object.Equals(Credential.Person, other)
        Else
            Return MyBase.Equals(other)
        End If
    End Function

#End Region

End Class
