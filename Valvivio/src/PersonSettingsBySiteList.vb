' Keeps an observable collection of one person's site settings in step with pending edits and with
' shared add/delete notifications for those settings, and writes the edits through a transaction.
' The constructor loads the person's existing settings, subscribes to the shared
' JoinPersonSettingsBySite events, and forwards each item's change events upward as
' ChildCollectionChanged and ChildPropertyChanged. Add and Remove record pending work in
' _addedItems and _deletedItems, which Save, AcceptChanges and RejectChanges then consume; Save
' leaves both lists intact, so AcceptChanges is what clears them afterwards. Because shared events
' hold delegates to this instance, Dispose is what detaches it from them.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Valvivio.DAL
Imports System.Collections.Specialized
Imports Valvivio.HelperClasses

Public Class PersonSettingsBySiteList
    Inherits MTObservableCollection(Of PersonSettingsBySite)
    Implements IDisposable


#Region " Events "
    ''' <summary>
    ''' Re-raised from each held item, so listeners subscribe once to the list instead of to every
    ''' settings object.
    ''' </summary>
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
#End Region

#Region " Fields "
    Private _person As Person
    ''' <summary>
    ''' Settings created by Add since the last accept or reject; Remove discards these outright
    ''' instead of queuing a delete.
    ''' </summary>
    Private _addedItems As New List(Of PersonSettingsBySite)
    ''' <summary>
    ''' Existing settings removed since the last accept or reject; they stay here until Save deletes
    ''' them or Add revives them, so an item sits in at most one of the two lists.
    ''' </summary>
    Private _deletedItems As New List(Of PersonSettingsBySite)
    ''' <summary>
    ''' Set only when the person is not in the common table; it then goes to every settings object
    ''' created by Add and to Populate in Refresh.
    ''' </summary>
    Private _table As DataTable = Nothing
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Being private, this keeps outside code from building a list without a person.
    ''' </summary>
    Private Sub New()

    End Sub

    Protected Friend Sub New(ByVal person As Person)
        MyBase.New(JoinPersonSettingsBySite.GetSiteSettings(person))

        _person = person

        AddHandler JoinPersonSettingsBySite.PersonSettingBySiteDeleted, AddressOf PersonSettingBySiteRemoved
        AddHandler JoinPersonSettingsBySite.PersonSettingBySiteAdded, AddressOf PersonSettingBySiteAdded

        ' Items loaded by the base constructor get the same three handlers that Add and the
        ' shared-event handler attach later.
        For Each Item In MyBase.Items
            AddHandler Item.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            AddHandler Item.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
            AddHandler Item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next

        If Not _person.IsInCommonTable Then
            If MyBase.Items.Count > 0 Then
                ' Reuses the table the loaded settings already point at, so new and existing
                ' settings share one table; with no items a fresh copy is taken.
                _table = MyBase.Items(0).directTable
            Else
                _table = JoinPersonSettingsBySite.GetTableCopy()
            End If
        End If

    End Sub

#End Region

#Region " Methods "

    Public Overloads Sub Add(ByVal site As Site)
        If site Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a site")
        End If

        ' Items without a site are skipped, and a match compares the settings object itself to the
        ' site through Equals.
        If DirectCast(Me.Items, List(Of PersonSettingsBySite)).Find(Function(foundSettings) If(foundSettings.Site IsNot Nothing, foundSettings.Equals(site), False)) IsNot Nothing Then
            Throw New ArgumentException(String.Format("There are already site settings for the person in {0}.", site.Name))
        End If

        Dim settings As PersonSettingsBySite
        ' Re-adding a site removed in this session revives the same settings object and cancels
        ' its pending delete instead of creating a second row.
        Dim delIndex As Integer = _deletedItems.FindIndex(Function(x) x.Equals(site))
        If delIndex >= 0 Then
            settings = _deletedItems(delIndex)
            _deletedItems.RemoveAt(delIndex)
        Else
            settings = New PersonSettingsBySite(_person, site, _table)
            _addedItems.Add(settings)
        End If

        MyBase.Add(settings)

        AddHandler settings.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
        AddHandler settings.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
        AddHandler settings.PropertyChanged, AddressOf ChildPropertyChangedHandler
    End Sub

    Public Overloads Function Remove(ByVal site As Site) As Boolean
        Dim index As Integer = DirectCast(Me.Items, List(Of PersonSettingsBySite)).FindIndex(Function(foundSettings) If(foundSettings.Site IsNot Nothing, foundSettings.Equals(site), False))

        If index >= 0 Then
            ' A setting created since the last accept is undone and forgotten; only previously
            ' existing settings are queued for deletion at Save.
            Dim addedItemIndex As Integer = _addedItems.FindIndex(Function(x) x.Equals(Me.Items(index)))
            If addedItemIndex >= 0 Then
                _addedItems(addedItemIndex).RejectChanges()
                _addedItems.RemoveAt(addedItemIndex)
            Else
                _deletedItems.Add(Me(index))
            End If
            RemoveHandler Me.Items(index).ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            RemoveHandler Me.Items(index).ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
            RemoveHandler Me.Items(index).PropertyChanged, AddressOf ChildPropertyChangedHandler

            MyBase.RemoveAt(index)
            Return True
        End If

        Return False

    End Function

#Region " Save/Accept/Reject "

    ''' <summary>
    ''' Deletions are written before the remaining items are saved, and both passes touch only items
    ''' that EnrolledSitesFilter accepts, so filtered-out items keep their pending state.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        For Each deletedSettings In _deletedItems
            If ValvivioPrincipal.EnrolledSitesFilter(deletedSettings) Then
                deletedSettings.Delete()
                deletedSettings.Save(transaction)
            End If
        Next

        For Each Item In MyBase.Items
            If ValvivioPrincipal.EnrolledSitesFilter(Item) Then
                Item.Save(transaction)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Call after a successful Save: pending deletes and live items commit their state, then both
    ''' tracking lists are emptied.
    ''' </summary>
    Friend Overloads Sub AcceptChanges()
        For Each deletedSettings In _deletedItems
            deletedSettings.AcceptChanges()
        Next

        For Each Item In MyBase.Items
            Item.AcceptChanges()
        Next

        _addedItems.Clear()
        _deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' Reverses this session in three steps: pull added settings out of the collection, put deleted
    ''' ones back, then let every item undo its own edits.
    ''' </summary>
    Friend Overloads Sub RejectChanges()
        For Each deletedSettings In _addedItems
            ' An added setting with no site gets Guid.Empty, which the predicate below never
            ' matches, so such an item stays in the collection.
            Dim siteID As Guid = If(deletedSettings.Site IsNot Nothing, deletedSettings.Site.ID, Guid.Empty)
            Dim index As Integer = MyBase.Items.ToList.FindIndex(Function(x) x.Person.ID.Equals(_person.ID) And (x.Site IsNot Nothing AndAlso x.Site.ID.Equals(siteID)))
            If index >= 0 And index < MyBase.Items.Count Then
                deletedSettings.RejectChanges()
                Me.RemoveAt(index)
            End If
        Next

        For Each settings In _deletedItems
            ' This resolves to the base Add for a settings object, not the site overload, so no
            ' duplicate check runs and the handlers are attached by hand.
            Me.Add(settings)
            AddHandler settings.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            AddHandler settings.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
            AddHandler settings.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next

        For Each Item In MyBase.Items
            Item.RejectChanges()
        Next

        _addedItems.Clear()
        _deletedItems.Clear()

    End Sub

