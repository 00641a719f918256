Imports System.ComponentModel
Imports System.IO
Imports System.Security
Imports System.Threading
Imports System.Xml.Serialization
Imports Valvivio.DAL
Imports Valvivio.HelperClasses
Imports Valvivio.SerializerClasses

''' <summary>
''' Observable set of sites the principal currently works with. Every change is mirrored in
''' _workingSiteIDs and stored per principal and session.
''' </summary>
Public Class WorkingSiteList
    Inherits MTObservableCollection(Of Site)
    Implements IDisposable

#Region "Private Fields"

    Private _parent As ValvivioPrincipal
    Private _workingSiteIDs As New List(Of Guid)

#End Region 'Private Fields

#Region "Public Events"

    Public Event FilterReset()

#End Region 'Public Events

#Region "Public Properties"

    Public ReadOnly Property Parent As ValvivioPrincipal
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property WorkingSiteIDs As List(Of Guid)
        Get
            Return _workingSiteIDs
        End Get
    End Property

    ''' <summary>
    ''' Uses the loaded enrolled sites when available and otherwise asks the database for the count.
    ''' Only counts are compared.
    ''' </summary>
    Public ReadOnly Property IsWorkingWithAllSites As Boolean
        Get
            Dim enrolledSitesCount As Integer = 0
            If Parent.EnrolledSitesAreLoaded Then
                enrolledSitesCount = Parent.EnrolledSites.Count
            Else
                enrolledSitesCount = JoinValvivioPrincipalWorkingSites.GetEnrolledSiteCount(Parent.ID)
            End If
            Return Me.Count = enrolledSitesCount
        End Get
    End Property

    Public ReadOnly Property CanWorkWithMultipleSites As Boolean
        Get
            Dim enrolledSitesCount As Integer
            If Parent.EnrolledSitesAreLoaded Then
                enrolledSitesCount = Parent.EnrolledSites.Count
            Else
                enrolledSitesCount = JoinValvivioPrincipalWorkingSites.GetEnrolledSiteCount(Parent.ID)
            End If
            Return enrolledSitesCount > 1
        End Get
    End Property

#End Region 'Public Properties

#Region "Protected Constructors"

    Private Sub New()

    End Sub

    Protected Friend Sub New(principal As ValvivioPrincipal)
        MyBase.New(principal.Preferences.PreferredSites)
        _parent = principal
        SetWorkingSites(False)
        ' These are shared events. The handlers must be removed in Dispose, or the event keeps
        ' this instance alive and still reacting.
        AddHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
        AddHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
    End Sub

#End Region 'Protected Constructors

