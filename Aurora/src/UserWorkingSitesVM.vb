' View model for choosing which of the logged-in principal's enrolled sites are the working sites.
' The committed choice lives in _workingSitesSelected, the remaining enrolled sites in
' _workingSiteOptions, and pending edits in TempWorkingSitesSelected; two collection views sort
' both lists by DisplayName and filter them by SiteFilterText. CheckUserLoggedIn must run before
' the edit members, because it binds _associatedUser and creates those views. EndEdit writes the
' temp list into the principal's Sites, then a background worker marshals onto the main window's
' dispatcher to close dialogs, rebuild the menu and navigate home. A second, forced-selection path
' keeps a shared mirror of the enrolled sites with its own view, filtered by three text fields and
' sorted through SortOn and SortDirection.
Imports System.Collections.ObjectModel
Imports System.Windows
Class UserWorkingSitesVM
	Inherits ViewModelBase
	'Widgets
	Private _workingSitesSwitchBGWorker As System.ComponentModel.BackgroundWorker
	Private _addWorkingSitesBGWorker As System.ComponentModel.BackgroundWorker
	''' <summary>
	''' Default view over _workingSiteOptions and, below, over _workingSitesSelected; both are
	''' created once in CheckUserLoggedIn and stay valid because the lists are cleared and refilled,
	''' never replaced.
	''' </summary>
	Private _view As System.ComponentModel.ICollectionView
	Private _viewSelected As System.ComponentModel.ICollectionView
	'Non collection backers
	Private _associatedUser As ValvivioPrincipal
	Private _mainWindowReference As MainWindow
	Private _siteFilterText As String
	''' <summary>
	''' Enrolled sites that are not in _workingSitesSelected; the two lists are kept disjoint by
	''' ResetWorkingOptions and CheckUserLoggedIn.
	''' </summary>
	Private _workingSiteOptions As New ObservableCollection(Of Site)
	Private _workingSitesSelected As New ObservableCollection(Of Site)
	''' <summary>
	''' Pending selection during an edit, created lazily by TempWorkingSitesSelected; an empty list
	''' stands for working with all sites.
	''' </summary>
	Private _tempWorkingSitesSelected As ObservableCollection(Of Site)
	''' <summary>
	''' Shared by the DisplayName views and the forced view, so SortDirection and SortIsAscending
	''' both change it.
	''' </summary>
	Private _sortIsAsc As Boolean
	Private _previousUserLoggedIn As Boolean
	Private _isEditing As Boolean
	'Commands
	Private _beginEditWorkingSites As Commands.RelayCommand
	Private _endEditWorkingSites As Commands.RelayCommand
	Public ReadOnly Property BeginEditWorkingSites As Commands.RelayCommand
		Get
			If _beginEditWorkingSites Is Nothing Then
				' Created on first read so every binding gets the same command instance; the
				' command parameter is ignored.
				_beginEditWorkingSites = New Commands.RelayCommand(Sub(a) Me.BeginEdit())
			End If
			Return _beginEditWorkingSites
		End Get
	End Property
	''' <summary>
	''' In forced mode there is no edit state: the working sites are emptied and the user is sent
	''' home, but only if the main window agrees to leave the current page. Otherwise the temp list
	''' is seeded and the edit controls are switched on through property notifications.
	''' </summary>
	Public Sub BeginEdit()
		' Forced mode needs loaded settings, CMAC features on and the forced flag; the same test
		' is repeated in WorkingSitesSwitchNavigateHome.
		If (ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites) Then
			If _mainWindowReference.CanExitToMainPage Then
				SetWorkingSites(New List(Of Site), True)
			End If
		Else
			_isEditing = True

			TempWorkingSitesSelected.Clear()
			' When working with all sites the temp list is left empty, so the edit starts from the
			' all-sites state rather than from a full list of ticked sites.
			If Not _associatedUser.Sites.IsWorkingWithAllSites Then
				For Each s In _workingSitesSelected
					TempWorkingSitesSelected.Add(s)
				Next
			End If
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesEditControlsVisibility"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedWorkingSitesEditControlsVisibility"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesEnabled"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("TempWorkingSitesSelected"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesSelected"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSiteOptions"))
		End If
	End Sub
	Public ReadOnly Property EndEditWorkingSites As Commands.RelayCommand
		Get
			If _endEditWorkingSites Is Nothing Then
				' The command parameter becomes the cancel flag, so a parameter that converts to
				' True discards the pending selection.
				_endEditWorkingSites = New Commands.RelayCommand(Sub(a) Me.EndEdit(a))
			End If
			Return _endEditWorkingSites
		End Get
	End Property
	''' <summary>
	''' Without a main window nothing happens, and _isEditing stays as it was. A commit refused by
	''' CanExitToMainPage is downgraded to a cancel, so ResetWorkingOptions(True) then restores the
	''' lists from the principal's current Sites.
	''' </summary>
	Public Sub EndEdit(ByVal cancel As Boolean)
		If _mainWindowReference IsNot Nothing Then
			If Not cancel Then
				If _mainWindowReference.CanExitToMainPage Then
					' Sites is reset before the worker starts so that the dialog sweep in
					' WorkingSitesSwitchNavigateHome sees the new selection.
					_associatedUser.Sites.Reset(TempWorkingSitesSelected.ToList)
					_workingSitesSwitchBGWorker.RunWorkerAsync()
				Else
					cancel = True
				End If
			End If
			_isEditing = False
			' With cancel False the committed list is rebuilt from the temp list; with True both
			' are rebuilt from the principal's Sites.
			ResetWorkingOptions(cancel)
			' VB string comparison treats Nothing and "" as equal, so this assignment changes
			' nothing if no filter text was ever set.
			SiteFilterText = String.Empty
		End If
	End Sub
	''' <summary>
	''' Runs on the worker thread; Dispatcher.Invoke blocks it until the UI-thread work below has
	''' finished.
	''' </summary>
	Private Sub BeginWorkingSitesSwitch()
		If _mainWindowReference IsNot Nothing Then
			_mainWindowReference.Dispatcher.Invoke(New WorkingSitesChangedDel(AddressOf Me.WorkingSitesSwitchNavigateHome), System.Windows.Threading.DispatcherPriority.Normal, Nothing)
		End If
	End Sub
	Private Delegate Sub WorkingSitesChangedDel()
	''' <summary>
	''' Executes on the UI thread, as closing windows and rebuilding the menu require.
	''' </summary>
	Private Sub WorkingSitesSwitchNavigateHome()
		If _mainWindowReference IsNot Nothing Then
			Dim isForced As Boolean
			isForced = (ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites)

			' Map dialogs close only if their site left the principal's Sites, other dialogs close
			' unless they show a StatusDock, and in forced mode StatusDock dialogs close as well.
			' Example: Sites goes from A,B to A; the map for B closes and the map for A stays
			' open.
			For Each win In System.Windows.Application.Current.Windows
				If TypeOf win Is ValvivioDialogWindow Then
					Dim w = CType(win, ValvivioDialogWindow)
					Dim shouldClose As Boolean = False
					If (TypeOf w.Content Is AuroraMap) Then
						If Not _associatedUser.Sites.Contains(DirectCast(w.Content, AuroraMap).Site) Then
							shouldClose = True
						End If
					ElseIf Not TypeOf win.Content Is StatusDock OrElse isForced Then
						shouldClose = True
					End If

					If shouldClose Then
						w.Close()
					End If
				End If
			Next


			'Reset the menu bar to reflect our working site selection
			_mainWindowReference.RebuildMenuBar()

			'send back to main window/form
			_mainWindowReference.NavigateHome()
			' The system health check only follows a forced selection.
			If isForced Then
				_mainWindowReference.CheckSystemHealth()
			End If
		End If
	End Sub
	''' <summary>
	''' Same dispatcher hand-off as BeginWorkingSitesSwitch, but it only updates the UI to the new
	''' sites, with no dialog sweep or navigation.
	''' </summary>
	Private Sub BeginAddWorkingSites()
		If _mainWindowReference IsNot Nothing Then
			_mainWindowReference.Dispatcher.Invoke(New AddWorkingSitesChangedDel(AddressOf Me.AddWorkingSitesSwitch), System.Windows.Threading.DispatcherPriority.Normal, Nothing)
		End If
	End Sub
	Private Delegate Sub AddWorkingSitesChangedDel()
	Private Sub AddWorkingSitesSwitch()
		If _mainWindowReference IsNot Nothing Then
			_mainWindowReference.UpdateUIToWorkingSites()
		End If
	End Sub
	''' <summary>
	''' Rebuilds the committed list, the options list and the temp list, then notifies the bound
	''' visibility properties. fromPrincipal True copies the principal's Sites into both the
	''' committed and the temp list; False copies the temp list into the committed list.
	''' </summary>
	Friend Sub ResetWorkingOptions(ByVal fromPrincipal As Boolean)
		'Build the working sites selected
		If _workingSitesSelected Is Nothing Then
			' Only reached when the field is Nothing; this branch seeds from the preferred sites
			' instead of from the temp list or Sites.
			_workingSitesSelected = New ObservableCollection(Of Site)(_associatedUser.Preferences.PreferredSites)
		Else
			_workingSitesSelected.Clear()
			If Not fromPrincipal Then
				For Each s In TempWorkingSitesSelected
					_workingSitesSelected.Add(s)
				Next
			Else
				TempWorkingSitesSelected.Clear()
				If _associatedUser IsNot Nothing Then
					For Each s In _associatedUser.Sites
						_workingSitesSelected.Add(s)
						TempWorkingSitesSelected.Add(s)
					Next
				End If
			End If
		End If

		'Build working options
		If _workingSiteOptions Is Nothing Then
			_workingSiteOptions = New ObservableCollection(Of Site)(_associatedUser.EnrolledSites)
		Else
			_workingSiteOptions.Clear()
			If _associatedUser IsNot Nothing Then
				For Each s In _associatedUser.EnrolledSites
					' Options are the enrolled sites minus the committed list, which keeps the two
					' lists disjoint.
					If Not _workingSitesSelected.Contains(s) Then
						_workingSiteOptions.Add(s)
					End If
				Next
			End If
		End If
		If _associatedUser IsNot Nothing Then
			' Picking every enrolled site is stored the same way as picking none. Example: 5
			' enrolled sites and 5 in the temp list clears it to the empty all-sites state. Only
			' the counts are compared.
			If TempWorkingSitesSelected.Count = _associatedUser.EnrolledSites.Count Then
				TempWorkingSitesSelected.Clear()
			End If
		End If
		'Reset the menu bar to reflect our working site selection
		If Not fromPrincipal AndAlso _mainWindowReference IsNot Nothing Then
			_mainWindowReference.RebuildMenuBar()
		End If


		'update properties
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesEditControlsVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedWorkingSitesEditControlsVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingWithAllSitesVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedWorkingWithAllSitesVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesEnabled"))
	End Sub
	''' <summary>
	''' Only the pending list changes; the views are refreshed separately by
	''' RaiseSelectionNotificationChanges.
	''' </summary>
	Public Sub SelectSite(ByVal s As Site)
		If Not TempWorkingSitesSelected.Contains(s) Then
			TempWorkingSitesSelected.Add(s)
		End If
	End Sub
	Public Sub UnselectSite(ByVal s As Site)
		If TempWorkingSitesSelected.Contains(s) Then
			TempWorkingSitesSelected.Remove(s)
		End If
	End Sub
	''' <summary>
	''' GetDefaultView returns the same filtered views held in _view and _viewSelected, so only
	''' sites currently passing the filter are added. Example: with filter "north" only the visible
	''' northern options are ticked.
	''' </summary>
	Public Sub SelectAll()
		For Each i In System.Windows.Data.CollectionViewSource.GetDefaultView(WorkingSiteOptions)
			If Not TempWorkingSitesSelected.Contains(i) Then
				TempWorkingSitesSelected.Add(i)
			End If
		Next
		For Each i In System.Windows.Data.CollectionViewSource.GetDefaultView(WorkingSitesSelected)
			If Not TempWorkingSitesSelected.Contains(i) Then
				TempWorkingSitesSelected.Add(i)
			End If
		Next
		_view.Refresh()
		_viewSelected.Refresh()
	End Sub
	''' <summary>
	''' Visible options are removed from the temp list first. The items exposed by the temp list's
	''' own view are then copied into a list, because removing them while enumerating the view would
	''' fail.
	''' </summary>
	Public Sub UnselectAll()
		Dim selected As List(Of Site)
		For Each i In System.Windows.Data.CollectionViewSource.GetDefaultView(WorkingSiteOptions)
			If TempWorkingSitesSelected.Contains(i) Then
				TempWorkingSitesSelected.Remove(i)
			End If
		Next
		selected = New List(Of Site)
		For Each i In System.Windows.Data.CollectionViewSource.GetDefaultView(TempWorkingSitesSelected)
			selected.Add(i)
		Next
		For Each i In selected
			TempWorkingSitesSelected.Remove(i)
		Next
		_view.Refresh()
		_viewSelected.Refresh()
	End Sub
	''' <summary>
	''' Before the sort changes, the visible lists are reconciled with the pending choice: unticked
	''' sites go back to the options and ticked ones move to the selected list.
	''' </summary>
	Public Property SortIsAscending() As Boolean
		Get
			Return _sortIsAsc
		End Get
		Set(ByVal value As Boolean)
			If value <> _sortIsAsc Then
				_sortIsAsc = value

				For Each item As Site In WorkingSitesSelected.ToList
					If Not TempWorkingSitesSelected.Contains(item) Then
						WorkingSitesSelected.Remove(item)
						WorkingSiteOptions.Add(item)
					End If
				Next
				For Each item As Site In TempWorkingSitesSelected.ToList
					If Not WorkingSitesSelected.Contains(item) Then
						WorkingSitesSelected.Add(item)
						WorkingSiteOptions.Remove(item)
					End If
				Next
				'Reset the views sort by, if we've done work
				If _view IsNot Nothing Then
					_view.SortDescriptions.RemoveAt(0)
					_view.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", If(_sortIsAsc, System.ComponentModel.ListSortDirection.Ascending, System.ComponentModel.ListSortDirection.Descending)))

					_viewSelected.SortDescriptions.RemoveAt(0)
					_viewSelected.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", If(_sortIsAsc, System.ComponentModel.ListSortDirection.Ascending, System.ComponentModel.ListSortDirection.Descending)))
				End If
				RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("SortIsAscending"))
			End If
		End Set
	End Property
	Public Property MainWindowReference() As MainWindow
		Get
			Return _mainWindowReference
		End Get
		Set(ByVal value As MainWindow)
			_mainWindowReference = value
		End Set
	End Property
	''' <summary>
	''' Applies the same reconciliation as SortIsAscending, so a filter change also moves the
	''' pending choices between the two lists.
	''' </summary>
	Public Property SiteFilterText As String
		Get
			Return _siteFilterText
		End Get
		Set(ByVal value As String)
			If _siteFilterText <> value Then

				_siteFilterText = value

				For Each item As Site In WorkingSitesSelected.ToList
					If Not TempWorkingSitesSelected.Contains(item) Then
						WorkingSitesSelected.Remove(item)
						WorkingSiteOptions.Add(item)
					End If
				Next
				For Each item As Site In TempWorkingSitesSelected.ToList
					If Not WorkingSitesSelected.Contains(item) Then
						WorkingSitesSelected.Add(item)
						WorkingSiteOptions.Remove(item)
					End If
				Next

				' Normally only the options list is filtered and the selected list shows
				' everything. When every site is selected the options are empty, so the filter
				' moves to the selected list instead. Example: 3 of 3 sites selected and "a" typed
				' shows only selected sites whose name contains "a".
				If _view IsNot Nothing AndAlso _workingSiteOptions.Count > 0 Then
					_view.Refresh()
					_viewSelected.Filter = Nothing
				ElseIf _viewSelected IsNot Nothing AndAlso _workingSiteOptions.Count = 0 Then
					If _viewSelected.Filter Is Nothing Then
						_viewSelected.Filter = AddressOf AvailableSiteFilter
					End If
					_viewSelected.Refresh()
				End If

				RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("SiteFilterText"))
			End If
		End Set
	End Property

	'Derived Stuff
	Public ReadOnly Property UserLoggedInVisibility As Visibility
		Get
			If UserLoggedIn Then
				Return Visibility.Visible
			End If
			Return Visibility.Collapsed
		End Get
	End Property
	Public ReadOnly Property InvertedUserLoggedInVisibility As Visibility
		Get
			If UserLoggedIn Then
				Return Visibility.Collapsed
			End If
			Return Visibility.Visible
		End Get
	End Property
	''' <summary>
	''' True only for an authenticated identity with one of the three listed authentication types;
	''' each read also records the result in _previousUserLoggedIn.
	''' </summary>
	Public ReadOnly Property UserLoggedIn As Boolean
		Get
			If System.Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated AndAlso _
				((System.Threading.Thread.CurrentPrincipal.Identity.AuthenticationType = "ValvivioAuthentication" OrElse System.Threading.Thread.CurrentPrincipal.Identity.AuthenticationType = "Kerberos") OrElse System.Threading.Thread.CurrentPrincipal.Identity.AuthenticationType = "NTLM") Then
				'we have a valid user in memory
				_previousUserLoggedIn = True
				Return True
			End If
			_previousUserLoggedIn = False
			Return False
		End Get
	End Property
	''' <summary>
	''' Visible only with a main window, a logged-in user and an edit in progress.
	''' </summary>
	Public ReadOnly Property WorkingSitesEditControlsVisibility As Visibility
		Get
			If _mainWindowReference IsNot Nothing Then
				If UserLoggedIn Then
					If _isEditing Then
						Return Visibility.Visible
					End If
					Return Visibility.Collapsed
				End If
				Return Visibility.Collapsed
			End If
			Return Visibility.Collapsed
		End Get
	End Property
	''' <summary>
	''' Not a plain inverse: with no main window or no logged-in user both this and the non-inverted
	''' property are Collapsed.
	''' </summary>
	Public ReadOnly Property InvertedWorkingSitesEditControlsVisibility As Visibility
		Get
			If _mainWindowReference IsNot Nothing Then
				If UserLoggedIn Then
					If _isEditing Then
						Return Visibility.Collapsed
					End If
					Return Visibility.Visible
				End If
				Return Visibility.Collapsed
			End If
			Return Visibility.Collapsed
		End Get
	End Property
	''' <summary>
	''' The all-sites state is either an empty committed list or one as long as the enrolled list.
	''' Example: with 4 enrolled sites, 0 or 4 selected shows it. _associatedUser must be set once a
	''' user is logged in.
	''' </summary>
	Public ReadOnly Property WorkingWithAllSitesVisibility As Visibility
		Get
			If UserLoggedIn Then
				If _workingSitesSelected.Count = 0 OrElse _workingSitesSelected.Count = _associatedUser.EnrolledSites.Count Then
					Return Visibility.Visible
				End If
				Return Visibility.Collapsed
			End If
			Return Visibility.Collapsed
		End Get
	End Property
	Public ReadOnly Property InvertedWorkingWithAllSitesVisibility As Visibility
		Get
			If UserLoggedIn Then
				If _workingSitesSelected.Count <> 0 AndAlso _workingSitesSelected.Count <> _associatedUser.EnrolledSites.Count Then
					Return Visibility.Visible
				End If
				Return Visibility.Collapsed
			End If
			Return Visibility.Collapsed
		End Get
	End Property
	''' <summary>
	''' Without a main window the list is always editable; with one it is editable only during an
	''' edit by a logged-in user.
	''' </summary>
	Public ReadOnly Property WorkingSitesEnabled As Boolean
		Get
			If _mainWindowReference IsNot Nothing Then
				If UserLoggedIn AndAlso _isEditing Then
					Return True
				Else
					Return False
				End If
			Else
				Return True
			End If
		End Get
	End Property
	Public ReadOnly Property WorkingSiteOptions As ObservableCollection(Of Site)
		Get
			Return _workingSiteOptions
		End Get
	End Property
	Public ReadOnly Property WorkingSitesSelected As ObservableCollection(Of Site)
		Get
			Return _workingSitesSelected
		End Get
	End Property
	''' <summary>
	''' Only the workers are wired here; the user, lists and views are bound later by
	''' CheckUserLoggedIn.
	''' </summary>
	Public Sub New()
		_workingSitesSwitchBGWorker = New System.ComponentModel.BackgroundWorker()
		AddHandler _workingSitesSwitchBGWorker.DoWork, Sub() BeginWorkingSitesSwitch()
		_addWorkingSitesBGWorker = New System.ComponentModel.BackgroundWorker()
		AddHandler _addWorkingSitesBGWorker.DoWork, Sub() BeginAddWorkingSites()
	End Sub
	''' <summary>
	''' Rebinds only when a user is logged in and the current principal differs from the associated
	''' one, so repeated calls for the same user do nothing.
	''' </summary>
	Public Sub CheckUserLoggedIn()
		If UserLoggedIn AndAlso (_associatedUser Is Nothing OrElse Not _associatedUser.Equals(System.Threading.Thread.CurrentPrincipal)) Then
			'reset associatedUser
			If _associatedUser IsNot Nothing Then
				RemoveHandler _associatedUser.EnrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChanged
				' The forced list and its view hold the previous operator's enrolled sites; they are
				' dropped so the next read of WorkingSitesCollection builds them for this operator.
				RemoveHandler _associatedUser.EnrolledSites.CollectionChanged, AddressOf WorkingSitesCollectionChanged
				_workingSitesCollection = Nothing
				_forcedWorkingSitesView = Nothing
			End If
			' The current principal must be a ValvivioPrincipal here; otherwise the implicit
			' conversion fails.
			_associatedUser = System.Threading.Thread.CurrentPrincipal
			'reset working sites selected
			If _workingSitesSelected Is Nothing Then
				' A new user starts from their preferred sites, and the options are the enrolled
				' sites not among them.
				_workingSitesSelected = New ObservableCollection(Of Site)(_associatedUser.Preferences.PreferredSites)
			Else
				_workingSitesSelected.Clear()
				For Each s In _associatedUser.Preferences.PreferredSites
					_workingSitesSelected.Add(s)
				Next
			End If
			'reset working options
			If _workingSiteOptions Is Nothing Then
				_workingSiteOptions = New ObservableCollection(Of Site)(_associatedUser.EnrolledSites)
			Else
				_workingSiteOptions.Clear()
				For Each s In _associatedUser.EnrolledSites
					If Not _workingSitesSelected.Contains(s) Then
						_workingSiteOptions.Add(s)
					End If
				Next
			End If
			'rebuild the options view
			If _view Is Nothing Then
				_view = System.Windows.Data.CollectionViewSource.GetDefaultView(_workingSiteOptions)
				' New views start ascending by DisplayName, matching _sortIsAsc, which
				' SortIsAscending later flips.
				_sortIsAsc = True
				_view.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", System.ComponentModel.ListSortDirection.Ascending))
				_view.Filter = AddressOf AvailableSiteFilter
			End If
			'rebuild the selected view
			If _viewSelected Is Nothing Then
				_viewSelected = System.Windows.Data.CollectionViewSource.GetDefaultView(_workingSitesSelected)
				_viewSelected.SortDescriptions.Add(New System.ComponentModel.SortDescription("DisplayName", System.ComponentModel.ListSortDirection.Ascending))
				_viewSelected.Filter = AddressOf AvailableSiteFilter
			End If
			'up date the visibility and Enablity and enrollment
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("UserLoggedIn"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("UserLoggedInVisibility"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedUserLoggedInVisibility"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("EnrollNewPeopleInAllSites"))
			RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesCollection"))
			' Site additions and removals on the principal's enrolled sites are mirrored into the
			' lists.
			AddHandler _associatedUser.EnrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChanged
		End If
	End Sub
	''' <summary>
	''' Re-raises change notifications so bindings re-read the edit state and the all-sites
	''' visibility without anything else changing.
	''' </summary>
	Public Sub CheckWorkingSites()
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesEnabled"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingSitesEditControlsVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedWorkingSitesEditControlsVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingWithAllSitesVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedWorkingWithAllSitesVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("EnrolledSites"))
	End Sub
	''' <summary>
	''' Case-insensitive substring match on DisplayName via ToUpper; an empty filter passes
	''' everything. Sites in the temp list always pass, so pending choices never disappear while
	''' filtering. Example: "ea" matches "East".
	''' </summary>
	Private Function AvailableSiteFilter(ByVal item As Object) As Boolean
		Dim retVal As Boolean = True
		Dim tmpItem As Site
		If Not String.IsNullOrEmpty(SiteFilterText) Then
			tmpItem = TryCast(item, Site)
			If tmpItem IsNot Nothing Then
				retVal = (tmpItem.DisplayName.ToUpper.Contains(SiteFilterText.ToUpper) OrElse TempWorkingSitesSelected.Contains(tmpItem))
			End If
		End If
		Return retVal
	End Function
	''' <summary>
	''' Ignored during an edit so the user's pending choice is not disturbed. Additions and removals
	''' on the enrolled sites are matched by ID; other actions only refresh the views. The handler
	''' is attached only after both views exist, which the refreshes below rely on.
	''' </summary>
	Private Sub EnrolledSitesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		If _isEditing Then Exit Sub

		If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then
			If e.NewItems.Count > 0 Then
				For Each i In e.NewItems
					' i is late-bound, so the id member is resolved at run time and must hold a
					' Guid.
					Dim id = CType(i.id, Guid)
					' With a specific selection, a new site joins the selection; when the
					' committed list is empty (all sites) it goes to the options instead.
					If _workingSitesSelected.Count > 0 Then
						If _workingSitesSelected.FirstOrDefault(Function(x) Object.Equals(x.ID, id)) Is Nothing Then
							_workingSitesSelected.Add(i)
						End If
					Else
						If _workingSiteOptions.FirstOrDefault(Function(x) Object.Equals(x.ID, id)) Is Nothing Then
							_workingSiteOptions.Add(i)
						End If
					End If

					If TempWorkingSitesSelected.FirstOrDefault(Function(x) Object.Equals(x.ID, id)) Is Nothing Then
						TempWorkingSitesSelected.Add(i)
					End If
				Next
			End If
		ElseIf e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove Then
			If e.OldItems.Count > 0 Then
				'e.OldStartingIndex will tell us where in the collection we removed the item
				For Each i In e.OldItems
					' A removed site is dropped from all three lists wherever its ID is found.
					Dim id = CType(i.id, Guid)
					If _workingSitesSelected.FirstOrDefault(Function(x) Object.Equals(x.ID, id)) IsNot Nothing Then
						_workingSitesSelected.Remove(i)
					End If
					If _workingSiteOptions.FirstOrDefault(Function(x) Object.Equals(x.ID, id)) IsNot Nothing Then
						_workingSiteOptions.Remove(i)
					End If
					If TempWorkingSitesSelected.FirstOrDefault(Function(x) Object.Equals(x.ID, id)) IsNot Nothing Then
						TempWorkingSitesSelected.Remove(i)
					End If
				Next
			End If
		End If

		'Update the associated views to reflect all of these events
		_view.Refresh()
		_viewSelected.Refresh()
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("WorkingWithAllSitesVisibility"))
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedWorkingWithAllSitesVisibility"))
	End Sub
	''' <summary>
	''' No property of this view model fails validation.
	''' </summary>
	Public Overrides Function Validate(ByVal propertyName As String) As Boolean
		Return True
	End Function

	''' <summary>
	''' On first read the temp list is seeded with a copy of the committed list, so later edits to
	''' it leave the committed list untouched.
	''' </summary>
	Public ReadOnly Property TempWorkingSitesSelected As ObservableCollection(Of Site)
		Get
			If _tempWorkingSitesSelected Is Nothing Then
				_tempWorkingSitesSelected = New ObservableCollection(Of Site)(WorkingSitesSelected.ToList)
			End If
			Return _tempWorkingSitesSelected
		End Get
	End Property
	''' <summary>
	''' The filter always passes temp-list members, so a change to the temp list can change what the
	''' views show; hence both refreshes.
	''' </summary>
	Friend Sub RaiseSelectionNotificationChanges()
		If _view IsNot Nothing Then
			_view.Refresh()
		End If
		If _viewSelected IsNot Nothing Then
			_viewSelected.Refresh()
		End If
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("TempWorkingSitesSelected"))
	End Sub
	Friend Sub RaiseSelectedListChanged()
		RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("TempWorkingSitesSelected"))
	End Sub

	'Force Working sites Stuff
	Private Shared _workingSitesCollection As HelperClasses.MTObservableCollection(Of Site)
	''' <summary>
	''' Built on first read only when the current principal is a ValvivioPrincipal; otherwise
	''' Nothing is returned. The view sorts by CustomUniqueIdentifier when custom site identifiers
	''' are enabled, and by Name otherwise.
	''' </summary>
	Public ReadOnly Property WorkingSitesCollection As HelperClasses.MTObservableCollection(Of Site)
		Get
			Dim currPrincipal As ValvivioPrincipal
			If _workingSitesCollection Is Nothing AndAlso TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
				currPrincipal = System.Threading.Thread.CurrentPrincipal
				_workingSitesCollection = New HelperClasses.MTObservableCollection(Of Site)(currPrincipal.EnrolledSites)
				AddHandler currPrincipal.EnrolledSites.CollectionChanged, AddressOf WorkingSitesCollectionChanged
				If _forcedWorkingSitesView Is Nothing Then
					_forcedWorkingSitesView = System.Windows.Data.CollectionViewSource.GetDefaultView(_workingSitesCollection)
					' Also resets the shared _sortIsAsc used by the DisplayName views.
					_sortIsAsc = True
					_sortDirection = "ASC"
					If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
						_forcedWorkingSitesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("CustomUniqueIdentifier", System.ComponentModel.ListSortDirection.Ascending))
						_sortOn = "CustomUniqueIdentifier"
					Else
						_forcedWorkingSitesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("Name", System.ComponentModel.ListSortDirection.Ascending))
						_sortOn = "Name"
					End If
					_forcedWorkingSitesView.Filter = AddressOf ForcedWorkingSiteFilter
				End If
			End If
			Return _workingSitesCollection
		End Get
	End Property
	''' <summary>
	''' Shared handler that mirrors additions and removals on the principal's enrolled sites into
	''' the shared list, skipping duplicates. It does nothing once the list has been dropped, and
	''' ignores other actions.
	''' </summary>
	Private Shared Sub WorkingSitesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		If _workingSitesCollection Is Nothing Then Exit Sub
		Select Case e.Action
			Case Collections.Specialized.NotifyCollectionChangedAction.Add
				For Each i As Site In e.NewItems
					If Not _workingSitesCollection.Contains(i) Then
						_workingSitesCollection.Add(i)
					End If
				Next
			Case Collections.Specialized.NotifyCollectionChangedAction.Remove
				For Each i As Site In e.OldItems
					If _workingSitesCollection.Contains(i) Then
						_workingSitesCollection.Remove(i)
					End If
				Next
		End Select
	End Sub
	''' <summary>
	''' Clears both the pending and the committed lists before Sites is reset, then starts one of
	''' the two workers. Example: forced BeginEdit passes an empty list with redirect True, so the
	''' full dialog sweep and navigation run.
	''' </summary>
	Friend Sub SetWorkingSites(ByVal sites As List(Of Site), ByVal redirectToMainPage As Boolean)
		TempWorkingSitesSelected.Clear()
		WorkingSitesSelected.Clear()
		_associatedUser.Sites.Reset(sites)
		If redirectToMainPage Then
			_workingSitesSwitchBGWorker.RunWorkerAsync()
		Else
			_addWorkingSitesBGWorker.RunWorkerAsync()
		End If
	End Sub


	'Force Working Sites Filter Stuff
	Private _forcedWorkingSitesView As System.Windows.Data.CollectionView
	Private _selectedForcedWorkingSites As HelperClasses.MTObservableCollection(Of Site)
	''' <summary>
	''' Created empty on first read.
	''' </summary>
	Public ReadOnly Property SelectedForcedWorkingSites As HelperClasses.MTObservableCollection(Of Site)
		Get
			If _selectedForcedWorkingSites Is Nothing Then
				_selectedForcedWorkingSites = New HelperClasses.MTObservableCollection(Of Site)
			End If
			Return _selectedForcedWorkingSites
		End Get
	End Property
	Private _customSiteIDFilterText As String
	Public Property CustomSiteIDFilterText As String
		Get
			Return Me._customSiteIDFilterText
		End Get
		Set(ByVal value As String)
			' Before the forced view exists the value is discarded, not stored; the same holds for
			' the name and description filters.
			If _forcedWorkingSitesView IsNot Nothing Then
				Me._customSiteIDFilterText = value
				_forcedWorkingSitesView.Refresh()
				Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("CustomSiteIDFilterText"))
			End If
		End Set
	End Property
	Private _nameFilterText As String
	Public Property NameFilterText As String
		Get
			Return Me._nameFilterText
		End Get
		Set(ByVal value As String)
			If _forcedWorkingSitesView IsNot Nothing Then
				Me._nameFilterText = value
				_forcedWorkingSitesView.Refresh()
				Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("NameFilterText"))
			End If
		End Set
	End Property
	Private _descriptionFilterText As String
	Public Property DescriptionFilterText As String
		Get
			Return Me._descriptionFilterText
		End Get
		Set(ByVal value As String)
			If _forcedWorkingSitesView IsNot Nothing Then
				Me._descriptionFilterText = value
				_forcedWorkingSitesView.Refresh()
				Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("DescriptionFilterText"))
			End If
		End Set
	End Property
	''' <summary>
	''' A site must match every non-blank filter, each as a case-insensitive substring;
	''' whitespace-only filters are ignored and non-Site items pass. Example: ID filter "7" with
	''' blank name and description keeps every site whose identifier contains 7.
	''' </summary>
	Private Function ForcedWorkingSiteFilter(ByVal item As Object) As Boolean
		Dim retVal As Boolean = True
		Dim tmpItem As Site
		tmpItem = TryCast(item, Site)
		If tmpItem IsNot Nothing Then
			'We have a valid item
			Dim useIDFilter = Not String.IsNullOrWhiteSpace(Me.CustomSiteIDFilterText)
			Dim useNameFilter = Not String.IsNullOrWhiteSpace(Me.NameFilterText)
			Dim useDescriptionFilter = Not String.IsNullOrWhiteSpace(Me.DescriptionFilterText)
			If (Not useIDFilter OrElse tmpItem.CustomUniqueIdentifier.ToUpper.Contains(Me.CustomSiteIDFilterText.ToUpper)) AndAlso
				(Not useNameFilter OrElse tmpItem.Name.ToUpper.Contains(Me.NameFilterText.ToUpper)) AndAlso
				(Not useDescriptionFilter OrElse tmpItem.Description.ToUpper.Contains(Me.DescriptionFilterText.ToUpper)) Then
				Return True
			Else
				Return False
			End If
		End If
		Return retVal
	End Function
	Public ReadOnly Property CustomSiteIDVisibility As System.Windows.Visibility
		Get
			If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
				Return Visibility.Visible
			End If
			Return Visibility.Collapsed
		End Get
	End Property
	Public ReadOnly Property CustomSiteIDWidth As Integer
		Get
			If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
				' A width of 0 hides the identifier column when custom identifiers are off.
				Return 150
			End If
			Return 0
		End Get
	End Property
	Private _sortOn As String
	Public Property SortOn As String
		Get
			' With custom identifiers off the getter always reports Name, whatever was stored.
			If ApplicationSettings.AppSettings Is Nothing OrElse ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled = False Then
				Return "Name"
			Else
				Return Me._sortOn
			End If
		End Get
		Set(ByVal value As String)
			' Anything other than the two supported property names falls back to Name. The setter
			' needs the forced view to exist, and re-sorts through the getter, so Name is used
			' whenever custom identifiers are off.
			If Not (value = "CustomUniqueIdentifier" Or value = "Name") Then
				value = "Name"
			End If
			Me._sortOn = value
			_forcedWorkingSitesView.SortDescriptions.Clear()
			_forcedWorkingSitesView.SortDescriptions.Add(New System.ComponentModel.SortDescription(Me.SortOn, If(Me._sortIsAsc, System.ComponentModel.ListSortDirection.Ascending, System.ComponentModel.ListSortDirection.Descending)))
			Me._forcedWorkingSitesView.Refresh()
			Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("SortOn"))
		End Set
	End Property
	Private _sortDirection As String
	Public Property SortDirection As String
		Get
			Return Me._sortDirection
		End Get
		Set(ByVal value As String)
			' Input is upper-cased and anything other than ASC or DESC becomes ASC. Example:
			' "desc" becomes "DESC", which sets _sortIsAsc False and re-sorts descending on the
			' current SortOn field.
			value = value.ToUpper
			If Not (value = "ASC" Or value = "DESC") Then
				value = "ASC"
			End If
			Me._sortDirection = value

			Select Case Me._sortDirection
				Case "ASC"
					Me._sortIsAsc = True
				Case "DESC"
					Me._sortIsAsc = False
			End Select
			_forcedWorkingSitesView.SortDescriptions.Clear()
			_forcedWorkingSitesView.SortDescriptions.Add(New System.ComponentModel.SortDescription(Me.SortOn, If(Me._sortIsAsc, System.ComponentModel.ListSortDirection.Ascending, System.ComponentModel.ListSortDirection.Descending)))
			Me._forcedWorkingSitesView.Refresh()
			Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("SortDirection"))
		End Set
	End Property
End Class
