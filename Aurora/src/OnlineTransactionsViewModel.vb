' Runs a live transaction monitor for the chosen site, or for all of the principal's working
' sites, and shows it to the UI through a filtered ICollectionView over a TransactionList that
' this view model owns. Setting SelectedSite does four things in order: it drops the old list and
' view, builds a new list, rebuilds the panel choices, and attaches a new filtered view. Choosing
' a panel or time zone only refreshes that view. New transactions from the list play sounds and
' open video viewers and map windows. A separate five-second timer repeats the sound of the most
' urgent unacknowledged transaction. Work that touches the list or windows is moved onto the
' application dispatcher, because timer ticks and list events may arrive on other threads.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' Starts with no site selected, so Transactions stays Nothing until the view sets SelectedSite.
''' Setting it to Nothing picks the all-sites entry.
''' </summary>
Friend Class OnlineTransactionsViewModel : Implements INotifyPropertyChanged, IDisposable

#Region "   Properties  "

    ''' <summary>
    ''' Used to queue RefreshTransCollection again on the dispatcher thread with the same
    ''' transaction.
    ''' </summary>
    Private Delegate Sub RefreshTransCollectionDelegate(ByVal Trans As Transaction)
    ''' <summary>
    ''' Used to queue LaunchMap again on the dispatcher thread with the same map.
    ''' </summary>
    Private Delegate Sub LaunchMapDelegate(selectedMap As Map)

    ''' <summary>
    ''' Holds either a Site or the all-sites ComboBoxItem from AvailableSites. The filter and the
    ''' panel list both branch on whether this is a Site.
    ''' </summary>
    Private _selectedSite As Object
    Private _selectedTimeZone As System.TimeZoneInfo
    ''' <summary>
    ''' Owned here: it is disposed and replaced each time SelectedSite is set, and disposed again by
    ''' Dispose.
    ''' </summary>
    Private _transactions As TransactionList
    ''' <summary>
    ''' Holds a Panel, a Doorgroup or the all-panels ComboBoxItem, and decides which branch
    ''' TransactionFilter takes.
    ''' </summary>
    Private _selectedPanel As Object
    ''' <summary>
    ''' Created lazily by PriorityReminderTimer and started in the constructor.
    ''' </summary>
    Dim _priorityReminderTimer As Timers.Timer
    Public Property ShowPhoto As Boolean = True
    Public Property PhotoDisplayIndex As Integer = 0
    Public Property DeviceDisplayIndex As Integer = 1
    Public Property PersonDisplayIndex As Integer = 2
    Public Property CredentialDisplayIndex As Integer = 3
    Public Property TypeDisplayIndex As Integer = 4
    Public Property DateDisplayIndex As Integer = 5
    Public Property PanelDisplayIndex As Integer = 6
    Public Property SiteDisplayIndex As Integer = 7
    Public Property Title As Object


#End Region

#Region "   QueueUpdate Events  "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises the event with the given sender. Every caller in this class passes Me.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(sender, e)
    End Sub

#End Region