#End Region

    Public Overloads Sub Refresh(ByVal keepChanges As Boolean)
        ' The version is read before repopulating so that each item compares itself against the
        ' state that existed when the refresh began.
        Dim currentMaxRowVersion As Long = JoinPersonSettingsBySite.GetMaxRowVersion(_person.ID)
        JoinPersonSettingsBySite.Populate(_person.ID, _table, keepChanges, _person.WasModified)

        For Each Item In MyBase.Items
            Item.Refresh(keepChanges)
            Item.CheckForChanges(currentMaxRowVersion)
        Next

        ' With keepChanges False, pending adds and deletes are discarded after the data is
        ' reloaded.
        If Not keepChanges Then
            Me.RejectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Raised for every person; it acts only when the row is this person's and no item already has
    ''' that site, so rows this list created itself are not added twice.
    ''' </summary>
    Private Sub PersonSettingBySiteAdded(ByVal row As DataRow, ByVal e As EventArgs)
        Dim ignoreRefresh As Boolean = False

        If _person IsNot Nothing AndAlso _person.ID.Equals(row("Person_ID")) AndAlso MyBase.Items.FirstOrDefault(Function(i) i.Site IsNot Nothing AndAlso i.Site.ID.Equals(row("Site_ID"))) Is Nothing Then
            ' IsRefreshing is cleared only by the call that set it, so a refresh already in
            ' progress keeps its flag after this handler returns.
            If _person.IsRefreshing Then
                ignoreRefresh = True
            Else
                _person.IsRefreshing = True
            End If
            Dim settings As New PersonSettingsBySite(row, _person)
            MyBase.Add(settings)

            AddHandler settings.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            AddHandler settings.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
            AddHandler settings.PropertyChanged, AddressOf ChildPropertyChangedHandler

            If Not ignoreRefresh Then _person.IsRefreshing = False
        End If
    End Sub

    Private Sub PersonSettingBySiteRemoved(ByVal PersID As Guid, ByVal SiteID As Guid, ByVal e As EventArgs)
        Dim ignoreRefresh As Boolean = False

        If _person IsNot Nothing AndAlso _person.ID.Equals(PersID) Then
            If _person.IsRefreshing Then
                ignoreRefresh = True
            Else
                _person.IsRefreshing = True
            End If

            ' The site check comes first so that items without a site never reach Site.ID.
            Dim index As Integer = MyBase.Items.ToList.FindIndex(Function(x) x.Site IsNot Nothing AndAlso (x.Person.ID.Equals(PersID) And x.Site.ID.Equals(SiteID)))
            If index >= 0 And index < MyBase.Items.Count Then
                Dim settings = MyBase.Items(index)
                If index >= 0 Then
                    If _deletedItems.contains(settings) Then
                        _deletedItems.remove(settings)
                    ElseIf _addedItems.contains(settings) Then
                        _addedItems.remove(settings)
                    End If
                    RemoveHandler settings.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler settings.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
                    RemoveHandler settings.PropertyChanged, AddressOf ChildPropertyChangedHandler
                    settings.RemoveDeletedRow()

                    MyBase.RemoveAt(index)
                End If
            ElseIf index < 0 Then
                Dim settings = _deletedItems.FirstOrDefault(Function(x) x.Site IsNot Nothing AndAlso (x.Person.ID.Equals(PersID) And x.Site.ID.Equals(SiteID)))
                If settings IsNot Nothing Then
                    settings.RemoveDeletedRow()
                    _deletedItems.Remove(settings)
                End If
            End If

            If Not ignoreRefresh Then _person.IsRefreshing = False

        End If
    End Sub

