Imports System.Reflection
Imports Valvivio.BubbleBarMenuManager
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Threading
Imports Valvivio.ResourceTools
Imports Telerik.ReportViewer.Wpf
Imports Telerik.Windows.Controls.ParentOfTypeExtensions
Imports System.Diagnostics

Partial Public Class MainWindow
	Inherits Window

	Friend WithEvents _bubbleBar As BubbleBarMenuManager

#Region "Methods - Bubble bar"

	''' <summary>
	''' Goes through the list of menu items and rebuilds a List(Of MenuItem) that can be used to create the bubble bar menu
	''' </summary>
	''' <remarks></remarks>
	Friend Sub RebuildMenuBar() Handles _bubbleBar.MenuChanged

		Dim listOfItems As New List(Of MenuItem)()
		' Assigning a new instance to this WithEvents field moves the MenuChanged handler onto it,
		' so later changes from the new manager come back to this method.
		_bubbleBar = New BubbleBarMenuManager()
		Dim currentItem As MenuItem
		Dim currentSubItem As MenuItem

		' DVR entries always build three levels. Other entries become containers when their
		' sub-items have children, or clickable leaves when they do not.
		For Each bubbleItem In _bubbleBar.MenuItems
			currentItem = New MenuItem()
			currentItem.DataContext = bubbleItem
			currentItem.SetValue(AutomationProperties.AutomationIdProperty, bubbleItem.DetailsKey)

			AddHandler currentItem.MouseEnter, AddressOf theIcon_MouseEnter
			AddHandler currentItem.MouseLeave, AddressOf MenuItemRoot_MouseLeave

			'Add in sub-menus
			If bubbleItem.DetailsKey = "DVR" Then 'DVR cameras are displayed by name , not by unit #
				For Each currentSubItemTemp In bubbleItem.SubMenu
					currentSubItem = New MenuItem()
					currentSubItem.DataContext = currentSubItemTemp
					currentSubItem.Header = currentSubItemTemp.Details
					For Each dvrSubItem In currentSubItemTemp.SubMenu
						Dim dvrMenuItem = New MenuItem()
						dvrMenuItem.DataContext = dvrSubItem
						dvrMenuItem.Header = dvrSubItem.Details
						dvrMenuItem.SetValue(AutomationProperties.AutomationIdProperty, dvrSubItem.DetailsKey)
						AddHandler dvrMenuItem.Click, AddressOf BubbleBarMenuItem_Click
						AddHandler dvrMenuItem.MouseEnter, AddressOf MenuItemRoot_MouseLeave
						currentSubItem.Items.Add(dvrMenuItem)
					Next
					currentItem.Items.Add(currentSubItem)
				Next
			Else
				For Each currentSubItemTemp In bubbleItem.SubMenu
					currentSubItem = New MenuItem()
					currentSubItem.DataContext = currentSubItemTemp
					currentSubItem.Header = currentSubItemTemp.Details
					' Only leaf items get a Click handler, so opening a container never triggers
					' navigation.
					If currentSubItemTemp.SubMenu.Count > 0 Then
						For Each sspItem In currentSubItemTemp.SubMenu
							Dim sspMenuItem = New MenuItem()
							sspMenuItem.DataContext = sspItem
							sspMenuItem.Header = sspItem.Details
							sspMenuItem.SetValue(AutomationProperties.AutomationIdProperty, sspItem.DetailsKey)
							AddHandler sspMenuItem.Click, AddressOf BubbleBarMenuItem_Click
							AddHandler sspMenuItem.MouseEnter, AddressOf MenuItemRoot_MouseLeave
							currentSubItem.Items.Add(sspMenuItem)
						Next
					Else
						currentSubItem.SetValue(AutomationProperties.AutomationIdProperty, currentSubItemTemp.DetailsKey)
						AddHandler currentSubItem.Click, AddressOf BubbleBarMenuItem_Click
						AddHandler currentSubItem.MouseEnter, AddressOf MenuItemRoot_MouseLeave
					End If

					currentItem.Items.Add(currentSubItem)
				Next
			End If

			listOfItems.Add(currentItem)
		Next
		' Replacing ItemsSource discards the previous MenuItems together with their handlers.
		BubbleBarMenu.ItemsSource = listOfItems
	End Sub