#Region "   Accessors   "

    Public Overridable Property SelectedSite As Object
        Get
            Return _selectedSite
        End Get
        Set(ByVal value As Object)
            'First remove subcabled events from previously selected transactions collection
            If _transactions IsNot Nothing Then
                ' The old list is unhooked before it is disposed, so a list that is being thrown
                ' away can no longer call back into this view model.
                RemoveHandler _transactions.CollectionChanged, AddressOf CollectionHasChanged
                RemoveHandler _transactions.StatusChanged, AddressOf RefreshTransCollection

                ' GetDefaultView hands out a cached view for each collection. Clearing its Filter
                ' detaches TransactionFilter from the view of the old list.
                If _transactionsCVS IsNot Nothing Then
                    _transactionsCVS.Filter = Nothing
                    _transactionsCVS = Nothing
                End If

                _transactions.Dispose()
                _transactions = Nothing
            End If

            ' Nothing falls back to item 0, the all-sites ComboBoxItem, so _selectedSite is never
            ' Nothing after a set.
            If value Is Nothing Then value = AvailableSites(0)

            _selectedSite = value
            ' A Site gets a list for that site only. Any other value, meaning the all-sites item,
            ' gets a list built from the current thread principal.
            If TypeOf value Is Site Then
                _transactions = New TransactionList(CType(_selectedSite, Site))
            Else
                ' Requires Thread.CurrentPrincipal to be a ValvivioPrincipal; CType throws
                ' otherwise.
                _transactions = New TransactionList(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
            End If
            ' ResetAvailablePanels reads SelectedSite, so it must run after _selectedSite is
            ' assigned. The next line falls back to the all-panels item. Its refresh is skipped
            ' because _transactionsCVS is still Nothing at this point.
            ResetAvailablePanels()
            SelectedPanel = Nothing

            If _transactions IsNot Nothing Then
                ' The new default view gets TransactionFilter, so every item is tested against the
                ' current site and panel.
                _transactionsCVS = CollectionViewSource.GetDefaultView(_transactions)
                _transactionsCVS.Filter = AddressOf TransactionFilter
            End If

            ' Handlers are attached only once the view exists, so an early StatusChanged call
            ' finds _transactionsCVS set.
            AddHandler _transactions.CollectionChanged, AddressOf CollectionHasChanged
            AddHandler _transactions.StatusChanged, AddressOf RefreshTransCollection

            OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedSite)))
            ' Transactions is announced too, because the view object itself was replaced and
            ' bindings must fetch the new one.
            OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Transactions)))
        End Set
    End Property

    Public Property SelectedTimeZone As System.TimeZoneInfo
        Get
            Return _selectedTimeZone
        End Get
        Set(ByVal value As System.TimeZoneInfo)
            ' No PropertyChanged is raised for this property. In the constructor, _transactions is
            ' still Nothing, so the refresh is skipped there.
            _selectedTimeZone = value

            If _transactions IsNot Nothing Then
                ' Refresh makes the view run TransactionFilter again and regenerate its items.
                CollectionViewSource.GetDefaultView(_transactions).Refresh()
            End If
        End Set
    End Property

    Public Overridable Property SelectedPanel As Object
        Get
            Return _selectedPanel
        End Get
        Set(ByVal value As Object)
            ' Nothing falls back to AvailablePanels(0), the all-panels ComboBoxItem, which
            ' ResetAvailablePanels always keeps at the front.
            If value Is Nothing Then value = AvailablePanels(0)

            _selectedPanel = value
            If Transactions IsNot Nothing Then
                ' Running the filter again applies the new panel choice to the visible items.
                Transactions.Refresh()
            End If

            OnPropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedPanel)))
        End Set
    End Property

    Dim _availableSitesCompositeCollection As CompositeCollection
    ''' <summary>
    ''' Built once, on first read. The localized all-sites item comes first, then the principal's
    ''' sites sorted by DisplayName and captured as a list at that moment.
    ''' </summary>
    Public ReadOnly Property AvailableSites As CompositeCollection
        Get
            If _availableSitesCompositeCollection Is Nothing Then
                _availableSitesCompositeCollection = New CompositeCollection()

                Dim allSites As New ComboBoxItem
                allSites.Content = LocalizationExtension.GetResource("AllSites", Nothing)
                _availableSitesCompositeCollection.Add(allSites)


                _availableSitesCompositeCollection.Add(New CollectionContainer() With {
                    .Collection = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.OrderBy(Function(s) s.DisplayName).ToList
                })
            End If

            Return _availableSitesCompositeCollection
        End Get
    End Property

    Dim _availablePanelsCompositeCollection As CompositeCollection
    ''' <summary>
    ''' Returns a Composite collection of Panels and Doorgroups
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AvailablePanels As CompositeCollection
        Get
            ' The SelectedSite setter calls ResetAvailablePanels on every change. This path only
            ' covers a read that happens before any site was set.
            If _availablePanelsCompositeCollection Is Nothing Then ResetAvailablePanels()

            Return _availablePanelsCompositeCollection
        End Get
    End Property

    ''' <summary>
    ''' Keeps one collection instance so bound controls stay attached. Each call removes every entry
    ''' that is not a ComboBoxItem, then appends the site's panels followed by its door groups.
    ''' Example: a site with panels P1 and P2 and door group D1 gives [All panels, P1, P2, D1].
    ''' Switching to all sites leaves [All panels].
    ''' </summary>
    Private Sub ResetAvailablePanels()
        If _availablePanelsCompositeCollection Is Nothing Then
            _availablePanelsCompositeCollection = New CompositeCollection()

            Dim allPanels As New ComboBoxItem
            allPanels.Content = LocalizationExtension.GetResource("AllPanels", Nothing)
            _availablePanelsCompositeCollection.Add(allPanels)

            If TypeOf Me.SelectedSite Is Site Then
                For Each p As Panel In CType(Me.SelectedSite, Site).Panels
                    _availablePanelsCompositeCollection.Add(p)
                Next
                For Each d As Doorgroup In CType(Me.SelectedSite, Site).DoorGroups
                    _availablePanelsCompositeCollection.Add(d)
                Next
            End If
        Else
            If TypeOf Me.SelectedSite Is Site Then
                Dim selSite As Site = CType(Me.SelectedSite, Site)
                ' Removes the previous site's panels and door groups but keeps the leading
                ' all-panels ComboBoxItem.
                If _availablePanelsCompositeCollection.Count > 0 Then _availablePanelsCompositeCollection.RemoveAll(Function(x) Not TypeOf x Is ComboBoxItem)

                For Each p As Panel In selSite.Panels
                    _availablePanelsCompositeCollection.Add(p)
                Next
                For Each d As Doorgroup In selSite.DoorGroups
                    _availablePanelsCompositeCollection.Add(d)
                Next
            Else
                If _availablePanelsCompositeCollection.Count > 0 Then _availablePanelsCompositeCollection.RemoveAll(Function(x) Not TypeOf x Is ComboBoxItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The default view of _transactions, with TransactionFilter attached. It is Nothing until
    ''' SelectedSite is first set.
    ''' </summary>
    Dim _transactionsCVS As ICollectionView
    Public ReadOnly Property Transactions As ICollectionView
        Get
            Return _transactionsCVS
        End Get
    End Property

#End Region

#Region "   Constructor "

    Public Sub New()
        ' Set before any list exists, so no refresh happens here.
        SelectedTimeZone = TimeZoneInfo.Local

        ' Ticks that come before a site is chosen find _transactions Nothing and do nothing.
        PriorityReminderTimer.Start()

        ' Casts the principal with CType, so the constructor throws if the principal is another
        ' type. Dispose removes this handler.
        AddHandler CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf WorkingSitesHasChanged
    End Sub

#End Region

#Region "   Collection Changed "

    ''' <summary>
    ''' Only added items are handled. Each new Transaction that is not RecordOnly gets its own sound
    ''' or the built-in alarm. It then gets one viewer per video action and one map window per map
    ''' action, in that order.
    ''' </summary>
    Private Sub CollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.NewItems IsNot Nothing Then
            For Each obj As Object In e.NewItems
                Dim newTrans As Transaction = TryCast(obj, Transaction)
                If newTrans IsNot Nothing Then
                    'If the transaction has a priority then it should be processed by the reminder timer
                    If newTrans.Priority IsNot Nothing AndAlso newTrans.Status = Enums.TransactionStatus.RecordOnly Then Continue For
                    'Acknowledged transactions are exempt from sound and popups
                    If newTrans.Status = Enums.TransactionStatus.RecordOnly Then Continue For

                    'If the transaction has a sound, then play it.
                    If newTrans.Sound IsNot Nothing Then
                        ' Background mode returns at once, so the video and map steps below are
                        ' not delayed by the sound.
                        My.Computer.Audio.Play(newTrans.Sound.Sound, AudioPlayMode.Background)
                    ElseIf newTrans.Category = 1 AndAlso
                    (
                        newTrans.TypeValue <> 3 AndAlso
                        newTrans.TypeValue <> 5 AndAlso
                        newTrans.TypeValue <> 78 AndAlso
                        newTrans.TypeValue <> 91 AndAlso
                        newTrans.TypeValue <> 97 AndAlso
                        newTrans.TypeValue <> 101 AndAlso
                        newTrans.TypeValue <> 103 AndAlso
                        newTrans.TypeValue <> 105 AndAlso
                        newTrans.TypeValue <> 110 AndAlso
                        newTrans.TypeValue <> 112 AndAlso
                        newTrans.TypeValue <> 114 AndAlso
                        newTrans.TypeValue <> 123 AndAlso
                        newTrans.TypeValue <> 125 AndAlso
                        newTrans.TypeValue <> 127 AndAlso
                        newTrans.TypeValue <> 129 AndAlso
                        newTrans.TypeValue <> 131 AndAlso
                        newTrans.TypeValue <> 134 AndAlso
                        newTrans.TypeValue <> 137 AndAlso
                        newTrans.TypeValue <> 138 AndAlso
                        newTrans.TypeValue <> 140 AndAlso
                        newTrans.TypeValue <> 142 AndAlso
                        newTrans.TypeValue <> 146 AndAlso
                        newTrans.TypeValue <> 149 AndAlso
                        newTrans.TypeValue <> 151 AndAlso
                        newTrans.TypeValue <> 153 AndAlso
                        newTrans.TypeValue <> 155 AndAlso
                        newTrans.TypeValue <> 162 AndAlso
                        newTrans.TypeValue <> 163 AndAlso
                        newTrans.TypeValue <> 165) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If

                    'If the transaction has a video action, then pop it up.
                    If newTrans.VideoAction IsNot Nothing Then
                        For Each va As VideoAction In newTrans.VideoAction
                            ' Each device type maps to its own viewer call, with the camera
                            ' number. A type not listed here opens nothing.
                            Select Case va.VideoDevice.Type
                                Case Enums.VideoDeviceManufacturerEnum.Avigilon
                                    DisplayDVRHelper.ShowAvigilonDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.Exacq
                                    DisplayDVRHelper.ShowExacqDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.Milestone
                                    DisplayDVRHelper.ShowMilestone(va.VideoDevice, va.Camera.Number, Nothing)
                                ' These four device types share one viewer call.
                                Case Enums.VideoDeviceManufacturerEnum.Nuuo,
                                     Enums.VideoDeviceManufacturerEnum.OpenEye,
                                     Enums.VideoDeviceManufacturerEnum.Paragon,
                                     Enums.VideoDeviceManufacturerEnum.OpenEyeCompatible
                                    DisplayDVRHelper.ShowOpenEye(va.VideoDevice, va.Camera.Number, Nothing)
                                Case Enums.VideoDeviceManufacturerEnum.OpenEyeOWS
                                    DisplayDVRHelper.ShowOpenEyeOwsDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.i3International
                                    DisplayDVRHelper.Showi3InternationalDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.ONSSI
                                    DisplayDVRHelper.ShowONSSIDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.ValvivioSpec
                                    DisplayDVRHelper.ShowValvivioSpecDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.Salient
                                    DisplayDVRHelper.ShowSalientDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.Hikvision
                                    DisplayDVRHelper.ShowHikvisionDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.Wavestore
                                    DisplayDVRHelper.ShowWavestoreDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.MarchNetworks
                                    DisplayDVRHelper.ShowMarchNetworksDVR(va.VideoDevice, va.Camera.Number)
                                Case Enums.VideoDeviceManufacturerEnum.Vivotek
                                    DisplayDVRHelper.ShowVivotekDVR(va.VideoDevice, va.Camera.Number)
                            End Select
                        Next
                    End If
                    'If the transaction has a map action then pop it up 
                    If newTrans.MapAction IsNot Nothing Then
                        For Each ma As MapAction In newTrans.MapAction
                            ' LaunchMap moves itself onto the UI thread, so it works whatever
                            ' thread raised the event.
                            LaunchMap(ma.Map)
                        Next
                    End If

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' On the UI thread, this reuses an open dialog already showing this exact Map, restoring and
    ''' activating it. Otherwise it builds a read-only map window sized to the map but capped to the
    ''' screen. From another thread, it runs itself again through the dispatcher.
    ''' </summary>
    Private Sub LaunchMap(selectedMap As Map)

        If Application.Current.Dispatcher.CheckAccess Then

            Dim dialog As ValvivioDialogWindow = Nothing
            For Each win In Application.Current.Windows
                If TypeOf win Is ValvivioDialogWindow AndAlso
                TypeOf DirectCast(win, ValvivioDialogWindow).Content Is AuroraMap AndAlso
                DirectCast(DirectCast(win, ValvivioDialogWindow).Content, AuroraMap).Map Is selectedMap Then
                    dialog = win
                    Exit For
                End If
            Next

            If dialog Is Nothing Then
                'create new dialog box
                Dim map As New AuroraMap
                ' Marks the popup map read-only before it is loaded.
                map.SetValue(AuroraTemplate.ReadOnlyProperty, True)
                map.Site = selectedMap.Parent
                map.Load(selectedMap)
                dialog = New ValvivioDialogWindow()
                dialog.SizeToContent = SizeToContent.Manual
                If selectedMap.Height < SystemParameters.MaximizedPrimaryScreenHeight Then
                    dialog.Height = selectedMap.Height
                Else
                    ' Example: map height 1200, maximized height 1040, border width 1 gives 1040 -
                    ' 6 - 2 = 1032.
                    dialog.Height = SystemParameters.MaximizedPrimaryScreenHeight - 6 - (2 * SystemParameters.BorderWidth)
                End If

                If selectedMap.Width < SystemParameters.MaximizedPrimaryScreenWidth Then
                    dialog.Width = selectedMap.Width
                Else
                    dialog.Width = SystemParameters.MaximizedPrimaryScreenWidth - 6 - (2 * SystemParameters.BorderWidth)
                End If
                dialog.Title = selectedMap.Name

                dialog.Content = map

                dialog.Show()

            Else
                If dialog.WindowState = WindowState.Minimized Then dialog.WindowState = WindowState.Normal
                dialog.Activate()
            End If

        Else
            ' Invoke blocks the calling thread until the UI thread has handled the map.
            Application.Current.Dispatcher.Invoke(New LaunchMapDelegate(AddressOf LaunchMap), Windows.Threading.DispatcherPriority.Normal, selectedMap)
        End If
    End Sub

#End Region

#Region "   Transaction Filter"
    ''' <summary>
    ''' A panel choice matches on Panel_ID. The all-panels item falls through to matching Site_ID.
    ''' With all sites chosen, a transaction passes only if its site is among the principal's
    ''' working site IDs.
    ''' </summary>
    Protected Overridable Function TransactionFilter(obj As Object) As Boolean
        Dim trans As Transaction = TryCast(obj, Transaction)
        Dim include As Boolean = True

        ' Items that are not transactions never appear in the view.
        If trans Is Nothing Then Return False

        'First check the site
        If TypeOf _selectedSite Is Site Then
            'Check the selected panel
            If Me.SelectedPanel IsNot Nothing AndAlso TypeOf SelectedPanel Is Panel Then
                include = Object.Equals(trans.Panel_ID, CType(Me.SelectedPanel, Panel).ID)
            ElseIf Me.SelectedPanel IsNot Nothing AndAlso TypeOf SelectedPanel Is Doorgroup Then
                ' A door group is matched against the same Panel_ID field as a panel.
                include = Object.Equals(trans.Panel_ID, CType(Me.SelectedPanel, Doorgroup).ID)
            Else
                include = Object.Equals(trans.Site_ID, CType(Me.SelectedSite, Site).ID)
            End If
        Else
            'check that the transactions site is contained in the working sites list
            If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
                include = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.WorkingSiteIDs.Contains(trans.Site_ID)
            Else
                ' If the principal is some other type, the all-sites view shows nothing.
                include = False
            End If
        End If

        Return include
    End Function

#End Region

#Region "   Priority Reminder "

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread and repeats every interval by
    ''' default. That is why PriorityReminder takes its snapshot through the dispatcher.
    ''' </summary>
    Private ReadOnly Property PriorityReminderTimer As Timers.Timer
        Get
            If _priorityReminderTimer Is Nothing Then
                _priorityReminderTimer = New Timers.Timer
                _priorityReminderTimer.Interval = 5000 'ms = 5 seconds
                ' PriorityReminder takes no parameters. VB relaxed delegate conversion lets it
                ' handle Elapsed.
                AddHandler _priorityReminderTimer.Elapsed, AddressOf PriorityReminder
            End If
            Return _priorityReminderTimer
        End Get
    End Property

    ''' <summary>
    ''' The list is copied on the UI thread, so the filtering below works on a stable copy instead
    ''' of the live collection. Example: unacknowledged numbers 500, 20 and 1200 give 20. Its
    ''' Priority.Sound plays if set; if not, nothing plays, even when 500 has a sound.
    ''' </summary>
    Private Sub PriorityReminder()
        ' Also covers a tick that fires before a site is chosen or after Dispose has cleared
        ' the list.
        'get the list of unacknowledged transactions with a priority number of < 1000
        Dim tmpTransList As List(Of Transaction) = Application.Current.Dispatcher.Invoke(Of List(Of Transaction))(Function() If(_transactions Is Nothing, Nothing, _transactions.ToList()))
        If tmpTransList Is Nothing Then Exit Sub
        Dim filteredList As IEnumerable(Of Transaction) = tmpTransList.Where(Function(x) x.PriorityNumber < 1000 AndAlso x.Status <> Enums.TransactionStatus.RecordOnly)
        'order the list by priority number
        Dim topTrans = filteredList.OrderBy(Function(x) x.PriorityNumber).FirstOrDefault
        'grab the first item from the list, (lowest priority number = highest priority) if the item has a priorityval and it has a sound associated with it then play that sound
        If topTrans IsNot Nothing AndAlso topTrans.Priority IsNot Nothing AndAlso topTrans.Priority.Sound IsNot Nothing Then
            My.Computer.Audio.Play(topTrans.Priority.Sound.Sound, AudioPlayMode.Background)
        End If
    End Sub

#End Region

#Region "   Refresh Transactions Collection"

    ''' <summary>
    ''' Runs on a status change. Removing and re-adding the transaction makes the view test it again
    ''' and place it again. Nothing happens when there is no view or the list no longer holds it.
    ''' </summary>
    Private Sub RefreshTransCollection(ByVal Trans As Transaction)
        If Application.Current.Dispatcher.CheckAccess Then
            If _transactionsCVS IsNot Nothing AndAlso _transactions.Contains(Trans) Then
                _transactions.Remove(Trans)
                _transactions.Add(Trans)
            End If
        Else
            ' Runs again on the UI thread, because the list and its view are changed there.
            Application.Current.Dispatcher.Invoke(New RefreshTransCollectionDelegate(AddressOf RefreshTransCollection), Windows.Threading.DispatcherPriority.Normal, Trans)
        End If

    End Sub

    ''' <summary>
    ''' Only Remove is inspected. If the selected site is among the removed items, nothing happens
    ''' here. Any other change refreshes the view, so the filter checks WorkingSiteIDs again, for
    ''' example showing a newly added site's transactions under all sites.
    ''' </summary>
    Private Sub WorkingSitesHasChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        'This routine could potentially cause issues with the dropdown list but short term this would work
        Dim sitesRemoved As Boolean = False
        Select Case e.Action
            Case NotifyCollectionChangedAction.Remove
                ' Each removed item is cast to Site and compared with the current selection.
                For Each site As Site In e.OldItems
                    If _selectedSite IsNot Nothing AndAlso site.Equals(SelectedSite) Then
                        sitesRemoved = True
                        Exit For
                    End If
                Next
        End Select

        If sitesRemoved = False AndAlso _transactions IsNot Nothing Then
            CollectionViewSource.GetDefaultView(_transactions).Refresh()
        End If
    End Sub
#End Region

#Region "   Dispose "
    ''' <summary>
    ''' Set after the first call, so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).

                If _transactions IsNot Nothing Then
                    ' Unhooked before disposal, as in the SelectedSite setter.
                    RemoveHandler _transactions.CollectionChanged, AddressOf CollectionHasChanged
                    _transactions.Dispose()
                    _transactions = Nothing
                End If

                ' Undoes the subscription made in the constructor when the principal is still that
                ' type.
                If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then RemoveHandler CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf WorkingSitesHasChanged

                ' The constructor always creates and starts the timer, so this stops that same
                ' instance.
                PriorityReminderTimer.Stop()
            End If

            ' free unmanaged resources (unmanaged objects) and override Finalize() below.
            ' set large fields to null.
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime that this object needs no finalization.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
