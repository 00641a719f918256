' Holds an observable list of Transaction objects. The constructor fills it once from a DAL query,
' and after that DAL change events keep it in step, not re-queries. Each constructor picks a data
' source by parent kind and subscribes the matching add and remove handlers, plus status-change
' handlers for Site and principal lists. Refresh asks the matching DAL module to repopulate and
' stamps LastRefresh, but never touches Items itself. Site and principal lists take refresh ticks
' from shared per-parent DAL timers, while other lists use their own timer. Dispose removes
' handlers through the same parent-type branches as the constructors, so any new subscription
' needs a matching removal there.
Imports Valvivio.DAL

''' <summary>
''' Live list of Transaction rows for one parent: a Person, a Site, a Site's anti-passback alarms,
''' or a ValvivioPrincipal. Shared DAL events keep it current, so Dispose must run to detach the
''' handlers; otherwise the static events keep the list alive and updating.
''' </summary>
Public Class TransactionList
    Inherits HelperClasses.MTObservableCollection(Of Transaction)
    Implements IDisposable

    ''' <summary>
    ''' Person, Site or ValvivioPrincipal given to the constructor. Its runtime type drives every
    ''' Select Case below, and it is cast to Base to read its ID in the add and remove filters.
    ''' </summary>
    Private _parent As Object

    ''' <summary>
    ''' Declared with Shadows, so it is a separate event from any PropertyChanged the base
    ''' collection exposes, and the notifications in this class are raised only on this one.
    ''' </summary>
    Public Shadows Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

    ''' <summary>
    ''' Created lazily by RefreshTimer. Only the anti-passback constructor starts it, but
    ''' OnlineTransactions, PauseRefresh and ResumeRefresh can start or stop it for any parent.
    ''' </summary>
    Private _refreshTimer As System.Timers.Timer
    ''' <summary>
    ''' Raised with the held Transaction after that Transaction has been told its status changed.
    ''' </summary>
    Public Shadows Event StatusChanged(ByVal Trans As Transaction)
    ''' <summary>
    ''' True only for lists built by the anti-passback constructor. It separates those lists from
    ''' ordinary Site lists, which share the Site parent type, in Refresh, PauseRefresh,
    ''' ResumeRefresh and Dispose.
    ''' </summary>
    Private AntiPassbackAlarm As Boolean = False
    Private _lastRefresh As Date = Date.Now

    ''' <summary>
    ''' Guards Items during add, remove and lookup, since DAL events and timer ticks can arrive on
    ''' other threads.
    ''' </summary>
    Private listSyncObject As New Object
    ''' <summary>
    ''' Set while an AutoRefresh pass runs, so a tick that arrives meanwhile returns at once instead
    ''' of starting a second refresh.
    ''' </summary>
    Private stillRefreshing As Boolean = False
    Private ReadOnly refreshLock As New Object
    ''' <summary>
    ''' Loads the person's transactions by ID and follows PersonTransactions adds and deletes. It
    ''' sets up no refresh timer and no status-change subscription.
    ''' </summary>
    Public Sub New(ByVal person As Person)
        MyBase.New(DAL.PersonTransactions.GetPersonTransactions(person.ID))
        _parent = person

        AddHandler DAL.PersonTransactions.TransactionDeleted, New DAL.PersonTransactions.TransactionDeletedEventHandler(AddressOf Me.TransactionRemoved)
        AddHandler DAL.PersonTransactions.TransactionAdded, New DAL.PersonTransactions.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
    End Sub
    ''' <summary>
    ''' Subscribes to the shared timer for this site ID, whose RefreshedEvent only stamps
    ''' LastRefresh here. It also subscribes to the site-level add, delete and status-change events.
    ''' </summary>
    Public Sub New(ByVal site As Site)
        MyBase.New(DAL.SiteTransactions.GetSiteTransactions(site))
        _parent = site

        AddHandler DAL.SiteTransactions.SiteTimers(site.ID).RefreshedEvent, New SiteTransactions.SiteTimer.RefreshedEventEventHandler(AddressOf AutoRefreshed)
        AddHandler DAL.SiteTransactions.TransactionDeleted, New DAL.SiteTransactions.TransactionDeletedEventHandler(AddressOf Me.TransactionRemoved)
        AddHandler DAL.SiteTransactions.TransactionAdded, New DAL.SiteTransactions.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
        AddHandler DAL.SiteTransactions.TransactionStatusChanged, New SiteTransactions.TransactionStatusChangedEventHandler(AddressOf TransactionStatusChanged)
    End Sub
    ''' <summary>
    ''' Any call to this overload marks the list as anti-passback, whatever AntiPassback holds. It
    ''' loads anti-passback alarms for the site and starts this list's own timer at once.
    ''' </summary>
    Public Sub New(ByVal site As Site, ByVal AntiPassback As Boolean)
        MyBase.New(DAL.AntiPassbackAlarms.GetAntiPassbackAlarms(site))
        _parent = site


        AntiPassbackAlarm = True
        RefreshTimer.Start()
        AddHandler DAL.AntiPassbackAlarms.TransactionDeleted, New DAL.AntiPassbackAlarms.TransactionDeletedEventHandler(AddressOf Me.TransactionRemoved)
        AddHandler DAL.AntiPassbackAlarms.TransactionAdded, New DAL.AntiPassbackAlarms.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
    End Sub
    ''' <summary>
    ''' Mirrors the Site constructor, but uses the PrincipalTimers entry keyed by the principal
    ''' object itself.
    ''' </summary>
    Public Sub New(ByVal principal As ValvivioPrincipal)
        MyBase.New(DAL.PrincipalTransactions.GetTransactions(principal))
        _parent = principal

        AddHandler DAL.PrincipalTransactions.PrincipalTimers(principal).RefreshedEvent, New PrincipalTransactions.PrincipalTimer.RefreshedEventEventHandler(AddressOf AutoRefreshed)
        AddHandler DAL.PrincipalTransactions.TransactionRemoved, New DAL.PrincipalTransactions.TransactionRemovedEventHandler(AddressOf Me.TransactionRemoved)
        AddHandler DAL.PrincipalTransactions.TransactionAdded, New DAL.PrincipalTransactions.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
        AddHandler DAL.PrincipalTransactions.TransactionStatusChanged, New PrincipalTransactions.TransactionStatusChangedEventHandler(AddressOf TransactionStatusChanged)
    End Sub

    ''' <summary>
    ''' Builds the 500 ms timer on first use and hooks AutoRefresh only then, so later Start and
    ''' Stop calls reuse the same instance without adding duplicate handlers.
    ''' </summary>
    Private ReadOnly Property RefreshTimer() As System.Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Timers.Timer(500)
                AddHandler _refreshTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf AutoRefresh)
            End If

            Return _refreshTimer
        End Get
    End Property
    ''' <summary>
    ''' The setter is private, and each assignment raises the shadowed PropertyChanged, so every
    ''' Refresh and every shared-timer tick notifies bound views.
    ''' </summary>
    Public Property LastRefresh() As Date
        Get
            Return _lastRefresh
        End Get
        Private Set
            _lastRefresh = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LastRefresh"))
        End Set
    End Property

    ''' <summary>
    ''' Works out which parent a new DataRow belongs to and appends a Transaction only when that
    ''' matches this list's parent ID, or when IncludeNotFoundTransactions is on. For a Person, a
    ''' DBNull Person_ID becomes Guid.Empty, so such rows never match a person with a real ID. For a
    ''' principal, the ID comes from the current thread's principal, so rows match whenever that
    ''' principal is the one the list was built for.
    ''' </summary>
    Private Sub TransactionAdded(ByVal row As DataRow)

        Dim ParentID As Guid = Guid.Empty

        Select Case _parent.GetType
            Case GetType(Site)
                ParentID = CType(row.Item("Site_ID"), Guid)
            Case GetType(Person)
                ParentID = CType(IIf(IsDBNull(row.Item("Person_ID")), Guid.Empty, row.Item("Person_ID")), Guid)
            Case GetType(ValvivioPrincipal)
                ParentID = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            Case Else
        End Select

        ' Example: a Site list for site A receives a row whose Site_ID is site B. The IDs differ,
        ' so the row is dropped, unless IncludeNotFoundTransactions is True, in which case any row
        ' is added.
        If Me.IncludeNotFoundTransactions OrElse Object.Equals(CType(_parent, Base).ID, ParentID) Then
            SyncLock listSyncObject
                MyBase.Add(New Transaction(row))
            End SyncLock
        End If

    End Sub
    ''' <summary>
    ''' Only Site and principal lists react. The matching Transaction is looked up by ID under the
    ''' lock, and StatusChanged and the event run after the lock is released, so handlers run
    ''' without holding listSyncObject.
    ''' </summary>
    Private Sub TransactionStatusChanged(ByVal row As DataRow)
        Select Case _parent.GetType
            Case GetType(ValvivioPrincipal), GetType(Site)
                Dim Trans As Transaction = Nothing
                SyncLock listSyncObject
                    ' FindIndex runs over a List copy of Items. If no held Transaction has the
                    ' row's ID, the index stays -1 and nothing is raised.
                    Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, row("ID")))
                    If index >= 0 And index < Items.Count Then
                        Trans = Items(index)
                    End If
                End SyncLock

                If Trans IsNot Nothing Then
                    Trans.StatusChanged()

                    RaiseEvent StatusChanged(Trans)

                End If
            Case Else
        End Select

    End Sub
    Private Sub TransactionRemoved(ByVal row As DataRow)
        ' A deleted row exposes its values only through the Original version, so rows without one
        ' are ignored. Parent matching then follows the same rules as TransactionAdded, reading
        ' the original column values.
        If row.HasVersion(DataRowVersion.Original) Then
            Dim ParentID As Guid = Guid.Empty

            Select Case _parent.GetType
                Case GetType(Site)
                    ParentID = CType(row.Item("Site_ID", DataRowVersion.Original), Guid)
                Case GetType(Person)
                    ParentID = CType(IIf(IsDBNull(row.Item("Person_ID", DataRowVersion.Original)), Guid.Empty, row.Item("Person_ID", DataRowVersion.Original)), Guid)
                Case GetType(ValvivioPrincipal)
                    ParentID = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
                Case Else
            End Select

            If Me.IncludeNotFoundTransactions OrElse Object.Equals(CType(_parent, Base).ID, ParentID) Then
                SyncLock listSyncObject
                    Dim index As Integer = -1
                    ' Searches Items in parallel for the Transaction that equals the DataRow
                    ' itself, so Transaction's own Equals decides the match. A hit stops the loop
                    ' and records its position, and if the index stays -1 nothing is removed.
                    Parallel.For(0, Items.Count, Sub(IndexValue, loopState)
                                                     Try
                                                         If Me.Items(IndexValue).Equals(row) Then
                                                             loopState.Stop()
                                                             index = IndexValue
                                                         End If
                                                     Catch ex As ArgumentOutOfRangeException

                                                     End Try
                                                 End Sub)


                    If index <> -1 Then
                        ' Uses the base RemoveItem with the index found above instead of searching
                        ' again through Remove.
                        MyBase.RemoveItem(index)
                    End If
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' Elapsed handler for this list's own timer. The check-and-set under refreshLock lets one tick
    ''' run Refresh(True) at a time. Finally clears the flag even if Refresh throws, so later ticks
    ''' are not shut out.
    ''' </summary>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        SyncLock refreshLock
            If stillRefreshing Then Return
            stillRefreshing = True
        End SyncLock
        Try
            Refresh(True)
        Finally
            stillRefreshing = False
        End Try
    End Sub
    ''' <summary>
    ''' Handler for the shared Site and principal timers, which do their refreshing in the DAL. Here
    ''' it only stamps the time.
    ''' </summary>
    Private Sub AutoRefreshed()
        LastRefresh = Date.Now
    End Sub

    ''' <summary>
    ''' Does nothing while CanConnect is False, which leaves LastRefresh unchanged. Otherwise it
    ''' asks the DAL module for the parent to repopulate and passes keepChanges to the person, site
    ''' and principal populates, while the anti-passback populate takes only the site ID. Person
    ''' lists also load card-not-found rows when IncludeNotFoundTransactions is on. List contents
    ''' change only through the event handlers above.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then


            Select Case _parent.GetType
                Case GetType(Person)
                    DAL.PersonTransactions.PersonTransPopulate(_parent.ID, keepChanges)
                    If Me.IncludeNotFoundTransactions Then
                        DAL.PersonTransactions.PopulateCardNotFound()
                    End If
                Case GetType(Site)
                    If AntiPassbackAlarm Then
                        DAL.AntiPassbackAlarms.AntiPassbackPopulate(_parent.ID)
                    Else
                        DAL.SiteTransactions.SiteTransPopulate(_parent.ID, keepChanges)
                    End If
                Case GetType(ValvivioPrincipal)
                    DAL.PrincipalTransactions.Populate(CType(_parent, ValvivioPrincipal), keepChanges)
                Case Else
            End Select

            LastRefresh = Date.Now
        End If
    End Sub
    ''' <summary>
    ''' Starts or stops only this list's own timer. The shared DAL timers behind Site and principal
    ''' lists are left alone.
    ''' </summary>
    Public Sub OnlineTransactions(ByVal GoOnline As Boolean)
        If GoOnline Then
            RefreshTimer.Start()
        Else
            RefreshTimer.Stop()
        End If
    End Sub

    Private _includeNotFoundTransactions As Boolean
    ''' <summary>
    ''' When True, add and remove events are accepted whatever their parent ID, and Person refreshes
    ''' also load card-not-found transactions.
    ''' </summary>
    Public Property IncludeNotFoundTransactions As Boolean
        Get
            Return _includeNotFoundTransactions
        End Get
        Set(value As Boolean)
            _includeNotFoundTransactions = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IncludeNotFoundTransactions"))
        End Set
    End Property

    ''' <summary>
    ''' Checks roles on the thread principal before querying. CanRunReports or
    ''' View-OnlineTransactions is enough, and so is IsWebEnabled together with View-DoorStatus or
    ''' View-FloorStatus. Any other principal gets a SecurityException.
    ''' </summary>
    Public Shared Function RetrieveSiteTransactions(ByVal sID As Guid, ByVal startDateTime As Date, ByVal endDateTime As Date) As List(Of Transaction)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports") OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("View-OnlineTransactions") OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("IsWebEnabled") AndAlso (System.Threading.Thread.CurrentPrincipal.IsInRole("View-DoorStatus") OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("View-FloorStatus"))) Then


            Return DAL.SiteTransactions.RetrieveSiteTransactions(sID, startDateTime, endDateTime)
        Else
            Throw New Security.SecurityException
        End If
    End Function
    ''' <summary>
    ''' Uses the same role rule as RetrieveSiteTransactions, except that CanRunReports alone is not
    ''' enough here.
    ''' </summary>
    Public Shared Function RetrieveNewestSiteTransactionTime(ByVal sID As Guid) As Date
        If System.Threading.Thread.CurrentPrincipal.IsInRole("View-OnlineTransactions") OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("IsWebEnabled") AndAlso (System.Threading.Thread.CurrentPrincipal.IsInRole("View-DoorStatus") OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("View-FloorStatus"))) Then
            Return DAL.SiteTransactions.RetrieveNewestSiteTransactionDate(sID)
        Else
            Throw New Security.SecurityException
        End If
    End Function

    ''' <summary>
    ''' Ordinary Site lists and principal lists pause refreshing in the DAL, keyed by site ID or by
    ''' principal. Person and anti-passback lists stop their own timer.
    ''' </summary>
    Public Sub PauseRefresh()
        If TypeOf _parent Is Site AndAlso Not AntiPassbackAlarm Then
            SiteTransactions.PauseRefresh(CType(_parent, Site).ID)
        ElseIf TypeOf _parent Is ValvivioPrincipal Then
            PrincipalTransactions.PauseRefresh(CType(_parent, ValvivioPrincipal))
        Else
            RefreshTimer.Stop()
        End If
    End Sub
    ''' <summary>
    ''' Mirrors PauseRefresh. For a Person list this creates and starts the private timer even if it
    ''' never ran before.
    ''' </summary>
    Public Sub ResumeRefresh()
        If TypeOf _parent Is Site AndAlso Not AntiPassbackAlarm Then
            SiteTransactions.ResumeRefresh(CType(_parent, Site).ID)
        ElseIf TypeOf _parent Is ValvivioPrincipal Then
            PrincipalTransactions.ResumeRefresh(CType(_parent, ValvivioPrincipal))
        Else
            RefreshTimer.Start()
        End If
    End Sub

#Region "IDisposable"

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' RemoveHandler with a freshly built delegate detaches the original, because delegates
        ' compare equal by target and method. Once disposedValue is set, later calls skip
        ' everything, and the timer is disposed whether or not disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                Select Case _parent.GetType
                    Case GetType(Person)
                        RemoveHandler DAL.PersonTransactions.TransactionDeleted, New DAL.PersonTransactions.TransactionDeletedEventHandler(AddressOf Me.TransactionRemoved)
                        RemoveHandler DAL.PersonTransactions.TransactionAdded, New DAL.PersonTransactions.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
                    Case GetType(Site)
                        If AntiPassbackAlarm Then
                            RemoveHandler DAL.AntiPassbackAlarms.TransactionDeleted, New DAL.AntiPassbackAlarms.TransactionDeletedEventHandler(AddressOf Me.TransactionRemoved)
                            RemoveHandler DAL.AntiPassbackAlarms.TransactionAdded, New DAL.AntiPassbackAlarms.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
                        Else
                            RemoveHandler DAL.SiteTransactions.SiteTimers(CType(_parent, Site).ID).RefreshedEvent, New DAL.SiteTransactions.SiteTimer.RefreshedEventEventHandler(AddressOf AutoRefreshed)
                            RemoveHandler DAL.SiteTransactions.TransactionDeleted, New DAL.SiteTransactions.TransactionDeletedEventHandler(AddressOf Me.TransactionRemoved)
                            RemoveHandler DAL.SiteTransactions.TransactionAdded, New DAL.SiteTransactions.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
                            RemoveHandler DAL.SiteTransactions.TransactionStatusChanged, New DAL.SiteTransactions.TransactionStatusChangedEventHandler(AddressOf TransactionStatusChanged)
                        End If
                    Case GetType(ValvivioPrincipal)
                        RemoveHandler DAL.PrincipalTransactions.PrincipalTimers(CType(_parent, ValvivioPrincipal)).RefreshedEvent, New DAL.PrincipalTransactions.PrincipalTimer.RefreshedEventEventHandler(AddressOf AutoRefreshed)
                        RemoveHandler DAL.PrincipalTransactions.TransactionRemoved, New DAL.PrincipalTransactions.TransactionRemovedEventHandler(AddressOf Me.TransactionRemoved)
                        RemoveHandler DAL.PrincipalTransactions.TransactionAdded, New DAL.PrincipalTransactions.TransactionAddedEventHandler(AddressOf Me.TransactionAdded)
                        RemoveHandler DAL.PrincipalTransactions.TransactionStatusChanged, New DAL.PrincipalTransactions.TransactionStatusChangedEventHandler(AddressOf TransactionStatusChanged)
                    Case Else
                End Select
            End If

            If _refreshTimer IsNot Nothing Then
                _refreshTimer.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(True) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