#Region "Public Methods"

    ''' <summary>
    ''' Adds the specified site to the list. Do not override this method
    ''' </summary>
    ''' <param name="item">The item to add</param>
    Public Overloads Sub Add(item As Site)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a site")
        End If
        If Me.Contains(item) Then
            Throw New ArgumentException("This site already exists")
        End If

        ' The new site's ID goes first, followed by the IDs already in Items. Storage and per-site
        ' settings are updated before MyBase.Add raises the change notification.
        _workingSiteIDs.Clear()
        _workingSiteIDs.Add(item.ID)
        For Each s As Site In Me.Items
            If Not _workingSiteIDs.Contains(s.ID) Then
                _workingSiteIDs.Add(s.ID)
            End If
        Next
        JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)
        JoinPersonSettingsBySite.PopulatePersonSettingsBySite(_parent, item.ID)
        JoinCredentialSettingsBySite.PopulateCredentialSettingsBySite(_parent, item.ID)

        MyBase.Add(item)
        If _parent.PeopleAreLoaded Then
            _parent.People.RefreshSites()
        End If
    End Sub

    ''' <summary>
    ''' Removes the specified site from the list. Do not override this method
    ''' </summary>
    ''' <param name="item">The item to remove</param>
    Public Overloads Function Remove(item As Site) As Boolean
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a site")
        End If
        If Not Me.Contains(item) Then
            Throw New ArgumentException("This site is not in the list")
        End If

        Dim lastItemWasRemoved As Boolean
        ' Removing the only remaining site never leaves an empty selection. It falls back to every
        ' enrolled site except the removed one. Those sites go through Add, so each one is
        ' persisted and its settings populated. Example: enrolled A, B, C, list [A], Remove(A)
        ' adds B and C.
        If Me.Items.Count = 1 Then
            lastItemWasRemoved = True
            'all sites have been removed from the list, set to all enrolled sites
            _workingSiteIDs.Clear()
            For Each s As Site In _parent.EnrolledSites
                If Not s.Equals(item) Then 'set all enrolled sites excluding the passed item
                    _workingSiteIDs.Add(s.ID)
                    If Not Me.Contains(s) Then
                        Try
                            Me.Add(s)
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                End If
            Next
        Else
            _workingSiteIDs.Clear()
            For Each s As Site In Me.Items
                If Not s.Equals(item) Then
                    _workingSiteIDs.Add(s.ID)
                End If
            Next
            JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)
        End If

        Dim success As Boolean = True
        ' When the last site was removed and it is still enrolled, it stays in the collection and
        ' the list is refilled around it. A site that is no longer enrolled is always taken out.
        If Not lastItemWasRemoved OrElse Not _parent.EnrolledSites.Contains(item) Then 'if the last item was removed, don't call the base.Remove() method, rather execute the sql code above and all we need to do is update the Listbox
            MyBase.Remove(item)
        End If
        If _parent.PeopleAreLoaded Then
            _parent.People.RefreshSites()
        End If
        Return success
    End Function

    ''' <summary>
    ''' Resets the working site list with the given list.
    ''' </summary>
    ''' <param name="items">The new working site list</param>
    Public Overloads Function Reset(items As List(Of Site)) As Boolean
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If items Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a the sites")
        End If

        'ensure no duplicates exist in the passed collection
        Dim _uniqueIDs As New List(Of Guid)
        For Each s As Site In items
            If Not _uniqueIDs.Contains(s.ID) Then
                _uniqueIDs.Add(s.ID)
            End If
        Next

        ' The test compares counts, not IDs. Passing 3 distinct sites when 3 are enrolled selects
        ' all enrolled sites, and so does passing none.
        If _uniqueIDs.Count = 0 OrElse _uniqueIDs.Count = Parent.EnrolledSites.Count Then
            'all sites will be set to working sites
            'clear and add all enrolled site IDs
            _workingSiteIDs.Clear()
            For Each s As Site In _parent.EnrolledSites
                _workingSiteIDs.Add(s.ID)

                If Not Me.Contains(s) Then
                    Try
                        'this code effectively sets the WorkingSiteList to the Parent's EnrolledSites, without itself being the Parent.EnrolledSites
                        MyBase.Add(s)
                    Catch ex As Exception
                    End Try
                End If
            Next
        Else
            'a subset of sites will be set as the new working site list
            'clear and add the unique site IDs in items
            _workingSiteIDs.Clear()
            _workingSiteIDs.AddRange(_uniqueIDs)

            'remove the missing sites
            For Each s As Site In (From x In Me.Items Where Not _workingSiteIDs.Contains(x.ID) Select x).ToList
                ' The query is copied with ToList, so MyBase.Remove does not alter the sequence
                ' being enumerated.
                MyBase.Remove(s)
            Next

            'add any new sites in the passed list
            For Each s As Site In items
                If Not Me.Contains(s) Then
                    ' MyBase.Add skips per-site persistence. The IDs are stored once below, and
                    ' settings are populated only when People is loaded.
                    MyBase.Add(s)
                End If
            Next
        End If

        JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)

        If _parent.PeopleAreLoaded Then
            For Each s As Guid In _workingSiteIDs
                JoinPersonSettingsBySite.PopulatePersonSettingsBySite(_parent, s)
                JoinCredentialSettingsBySite.PopulateCredentialSettingsBySite(_parent, s)
            Next
            _parent.People.RefreshSites()
        End If

        ' Only Reset raises FilterReset. Add and Remove do not.
        RaiseEvent FilterReset()

        Return True

    End Function

#End Region 'Public Methods