#Region " Validation "

    ''' <summary>
    ''' Returns True only when validationErrors is empty afterwards, which includes any errors the
    ''' caller put there before the call.
    ''' </summary>
    Friend Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

        If _person IsNot Nothing Then
            ' An empty list is an error only when enrollment is enforced and the person is not
            ' enrolled in a site this user cannot see.
            If MyBase.Items.Count = 0 Then
                If ApplicationSettings.AppSettings.EnforcePeopleSiteEnrollment Then
                    If Not JoinPersonSettingsBySite.InSiteNotSeenByUser(_person.ID) Then
                        validationErrors.Add(New ValvivioValidationError(_person, {"EnrolledSites"}, Utils.GetDataValidationResource("NoPersonSiteEnrollment")))
                    End If
                End If
            End If
        Else
            validationErrors.Add(New ValvivioValidationError(Me, {"Parent"}, "Parent Missing"))
        End If

        For Each Item In MyBase.Items
            If ValvivioPrincipal.EnrolledSitesFilter(Item) Then
                Item.Validate(validationErrors)
            End If
        Next

        Return validationErrors.Count = 0
    End Function

#End Region

#Region " Child property/collection changed "

    Private Sub ChildCollectionChangedHandler(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub

    Private Sub ChildPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' LastRefreshed changes are not forwarded to listeners, unlike every other property
        ' change.
        If e.PropertyName <> "LastRefreshed" Then
            RaiseEvent ChildPropertyChanged(sender, e)
        End If
    End Sub

#End Region

#End Region

#Region "Static methods"
    ''' <summary>
    ''' Returns Nothing unless both queries return a table; otherwise the set holds the site
    ''' settings table first and the optional-fields table second.
    ''' </summary>
    Public Shared Function GetPeopleSettingsBySite(ByVal people As IEnumerable(Of DataRow)) As DataSet
        Dim returnSet As DataSet = Nothing
        Dim siteSettings As DataTable = JoinPersonSettingsBySite.GetPeopleSiteSettings(people)
        Dim optFields As DataTable = PersonOptionalFieldsSite.GetPeopleSiteOptinalFields(people)
        If siteSettings IsNot Nothing AndAlso optFields IsNot Nothing Then
            returnSet = New DataSet
            returnSet.Tables.Add(siteSettings)
            returnSet.Tables.Add(optFields)
        End If
        Return returnSet
    End Function
#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler JoinPersonSettingsBySite.PersonSettingBySiteDeleted, AddressOf PersonSettingBySiteRemoved
                RemoveHandler JoinPersonSettingsBySite.PersonSettingBySiteAdded, AddressOf PersonSettingBySiteAdded
                For Each PersonSettingsBySite In MyBase.Items
                    RemoveHandler PersonSettingsBySite.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler PersonSettingsBySite.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
                    RemoveHandler PersonSettingsBySite.PropertyChanged, AddressOf ChildPropertyChangedHandler
                    PersonSettingsBySite.Dispose()
                Next
                For Each deletedSettings In _deletedItems
                    deletedSettings.Dispose()
                Next
                _deletedItems.Clear()
                _deletedItems = Nothing
                _addedItems.Clear()
                _addedItems = Nothing

                If _table IsNot Nothing Then
                    _table.Dispose()
                End If
                _person = Nothing
            End If
        End If
        ' Set even when disposing is False, so a later call to Dispose(True) releases nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