#End Region

#Region "Methods - Events"

#Region "Refresh Map when Site Page Refreshed"

	''' <summary>
	''' Called when a site is deleted through the site page. Refreshes the active map by emptying it
	''' </summary>
	''' <param name="removedWorkingSite"></param>
	''' <remarks></remarks>
	Friend Sub RefreshActiveMapWindow(ByVal removedWorkingSite As Site)
		Dim removedSiteMapWindow As Map = Nothing
		Dim removedSiteMapWindowContainer As ValvivioDialogWindow = Nothing

		' The first dialog hosting an AuroraMap of the removed site is examined.
		For Each openWindow In Application.Current.Windows
			If TypeOf openWindow Is ValvivioDialogWindow AndAlso TypeOf openWindow.Content Is AuroraMap AndAlso removedWorkingSite.Equals(CType(CType(openWindow.Content, AuroraMap).Map?.Parent, Site)) Then
				removedSiteMapWindowContainer = CType(openWindow, ValvivioDialogWindow)
				removedSiteMapWindow = CType(openWindow.Content, AuroraMap).Map
				Exit For
			End If
		Next

		'If a map for the site was found, refresh its top level item list and children
		If removedSiteMapWindowContainer IsNot Nothing AndAlso removedSiteMapWindow IsNot Nothing Then
			' The map's Parent is cast to Site. The map is emptied only when it belongs to the
			' deleted site.
			If removedWorkingSite.Equals(CType(removedSiteMapWindow.Parent, Site)) Then
				' Site is cleared before Load(Nothing) so the map holds no reference to the
				' removed site.
				CType(removedSiteMapWindowContainer.Content, AuroraMap).Site = Nothing
				CType(removedSiteMapWindowContainer.Content, AuroraMap).Load(Nothing)
			End If
		End If
	End Sub


#End Region

	''' <summary>
	''' Handler for when user permissions change
	''' </summary>
	Private Sub UserPermissionsChangedHandler()
		' The menu is rebuilt from a new manager so the items offered match the new permissions.
		RebuildMenuBar()
	End Sub

	''' <summary>
	''' Save button click event handler.  Main toolbar save will call save on the active
	''' child (page/control) window.  Each page or window will know how to save itself
	''' or should expose an interface to allow the main window to inform the child to
	''' save.
	''' </summary>
	Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
		' The Using block disposes the wait cursor even when a Save throws.
		Using wc As New WaitCursor()
			' Select Case on GetType matches the exact runtime type only, so a derived page type
			' falls through and nothing is saved. ContentFrame must hold a page here.
			Select Case ContentFrame.Content.GetType()
				Case GetType(PersonPage)
					personPage.Save()
				Case GetType(SiteInformation)
					If siteInformation.Save() Then
						' After a successful save, a user without the View-SiteInformation role is
						' sent back, but only when there is history to go back to.
						If Not Thread.CurrentPrincipal.IsInRole("View-SiteInformation") AndAlso ContentFrame.NavigationService.CanGoBack Then ContentFrame.NavigationService.GoBack()
					End If
				Case GetType(HardwareSetup)
					hardwareSetup.Save("")
				Case GetType(SoundSetup)
					soundSetup.Save()
				Case GetType(PrioritySetup)
					prioritySetup.Save()
				Case GetType(TransactionSetup)
					transactionSetup.Save()
				Case GetType(SiteOptionalFieldAssignment)
					assignSiteOptionalField.Save()
				Case GetType(Present3Setup)
					present3Setup.Save()
				Case GetType(GroupSetup)
					groupSetup.Save()
				Case GetType(GroupAccessLevelsSetup)
					groupAccessSetup.Save()
				Case GetType(TimeZoneSetup)
					timeZoneSetup.Save()
				Case GetType(AssignTimeZones)
					assignTimeZones.Save()
				Case GetType(SiteHolidaySetup)
					siteHolidaySetup.Save()
				Case GetType(ActiveMapTemplateEditor)
					activeMapSetup.Save()
				Case GetType(UserPage)
					userPage.Save()
				Case GetType(OptionalFieldSetup)
					optionalFieldSetup.Save()
				Case GetType(MasterHolidaySetup)
					masterHolidaySetup.Save()
				Case GetType(CardTemplateEditor)
					globalCardTemplateSetup.Save()
				Case GetType(ApplicationUtilities)
					applicationUtilities.Save()
					' After utilities are saved, the working-sites manager reloads language, login
					' state and working options, and then the banner text is refreshed.
					CurrentWorkingSitesManager.LanguageChanged()
					CurrentWorkingSitesManager.CheckUserLoggedIn()
					CurrentWorkingSitesManager.ResetWorkingOptions()
					RefreshBannerText()
				Case GetType(CustomTransactionNameSetup)
					customTransactionNameSetup.Save()
				Case GetType(LockdownSetup)
					lockdownSetup.Save()
				Case GetType(ScheduledTaskSetup)
					scheduledTaskSetup.Save()
				Case GetType(DatabaseMaintenanceSetup)
					databaseMaintenanceSetup.Save()
				Case GetType(TransactionReportPage)
					transactionReportPage.Save()
				Case GetType(SoftwareRegistrationPage)
					' The registration page is captured and subscribed only the first time, so
					' SoftwareRegistered has a single handler. A different page instance seen
					' later is not subscribed while this field is set.
					If _softwareRegistrationPage Is Nothing Then
						_softwareRegistrationPage = CType(ContentFrame.Content, SoftwareRegistrationPage)
						AddHandler _softwareRegistrationPage.SoftwareRegistered, AddressOf SoftwareWasRegistered
					End If
					softwareRegistrationPage.Save()
				Case GetType(AlarmWatchSetup)
					alarmWatchSetup.Save()
				Case GetType(TotalPeopleByHourReportPage)
					totalPeopleByHourReportPage.Save()
				Case GetType(UserPreferencesSetup)
					userPreferencePage.Save()
				Case GetType(KONEGlobalMaskSetup)
					koneGlobalMaskSetup.Save()
				Case GetType(CardFormatSetupPage)
					cardFormatSetupPage.Save()
				Case GetType(JalvaroSettingsPage)
					JalvaroSettings.Save()
			End Select
		End Using
	End Sub

	''' <summary>
	''' Refresh button click event handler.  Main toolbar refresh will call refresh on the active
	''' child (page/control) window.  Each page or window will know how to refresh itself.
	''' </summary>
	Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
		' When the database cannot be reached, no page is refreshed and the user is told the
		' connection was lost.
		If Not (DAL.DbExtensions.DatabaseState.CanConnect) Then
			MessageBox.Show(GetResource("DatabaseConnectionRefreshFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
		Else
			Using New WaitCursor()
				Select Case ContentFrame.Content.GetType()
					Case GetType(PersonSearch)
						personSearchPage.Refresh()
					Case GetType(PersonPage)
						personPage.Refresh()
					Case GetType(SiteInformation)
						siteInformation.Refresh()
					Case GetType(HardwareSetup)
						hardwareSetup.Refresh()
					Case GetType(SoundSetup)
						soundSetup.Refresh()
					Case GetType(PrioritySetup)
						prioritySetup.Refresh()
					Case GetType(TransactionSetup)
						transactionSetup.Refresh()
					Case GetType(SiteOptionalFieldAssignment)
						assignSiteOptionalField.Refresh()
					Case GetType(Present3Setup)
						present3Setup.Refresh(True)
					Case GetType(GroupSetup)
						groupSetup.Refresh()
					Case GetType(TimeZoneSetup)
						timeZoneSetup.Refresh()
					Case GetType(AssignTimeZones)
						assignTimeZones.Refresh()
					Case GetType(SiteHolidaySetup)
						siteHolidaySetup.Refresh()
					Case GetType(UserPage)
						userPage.Refresh()
					Case GetType(OptionalFieldSetup)
						optionalFieldSetup.Refresh()
					Case GetType(MasterHolidaySetup)
						masterHolidaySetup.Refresh()
					Case GetType(ApplicationUtilities)
						applicationUtilities.Refresh()
					Case GetType(CustomTransactionNameSetup)
						customTransactionNameSetup.Refresh()
					Case GetType(ScheduledTaskSetup)
						scheduledTaskSetup.Refresh()
					Case GetType(SiteHolidaySetup)
						siteHolidaySetup.Refresh()
					Case GetType(CardTemplateEditor)
						globalCardTemplateSetup.Refresh()
					Case GetType(ActiveMapTemplateEditor)
						activeMapSetup.Refresh()
					Case GetType(Present3Setup)
						present3Setup.Refresh(True)
					Case GetType(GroupAccessLevelsSetup)
						groupAccessSetup.Refresh()
					Case GetType(SoftwareRegistrationPage)
						softwareRegistrationPage.Refresh(True)
					Case GetType(AlarmWatchSetup)
						alarmWatchSetup.Refresh()
					Case GetType(DeviceImageSetup)
						deviceImageSetup.Refresh()
					Case GetType(UserSearch)
						_userSearchPage.Refresh()
					Case GetType(DatabaseMaintenanceSetup)
						databaseMaintenanceSetup.Refresh()
					Case GetType(DefaultDeviceImagesSetup)
						defaultDeviceImagesSetup.Refresh()
					Case GetType(DeviceStatusImagesSetup)
						deviceStatusImagesSetup.Refresh()
					Case GetType(SiteSearchPage)
						siteSearchPage.Refresh()
					Case GetType(TotalPeopleByHourReportPage)
						totalPeopleByHourReportPage.Refresh()
					Case GetType(UserPreferencesSetup)
						userPreferencePage.Refresh()
					Case GetType(KONEGlobalMaskSetup)
						koneGlobalMaskSetup.Refresh()
					Case GetType(CardFormatSetupPage)
						cardFormatSetupPage.Refresh()
					Case GetType(LockdownSetup)
						lockdownSetup.Refresh()
					Case GetType(RoomAvailablilitySearch)
						roomAvailablilitySearch.Refresh()
					Case GetType(JalvaroSettingsPage)
						JalvaroSettings.Refresh()
				End Select
			End Using
		End If
	End Sub

	''' <summary>
	''' Sets the relevant info for closing the popped up menu
	''' </summary>
	''' <param name="sender">The object on which the click event occurs, or is raised</param>
	''' <param name="e">The parameters for the mouse button event</param>
	''' <remarks></remarks>
	Private Sub ListBox_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
		' The popup is kept in a field because ClosePopup reads it from there rather than taking a
		' parameter.
		_clickSenderPopup = CType(sender, FrameworkElement).ParentOfType(Of Primitives.Popup)()
		ClosePopup()
	End Sub

	''' <summary>
	''' Close the popup object
	''' </summary>
	Private Sub ClosePopup()
		' IsOpen must be set on the popup's own dispatcher thread. From any other thread the
		' method re-invokes itself synchronously there.
		If _clickSenderPopup.Dispatcher.CheckAccess() Then
			_clickSenderPopup.IsOpen = False
		Else
			_clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), DispatcherPriority.Normal)
		End If
	End Sub

#Region "Events - Menu toggle handlers"

	''' <summary>
	''' Event handler for opening a context menu.
	''' </summary>
	''' <param name="sender">The context menu object</param>
	''' <param name="e">Event args</param>
	''' <remarks></remarks>
	Private Sub OpenMenu_Click(sender As Object, e As RoutedEventArgs)
		Dim currentContextMenu = TryCast(sender, ToggleButton)
		If currentContextMenu IsNot Nothing Then
			' Placement is set on every click so the menu always opens just below its toggle
			' button.
			currentContextMenu.ContextMenu.PlacementTarget = currentContextMenu
			currentContextMenu.ContextMenu.Placement = Primitives.PlacementMode.Bottom

			' The menu's open state follows the toggle. ContextMenu_Closed unchecks the toggle
			' when the menu closes by other means.
			If currentContextMenu.IsChecked Then
				currentContextMenu.ContextMenu.IsOpen = True
			Else
				currentContextMenu.ContextMenu.IsOpen = False
			End If
		End If

	End Sub

	''' <summary>
	''' When the menu is being closed, toggle button needs to be deselected
	''' </summary>
	''' <param name="sender">The context menu object</param>
	''' <param name="e">Event args</param>
	''' <remarks></remarks>
	Private Sub ContextMenu_Closed(sender As Object, e As RoutedEventArgs)
		' MenuToggle is reset whichever context menu raised Closed.
		MenuToggle.IsChecked = False
	End Sub

#End Region

#Region "Events - Context menu item handlers"

	''' <summary>
	''' Handles the Quit Item Clicked Event
	''' </summary>
	''' <param name="sender">The object on which the click event occurs, or is raised</param>
	''' <param name="e">The parameters for the routed event</param>
	''' <remarks></remarks>
	Private Sub QuitItem_Click(sender As Object, e As RoutedEventArgs)
		Close()
	End Sub

	''' <summary>
	''' Opens the help file
	''' </summary>
	''' <param name="sender">The object on which the click event occurs, or is raised</param>
	''' <param name="e">The parameters for the routed event</param>
	''' <remarks></remarks>
	Private Sub AuroraHelpItem_Click(sender As Object, e As RoutedEventArgs)
		Try
			'Trying to open the .chm help file
			Process.Start("AuroraClient.chm")
		Catch exc As Exception
			MessageBox.Show(GetResource("HelpFileNotFound", Nothing), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Stop)
		End Try
	End Sub

	''' <summary>
	''' Opens the demonstration videos
	''' </summary>
	''' <param name="sender">The object on which the click event occurs, or is raised</param>
	''' <param name="e">The parameters for the routed event</param>
	''' <remarks></remarks>
	Private Sub DemonstrationItem_Click(sender As Object, e As RoutedEventArgs)
		Try
			' The shell opens the address in the default browser. Any failure is reported as
			' having no internet connection.
			Process.Start("https://videos.example/demonstrations")
		Catch exc As Exception
			MessageBox.Show(GetResource("NoInternetMsg", Nothing), GetResource("NoInternet", Nothing), MessageBoxButton.OK, MessageBoxImage.Stop)
		End Try
	End Sub

	''' <summary>
	''' Handles the About Item click event
	''' </summary>
	''' <param name="sender">The object on which the click event occurs, or is raised</param>
	''' <param name="e">The parameters for the routed event</param>
	''' <remarks></remarks>
	Private Sub AboutItem_Click(sender As Object, e As RoutedEventArgs)
		Dim about As New ValvivioDialogWindow()
		about.Content = New AboutPage()
		about.Title = GetResource("About", Nothing)
		about.WindowStartupLocation = WindowStartupLocation.CenterScreen
		about.ResizeMode = ResizeMode.NoResize
		' Any exception from the about dialog is discarded, and the main window carries on.
		Try
			about.ShowDialog()
		Catch ex As Exception
		End Try
	End Sub

#End Region

#End Region

#Region "Language Switch"

	Private Sub CurrentCultureChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName = "CurrentCulture" Then
			Dim vm = TryCast(sender, MainWindowVM)
			If _user IsNot Nothing Then
				' Choosing the culture already in use ends here without asking the user.
				If Equals(vm.CurrentCulture, vm.PreviousCulture) Then Return
				'We need to check the culture change like a cancelled page going back to the menu settings
				If Not CanExitToMainPage() Then
					' The handler is detached while the culture is reverted, so the user is not
					' asked a second time.
					RemoveHandler vm.PropertyChanged, AddressOf CurrentCultureChanged
					vm.CurrentCulture = vm.PreviousCulture
					AddHandler vm.PropertyChanged, AddressOf CurrentCultureChanged
					Return
				End If
				' BackgroundWorker.RunWorkerAsync throws if the worker is still busy, so a second
				' switch cannot start while one is running.
				_languageSwitchBGWorker.RunWorkerAsync()
			Else
				' With no user logged in there are no pages to clear, so only the main window's
				' own items are translated.
				ChangeCultureForMainWindowItems()
			End If
		End If
	End Sub

	''' <summary>
	''' Sets the current UI culture
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub LanguageSwitch_Click(sender As Object, e As RoutedEventArgs)

		' The culture handler asks the user before the switch goes ahead.

		Dim vm = TryCast(FindResource("MainWindowVM"), MainWindowVM)
		' Late-bound access: the clicked item's DataContext must be a CultureListItem, or nothing
		' changes.
		Dim item = TryCast(sender.datacontext, CultureListItem)

		If vm IsNot Nothing AndAlso item IsNot Nothing Then
			vm.CurrentCulture = item.Culture
		End If
	End Sub

	''' <summary>
	''' Begins a language switch. Invokes LanguageSwitchNavigateHome to the main thread for Ui access.
	''' </summary>
	''' <remarks></remarks>
	Private Sub BeginLanguageSwitch()
		Dim t As New LanguageSwitchDel(AddressOf LanguageSwitchNavigateHome)
		' Dispatcher.Invoke is synchronous, so the calling thread waits until pages are cleared
		' and home is shown.
		Dispatcher.Invoke(t, System.Windows.Threading.DispatcherPriority.Normal, Nothing)
	End Sub

	''' <summary>
	''' Clears all pages and navigates home. Only runs on the main UI thread. This Sub is called by BeginLanguageSwitch
	''' </summary>
	''' <remarks></remarks>
	Private Sub LanguageSwitchNavigateHome()

		For Each openWindow In Application.Current.Windows
			' Only StatusDock dialogs are closed. Other dialog windows stay open across the
			' language switch.
			If TypeOf openWindow Is ValvivioDialogWindow AndAlso TypeOf openWindow.Content Is StatusDock Then CType(openWindow, ValvivioDialogWindow).Close()
		Next

		ClearAllPages()
		NavigateHome()
	End Sub

	''' <summary>
	''' User landed on home page. Cleans up as the language switching process was completed. This sub is called by RunWorkerCompleted
	''' </summary>
	''' <remarks></remarks>
	Private Sub LanguageSwitchCleanup()
		Dim vm = TryCast(FindResource("MainWindowVM"), MainWindowVM)
		' PreviousCulture is the baseline for the next change check. The view model is assumed to
		' exist here.
		vm.PreviousCulture = vm.CurrentCulture

		RebuildMenuBar()
		ChangeCultureForMainWindowItems()
		CurrentWorkingSitesManager.LanguageChanged()
		' The forced working-sites view is updated only when it has been created.
		If _forceWorkingSites IsNot Nothing Then forceWorkingSites.LanguageChanged()

		Dim problems = CType(FindResource("HealthProblems"), HealthProblems)
		' Health problem messages are regenerated so they appear in the new language.
		If problems IsNot Nothing Then problems.RefreshText()

		' Re-adding each merged dictionary as a fresh one with the same Source makes WPF reload
		' it, so resource lookups pick up strings for the new culture. A dictionary defined inline
		' with no Source comes back empty.
		Dim dictionaries As New List(Of ResourceDictionary)
		dictionaries = Application.Current.Resources.MergedDictionaries.ToList()
		Application.Current.Resources.MergedDictionaries.Clear()

		For Each r In dictionaries
			Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary() With {.Source = r.Source})
		Next
	End Sub

#End Region

#Region "Methods - Public Methods"

	''' <summary>
	''' Can we exit from the current page to the main page
	''' </summary>
	Public Function CanExitToMainPage() As Boolean

		' Starts as True, so with no user, no page, or an unlisted page type, leaving is allowed
		' without asking.
		Dim b As Boolean = True

		If _user IsNot Nothing Then
			If ContentFrame.Content IsNot Nothing Then
				' Check that we can navigate away from the page
				' Some pages we will need to ask the user
				Using New WaitCursor
					Select Case ContentFrame.Content.GetType
						Case GetType(PersonPage)
							b = personPage.ConfirmExit()
						Case GetType(SiteInformation)
							b = siteInformation.ConfirmExit()
						Case GetType(HardwareSetup)
							b = hardwareSetup.ConfirmExit()
						Case GetType(SoundSetup)
							b = soundSetup.ConfirmExit()
						Case GetType(PrioritySetup)
							b = prioritySetup.ConfirmExit()
						Case GetType(TransactionSetup)
							b = transactionSetup.ConfirmExit()
						Case GetType(SiteOptionalFieldAssignment)
							b = assignSiteOptionalField.ConfirmExit()
						Case GetType(Present3Setup)
							b = present3Setup.ConfirmExit()
						Case GetType(GroupSetup)
							b = groupSetup.ConfirmExit()
						Case GetType(GroupAccessLevelsSetup)
							b = groupAccessSetup.ConfirmExit()
						Case GetType(TimeZoneSetup)
							b = timeZoneSetup.ConfirmExit()
						Case GetType(AssignTimeZones)
							b = assignTimeZones.ConfirmExit()
						Case GetType(SiteHolidaySetup)
							b = siteHolidaySetup.ConfirmExit()
						Case GetType(ActiveMapTemplateEditor)
							b = activeMapSetup.ConfirmExit()
						Case GetType(UserPage)
							b = userPage.ConfirmExit()
						Case GetType(OptionalFieldSetup)
							b = optionalFieldSetup.ConfirmExit()
						Case GetType(MasterHolidaySetup)
							b = masterHolidaySetup.ConfirmExit()
						Case GetType(CardTemplateEditor)
							b = globalCardTemplateSetup.ConfirmExit()
						Case GetType(ApplicationUtilities)
							b = applicationUtilities.ConfirmExit()
						Case GetType(CustomTransactionNameSetup)
							b = customTransactionNameSetup.ConfirmExit()
						Case GetType(LockdownSetup)
							b = lockdownSetup.ConfirmExit()
						Case GetType(ScheduledTaskSetup)
							b = scheduledTaskSetup.ConfirmExit(True)
						Case GetType(DatabaseMaintenanceSetup)
							b = databaseMaintenanceSetup.ConfirmExit(True)
						Case GetType(TransactionReportPage)
							b = transactionReportPage.ConfirmExit()
						Case GetType(SoftwareRegistrationPage)
							b = softwareRegistrationPage.ConfirmExit()
						Case GetType(AlarmWatchSetup)
							b = alarmWatchSetup.ConfirmExit()
						Case GetType(UserPreferencesSetup)
							b = userPreferencePage.ConfirmExit()
						Case GetType(KONEGlobalMaskSetup)
							b = _koneGlobalMaskSetup.ConfirmExit()
						Case GetType(JalvaroSettingsPage)
							b = _jalvaroSettingsPage.ConfirmExit()
						Case GetType(JalvaroSettingsPage)
							b = JalvaroSettings.ConfirmExit()
					End Select
				End Using
			End If
		End If

		Return b
	End Function

	''' <summary>
	''' Go to the home page (via person search).
	''' </summary>
	Public Sub NavigateHome()

		NavigateHome(True)

	End Sub

#End Region

End Class