#Region "Private Methods"

    Private Sub SetWorkingSites(clearAllSites As Boolean)
        If Me._parent Is Nothing Then
            'exit sub. we don't want to wipe the working sites DB just because the instantiation of a Principal facade is taking place in the NewValvivioPrincipal() method call in the Business Context Factory
            Exit Sub
        End If

        _workingSiteIDs.Clear()
        If Not clearAllSites Then
            ' When preferences exist, only the IDs are recorded, because the constructor seeded
            ' Items with PreferredSites. Without preferences, enrolled sites go straight into
            ' Items, bypassing Add's checks and persistence.
            If _parent.Preferences.PreferredSites Is Nothing OrElse _parent.Preferences.PreferredSites.Count = 0 Then
                For Each s As Site In _parent.EnrolledSites
                    _workingSiteIDs.Add(s.ID)
                    Items.Add(s)
                Next
            Else
                For Each s As Site In _parent.Preferences.PreferredSites
                    _workingSiteIDs.Add(s.ID)
                Next
            End If
        End If
        JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)
    End Sub

    Private Sub CleanOrphanedWorkingSites()
        JoinValvivioPrincipalWorkingSites.CleanOrphanedWorkingSites()
    End Sub

    Public Sub ResetWorkingSitesFromPreferences()
        If Parent Is Nothing OrElse Not TypeOf Parent Is ValvivioPrincipal OrElse Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        ' Clear does not touch _workingSiteIDs or the stored rows. The first Add rebuilds them
        ' from Items, so after the loop they hold exactly the preferred sites. With no preferred
        ' sites, nothing stored changes. A duplicate preference makes Add throw.
        Me.Clear()

        For Each s As Site In Parent.Preferences.PreferredSites
            Add(s)
        Next
    End Sub

    Friend Shared Sub InitializeWorkingSites(principalID As Guid, sessionID As Guid)
        ' If there is no preferences row, nothing is initialized. A null XML column initializes
        ' the table with an empty site list.
        Dim row As DataRow = DAL.ValvivioPrincipalPreferences.GetPreferences(principalID)
        If row IsNot Nothing Then
            Dim SiteIDs As New List(Of Guid)
            If IsDBNull(row("PreferencesXML")) = False Then
                Dim serializer As New XmlSerializer(GetType(SerializedValvivioPrincipalPreferences))

                Dim prefsStream As MemoryStream
                Dim serializedPrefs As SerializedValvivioPrincipalPreferences

                prefsStream = New MemoryStream(DirectCast(row("PreferencesXML"), Byte()))

                serializedPrefs = TryCast(serializer.Deserialize(prefsStream), SerializedValvivioPrincipalPreferences)

                For Each ID As Guid In serializedPrefs.PreferredSites
                    SiteIDs.Add(ID)
                Next
            End If
            JoinValvivioPrincipalWorkingSites.InitializeWorkingSitesTable(principalID, sessionID, SiteIDs)
        End If
    End Sub

    Private Sub SiteAddedToUserHandler(joinRow As DataRow, siteRow As DataRow)
        Dim thisPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If thisPrincipal IsNot Nothing Then
            ' The events fire for every principal, so only rows for this instance's principal are
            ' handled.
            If Object.Equals(_parent.ID, joinRow("ValvivioPrincipal_ID")) Then

                Dim matchingSite As Site = (From s As Site In thisPrincipal.EnrolledSites Where Object.Equals(s.ID, joinRow("Site_ID"))).FirstOrDefault

                ' Adds only when the list holds every enrolled site but the newly granted one,
                ' meaning the operator was working with all sites. Example: 4 enrolled after the
                ' grant and 3 in the list. A narrowed selection is left as it is.
                If matchingSite IsNot Nothing AndAlso Me.Items.Count = thisPrincipal.EnrolledSites.Count - 1 Then
                    'populate the listboxes
                    'the count check ensures the user has a preference set but didn't initially have access to this site
                    Add(matchingSite)
                End If
            End If
        End If

    End Sub

    Private Sub SiteRemovedFromUserHandler(row As DataRow)
        ' Fields of a deleted row cannot be read in the current version. For deleted or modified
        ' rows the Original version gives the IDs as they were before the change.
        Dim rowState As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
        If Object.Equals(_parent.ID, row("ValvivioPrincipal_ID", rowState)) Then
            Dim matchingSite As Site = (From s As Site In Me.Items Where Object.Equals(s.ID, row("Site_ID", rowState))).FirstOrDefault
            If matchingSite IsNot Nothing Then
                Remove(matchingSite)
            End If
        End If
    End Sub

#End Region 'Private Methods

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' This must run before _parent is cleared, since SetWorkingSites exits when it is
                ' Nothing. It stores an empty list for this session, then removes orphaned rows.
                SetWorkingSites(True)
                CleanOrphanedWorkingSites()

                RemoveHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
                RemoveHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
            End If

            If Items IsNot Nothing Then
                Me.Items.Clear()
            End If
            _parent = Nothing
        End If
        ' Later Dispose calls do nothing.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Do not make this function overridable in a derived class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region 'IDisposable Support

End Class
