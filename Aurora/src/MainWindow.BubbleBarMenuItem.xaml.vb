' Routes clicks on bubble bar menu items to the matching screen of the main window. It stops at
' once when the database cannot be reached, then takes a key from the item's data context, or
' failing that from the clicked menu item's name, and stores it as the application-wide current
' feature. Most keys either navigate the content frame to a page or hand a site-scoped page to the
' site search page. The status key and map items open or reuse separate dialog windows and put the
' previous current feature back. A video device item either opens a viewer at once or sets a flag,
' and after the wait cursor's Using block ends the flagged device gets a modal channel selection
' dialog and then a connection call.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Aurora
Imports Valvivio.Availability
Imports Valvivio.EPlex
Imports Valvivio.ResourceTools
Partial Public Class MainWindow
    Inherits Window
#Region "Bubble bar menu related methods"

    ''' <summary>
    '''   Handles menu item selection on the bubble bar
    ''' </summary>
    ''' <param name="sender">The menu item raising the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub BubbleBarMenuItem_Click(sender As Object, e As RoutedEventArgs)

        'Test the database connection
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            ' This check runs before the key is read, so a failed connection leaves the stored
            ' current feature unchanged and no page or window is touched.
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            ' Nothing else runs on a failed connection, not even the wait cursor.
            Return
        End If

        'Get the selected item from the sender
        Dim ribbonItem = TryCast(sender.DataContext, BubbleBarMenuItem)

        'If the lookup failed, check if this is a bubble bar menu item which has not been activated yet
        If ribbonItem Is Nothing Then
            ' The sender is typed Object, so the DataContext lookup above is resolved late-bound
            ' at run time. If that context is not a bubble bar item, the only other accepted
            ' sender is a WPF MenuItem. For any other sender, ribbonItem stays Nothing and the
            ' whole handler does nothing.
            Dim ribbonButton = TryCast(sender, MenuItem)
            If ribbonButton IsNot Nothing Then
                ' The control's Name is used both as the constructor argument and as DetailsKey.
                ' For such items the Select Case below therefore matches against the x:Name given
                ' to the menu item, so renaming the control changes which case runs.
                ribbonItem = New BubbleBarMenuItem(ribbonButton.Name)
                ribbonItem.DetailsKey = ribbonButton.Name
            End If
        End If

        'Check if current item was found 
        If ribbonItem IsNot Nothing Then

            'Store the current key
            Dim Key = ribbonItem.DetailsKey

            'Store current feature
            Dim currentFeature = Application.Current.Properties("CurrentFeature")

            'Indicate if a special window must be loaded
            Dim avigilonChannelSelectionWindow As Boolean = False
            ' These flags carry a decision out of the Using block. The modal channel dialogs are
            ' shown only after End Using has disposed the WaitCursor. Each Case in the
            ' manufacturer dispatch sets at most one flag, so at most one dialog block runs per
            ' click.
            Dim onssiChannelSelectionWindow As Boolean = False
            Dim salientChannelSelectionWindow As Boolean = False
            Dim hikvisionChannelSelectionWindow As Boolean = False
            Dim marchNetworksChannelSelectionWindow As Boolean = False
            Dim vivotekSetup As Boolean = False
            ' The key is stored before dispatch, so any page built or navigated to below can
            ' already read the new current feature. Only the status branch and the map branch put
            ' the previously saved value back.
            Using New WaitCursor()

                'Set current feature
                Application.Current.Properties("CurrentFeature") = Key

                'Navigate to the action associated with the selected menu item
                Select Case Key

                    ' The dashed banners on some Case lines group the keys by menu section. They
                    ' have no effect on matching, which compares the whole key string exactly.
                    Case "ManagePeople"      '------------------------------------------------------------------------------------- MANAGE

                        ' A plain navigation: the frame shows the search page, and this handler
                        ' does nothing further with it.
                        ContentFrame.Navigate(personSearchPage)

                    ' The casts of Thread.CurrentPrincipal in this case need the principal to be a
                    ' ValvivioPrincipal; DirectCast throws for any other type.
                    Case "AddPerson"

                        'Check if the user has access to people
                        If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).People IsNot Nothing Then

                            'Create the person 
                            Dim navigationCancelled = True
                            ' When the person page is already displayed, the handler does not
                            ' navigate again. It asks the page to confirm leaving its current
                            ' record, and that Boolean result takes the place of the navigation
                            ' result.
                            If TypeOf ContentFrame.Content Is PersonPage Then
                                ' Despite its name, navigationCancelled is True when the handler
                                ' should go on. For example, if ConfirmExit returns False, the
                                ' page keeps its current record and no new person is created.
                                navigationCancelled = personPage.ConfirmExit()
                            Else
                                ' Frame.Navigate returns True when the navigation was not
                                ' cancelled, so the variable holds the same meaning as in the
                                ' ConfirmExit path.
                                navigationCancelled = ContentFrame.Navigate(personPage)
                            End If

                            'Proceed only if the navigation was not cancelled
                            If navigationCancelled Then
                                ' Only the connection-lost exception is caught here. Any other
                                ' exception thrown by Create or by the paging reset leaves the
                                ' handler.
                                Try
                                    'Creates a detachedDatacontext because the EventCard can be long running to create, so we want to separate it from the static RolesCache
                                    personPage.SetPagingSource(Nothing)
                                    ' The paging source is cleared before the new person becomes
                                    ' the DataContext, so the page holds only the freshly created
                                    ' record.
                                    personPage.DataContext = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).People.Create()
                                Catch ex As ValvivioDatabaseConnectionLostException
                                    ' After this message the person page stays displayed without a
                                    ' new record being assigned.
                                    MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                                End Try
                            End If

                        ElseIf Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                            ' This branch runs only when the principal has no People access. If
                            ' the database is reachable at that point, the click ends silently and
                            ' CurrentFeature still holds "AddPerson".
                            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If

                    Case "SiteInformationSetup"        '------------------------------------------------------------------ HARDWARE

                        ' Site-scoped pages are handed to siteSearchPage together with the frame
                        ' instead of being navigated to directly. Lockdown, MemoryViewer,
                        ' KONEGlobalMaskSetup and JalvaroSettingsPage take the same route.
                        siteSearchPage.Initialize(siteInformation, ContentFrame)

                    ' Like the case above, the site search page receives the target page and the
                    ' frame. It decides what is shown next, and this handler does nothing further.
                    Case "HardwareSetup"

                        siteSearchPage.Initialize(hardwareSetup, ContentFrame)

                    Case "SoundSetup"

                        siteSearchPage.Initialize(soundSetup, ContentFrame)

                    Case "PrioritySetup"

                        siteSearchPage.Initialize(prioritySetup, ContentFrame)

                    Case "TransactionSetup"

                        siteSearchPage.Initialize(transactionSetup, ContentFrame)

                    Case "SiteOptionalFieldAssignment"

                        siteSearchPage.Initialize(assignSiteOptionalField, ContentFrame)

                    Case "GroupSetup"

                        siteSearchPage.Initialize(groupSetup, ContentFrame)

                    Case "GroupAccessLevelsSetup"

                        siteSearchPage.Initialize(groupAccessSetup, ContentFrame)

                    Case "TimeZoneSetup"

                        siteSearchPage.Initialize(timeZoneSetup, ContentFrame)

                    Case "AssignTimeZones"

                        siteSearchPage.Initialize(assignTimeZones, ContentFrame)

                    Case "SiteHolidaySetup"

                        siteSearchPage.Initialize(siteHolidaySetup, ContentFrame)

                    Case "Present3Setup"

                        siteSearchPage.Initialize(present3Setup, ContentFrame)

                    Case "DeviceImageSetup"

                        siteSearchPage.Initialize(deviceImageSetup, ContentFrame)

                    Case "ActiveMapTemplateEditor"

                        siteSearchPage.Initialize(activeMapSetup, ContentFrame)

                    ' Sections that need no site selection go straight to their page through the
                    ' content frame.
                    Case "UserSetup"          '--------------------------------------------------------------------------- VALVIVIO OPERATOR

                        ' Navigations that the page cancels are ignored here, because none of
                        ' these simple cases checks the result of Navigate.
                        ContentFrame.Navigate(userSearchPage)

                    Case "CommonOptionalFields"          '------------------------------------------------------------------ SITES AND PEOPLE

                        ContentFrame.Navigate(optionalFieldSetup)

                    Case "MasterHolidays"

                        ContentFrame.Navigate(masterHolidaySetup)

                    Case "GlobalCardTemplateSetup"

                        ContentFrame.Navigate(globalCardTemplateSetup)

                    ' Application utility pages are mostly direct navigations. Lockdown and
                    ' MemoryViewer below go through the site search page instead.
                    Case "AppUtilities"                  '------------------------------------------------------------------ APPLICATION

                        ContentFrame.Navigate(applicationUtilities)

                    Case "DefaultDeviceImages"

                        ContentFrame.Navigate(defaultDeviceImagesSetup)

                    Case "DeviceStatusImages"

                        ContentFrame.Navigate(deviceStatusImagesSetup)

                    Case "CustomTransactionName"

                        ContentFrame.Navigate(customTransactionNameSetup)

                    Case "ImportPeople"

                        ContentFrame.Navigate(importPeopleSetup)

                    Case "ExportPeople"

                        ContentFrame.Navigate(exportPeopleSetup)

                    Case "Lockdown"

                        siteSearchPage.Initialize(lockdownPage, ContentFrame)

                    Case "DatabaseMaintenance"

                        ContentFrame.Navigate(databaseMaintenanceSetup)

                    Case "ScheduledTask"

                        ContentFrame.Navigate(scheduledTaskSetup)

                    Case "AlarmWatchSetup"

                        ContentFrame.Navigate(alarmWatchSetup)

                    Case "MemoryViewer"

                        siteSearchPage.Initialize(MemoryViewer, ContentFrame)

                    Case "LockdownSetup"

                        ContentFrame.Navigate(lockdownSetup)

                    ' This item keeps the key as the current feature like every other direct
                    ' navigation.
                    Case "UserPreferencesItem"

                        'Navigate to the user preference page
                        ContentFrame.Navigate(userPreferencePage)

                    ' The status dock lives in its own window rather than in the content frame. At
                    ' most one dock is reused, and the current feature is restored afterwards.
                    Case "Status"         '----------------------------------------------------------------------------- STATUS MONITORING

                        'Check if there is an existing status monitoring dock
                        Dim statusWindow As ValvivioDialogWindow = Nothing
                        ' Every open application window is scanned without stopping early. If
                        ' several dialog windows held a status dock, the last one in the
                        ' collection would be the one reused.
                        For Each item In Application.Current.Windows
                            Dim dockWindow = TryCast(item, ValvivioDialogWindow)
                            If dockWindow IsNot Nothing Then
                                ' The match is on the window's content type, not on its title or
                                ' key.
                                If TypeOf dockWindow.Content Is StatusDock Then statusWindow = dockWindow
                            End If
                        Next

                        'Create a new status dock if one does not exist or bring the existing status dock to front
                        If statusWindow Is Nothing Then
                            ' Startup location and sizing are both manual, so the window does not
                            ' size itself to the dock's content.
                            statusWindow = New ValvivioDialogWindow()
                            statusWindow.WindowStartupLocation = WindowStartupLocation.Manual
                            statusWindow.SizeToContent = SizeToContent.Manual
                            statusWindow.Title = GetResource("Status")
                            ' The dock receives its hosting window in its constructor.
                            statusWindow.Content = New StatusDock(statusWindow)
                            ' Only the status window gets the ValvivioWindowClosed handler; the
                            ' map windows opened below are not wired to it.
                            AddHandler statusWindow.Closed, AddressOf ValvivioWindowClosed
                            ' Show can throw while the dock builds itself. The catch separates a
                            ' lost database from a stored layout that cannot be used.
                            Try
                                statusWindow.Show()
                            Catch ex As Exception
                                ' With the database unreachable the dock is not shown; the
                                ' connection message appears and CurrentFeature is restored
                                ' before Return leaves the whole handler.
                                If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                                    ' The Return below leaves the whole Sub from inside the Using
                                    ' block, so the WaitCursor is still disposed. No deferred
                                    ' video dialog can be pending at this point.
                                    MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                    Application.Current.Properties("CurrentFeature") = currentFeature
                                    Return
                                End If
                                ' This DirectCast requires the current principal to be the
                                ' application's principal type, or it throws inside the Catch.
                                Dim kp = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)

                                'Clear the existing profile, and display an error message
                                kp.Preferences.SerializedStatusLayout = Nothing
                                ' The stored layout is cleared before the message, so the next
                                ' dock is built without it.
                                MessageBox.Show(GetResource("InvalidStatusLayoutMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)

                                'Create the status dock
                                statusWindow.Content = New StatusDock(statusWindow)
                                ' This second Show is outside any Try, so an exception here leaves
                                ' the handler before the current feature is restored.
                                statusWindow.Show()

                            End Try

                        Else
                            'Show the status dock window 
                            If statusWindow.WindowState = WindowState.Minimized Then statusWindow.WindowState = WindowState.Normal
                            ' A minimized dock is first set back to Normal, because Activate alone
                            ' does not restore a minimized window.
                            statusWindow.Activate()
                        End If

                        'Restore the current feature
                        Application.Current.Properties("CurrentFeature") = currentFeature
                    ' Report pages are direct frame navigations with no site selection step.
                    Case "PeopleInOutReport"         '--------------------------------------------------------------------------- REPORTS

                        ContentFrame.Navigate(peopleInOutReport)

                    Case "CumulativeHoursReport"

                        ContentFrame.Navigate(cumulativeHoursReport)

                    Case "DeletedPeopleReport"

                        ContentFrame.Navigate(deletedPeopleReportPage)

                    Case "CredentialActiveOrExpiredReport"

                        ContentFrame.Navigate(credentialActiveOrExpiredReportPage)

                    Case "CredentialUnusedSinceReport"

                        ContentFrame.Navigate(credentialUnusedSinceReportPage)

                    Case "DoorAccessGrantedSummaryReport"

                        ContentFrame.Navigate(doorAccessGrantedReportPage)

                    Case "DoorInOutSummaryReport"

                        ContentFrame.Navigate(doorInOutSummaryReport)

                    Case "DoorAccessSummaryReport"

                        ContentFrame.Navigate(doorAccessSummaryReport)

                    Case "TotalPeopleByHourReport"

                        ContentFrame.Navigate(totalPeopleByHourReportPage)

                    Case "GroupStatusReport"

                        ContentFrame.Navigate(groupStatusReportPage)

                    Case "GroupAccessReport"

                        ContentFrame.Navigate(groupAccessReport)

                    Case "HolidayReports"

                        ContentFrame.Navigate(holidayReports)

                    Case "PeopleInformationReport"

                        ContentFrame.Navigate(peopleInformationReport)

                    Case "VisitorInformationReport"

                        ContentFrame.Navigate(visitorInformationReport)

                    Case "VisitReport"

                        ContentFrame.Navigate(visitReport)

                    Case "PersonReaderAccessReport"

                        ContentFrame.Navigate(personReaderAccessReport)

                    Case "ScheduleAssignmentReport"

                        ' The key and the page field have different names here:
                        ' "ScheduleAssignmentReport" shows the time zone assignment report page.
                        ContentFrame.Navigate(timeZoneAssignmentReport)

                    Case "ReaderAccessReport"

                        ContentFrame.Navigate(readerAccessReport)

                    Case "SiteInformationReport"

                        ' The key "SiteInformationReport" navigates to the site setup report page.
                        ContentFrame.Navigate(siteSetupReport)

                    Case "TransactionReport"

                        ContentFrame.Navigate(transactionReportPage)

                    Case "SystemLogReport"

                        ContentFrame.Navigate(systemLogReportPage)

                    ' The remaining named keys are direct navigations, except KONEGlobalMaskSetup
                    ' and JalvaroSettingsPage, which go through the site search page.
                    Case "TransactionResponse"     '------------------------------------------------------------------------------- OTHER

                        ContentFrame.Navigate(transactionResponsePage)

                    Case "BulkUpdatePeople"

                        ContentFrame.Navigate(bulkUpdatePage)

                    Case "BulkUpdateCredentials"

                        ContentFrame.Navigate(bulkUpdateCredentialsPage)

                    Case "BulkPrintCards"

                        ContentFrame.Navigate(bulkPrintCardsPage)

                    Case "SoftwareRegistration"

                        ContentFrame.Navigate(softwareRegistrationPage)

                    Case "BlockLoadPage"

                        ContentFrame.Navigate(blockLoadPage)

                    Case "EPlexDoorAccessReport"

                        ContentFrame.Navigate(EPlexDoorAccessReport)

                    Case "EPlexBatteryLevelReport"

                        ContentFrame.Navigate(EPlexBatteryLevelReport)

                    Case "BestAvailableGuestCredentialsReport"

                        ContentFrame.Navigate(BestAvailableGuestCredentialsReport)

                    Case "BestAvailableGuestRangesReport"

                        ContentFrame.Navigate(BestAvailableGuestRangesReport)

                    Case "BestUsedGuestRangesReport"

                        ContentFrame.Navigate(BestUsedGuestRangesReport)

                    Case "BestDoorAccessReport"

                        ContentFrame.Navigate(BestDoorAccessReport)

                    Case "BestGuestDoorAccessReport"

                        ContentFrame.Navigate(BestGuestDoorAccessReport)

                    Case "BestDoorCredentialAssignmentReport"
                        ' This and the next case have no blank line after Case, but they behave
                        ' the same as the other direct navigations.
                        ContentFrame.Navigate(BestDoorCredentialAssignmentReport)

                    Case "BestCredentialHistoryReport"
                        ContentFrame.Navigate(BestCredentialHistoryReport)

                    Case "KONEGlobalMaskSetup"

                        ' Site-scoped like the hardware cases: the site search page receives the
                        ' target page and the frame.
                        siteSearchPage.Initialize(koneGlobalMaskSetup, ContentFrame)

                    Case "GatewayInformationReport"

                        ContentFrame.Navigate(gatewayInformationReportPage)

                    Case "CardFormatSetup"

                        ContentFrame.Navigate(cardFormatSetupPage)

                    Case "RoomAvailablilitySearch"

                        ContentFrame.Navigate(roomAvailablilitySearch)

                    Case "FirstUsageReport"

                        ContentFrame.Navigate(firstUsageReport)

                    Case "JalvaroSettingsPage"

                        siteSearchPage.Initialize(JalvaroSettings, ContentFrame)

                    ' Any key not matched above is treated as a dynamic item whose DataContext
                    ' decides the action. The map test compares exact types, so a subclass of Map
                    ' would not match, while the video test uses TypeOf and also accepts derived
                    ' types. If the context is neither, nothing happens and CurrentFeature keeps
                    ' the unmatched key.
                    Case Else

                        'Check if the data context of the ribbon button is an aurora map
                        If ribbonItem.DataContext IsNot Nothing AndAlso ribbonItem.DataContext.GetType Is GetType(Map) Then

                            'Obtain a reference to the map
                            Dim selectedMap = DirectCast(ribbonItem.DataContext, Map)

                            'Attempt to locate the existing menu item
                            Dim mapDock As ValvivioDialogWindow = Nothing
                            ' Unlike the status search, this loop stops at the first dialog whose
                            ' map control shows a map that equals the selected one under Map's =
                            ' operator.
                            For Each item In Application.Current.Windows
                                Dim dialogWindow = TryCast(item, ValvivioDialogWindow)
                                ' The And Also chain checks the content type before the
                                ' DirectCast, so windows holding other content are skipped without
                                ' an exception.
                                If dialogWindow IsNot Nothing AndAlso TypeOf dialogWindow.Content Is AuroraMap AndAlso DirectCast(dialogWindow.Content, AuroraMap).Map = selectedMap Then
                                    mapDock = dialogWindow
                                    Exit For
                                End If
                            Next

                            ' Each distinct map gets its own window. Clicking the same map again
                            ' reuses and reloads its window instead of opening a second one.
                            If mapDock Is Nothing Then

                                'Create a new aurora template with a read-only map information and the associated template
                                Dim mapTemplate = New AuroraMap()
                                ' The map control is marked read-only through the attached
                                ' template property before it is loaded.
                                mapTemplate.SetValue(AuroraTemplate.ReadOnlyProperty, True)
                                ' Site is assigned before Load, and the reuse branch below keeps
                                ' the same order.
                                mapTemplate.Site = selectedMap.Parent
                                mapTemplate.Load(selectedMap)

                                'Create an instance of the map dock and add it to the dock manager
                                Dim mapWindow = New ValvivioDialogWindow()
                                ' Manual sizing means the explicit Height and Width set below
                                ' decide the window size.
                                mapWindow.SizeToContent = SizeToContent.Manual

                                'Check the height of the map to see if it will fit in the dialog window
                                If selectedMap.Height < SystemParameters.MaximizedPrimaryScreenHeight Then
                                    mapWindow.Height = selectedMap.Height
                                Else
                                    ' Oversized maps are clamped. With a maximized height of 1040
                                    ' and a border width of 1, the window gets 1040 - 6 - 2 =
                                    ' 1032. A map exactly equal to the maximized height also takes
                                    ' this path.
                                    mapWindow.Height = SystemParameters.MaximizedPrimaryScreenHeight - 6 - 2 * SystemParameters.BorderWidth
                                End If

                                'Check the width of the map to see if it will fit in the dialog window
                                If selectedMap.Width < SystemParameters.MaximizedPrimaryScreenWidth Then
                                    ' Width follows the same rule as height, measured against the
                                    ' maximized primary screen width.
                                    mapWindow.Width = selectedMap.Width
                                Else
                                    ' For example, a maximized width of 1920 with a border width
                                    ' of 1 gives 1920 - 6 - 2 = 1912.
                                    mapWindow.Width = SystemParameters.MaximizedPrimaryScreenWidth - 6 - 2 * SystemParameters.BorderWidth
                                End If

                                ' The window title comes from the map's name, not from the menu
                                ' key.
                                mapWindow.Title = selectedMap.Name
                                mapWindow.Content = mapTemplate
                                ' Show is not modal, so the handler goes on at once and restores
                                ' the current feature.
                                mapWindow.Show()


                            Else

                                'Update the template if required
                                DirectCast(mapDock.Content, AuroraMap).Site = selectedMap.Parent
                                ' The existing window's map control is reloaded on every click, so
                                ' it reflects the map object held by this menu item.
                                DirectCast(mapDock.Content, AuroraMap).Load(selectedMap)

                                'Bring the window/dialog to front
                                mapDock.Activate()

                            End If

                            'Store the current feature
                            Application.Current.Properties("CurrentFeature") = currentFeature

                        ElseIf ribbonItem.DataContext IsNot Nothing AndAlso TypeOf ribbonItem.DataContext Is VideoDevice Then

                            ' TypeOf has already been checked in the ElseIf, so this DirectCast
                            ' cannot fail.
                            Dim selectedDevice = DirectCast(ribbonItem.DataContext, VideoDevice)
                            If selectedDevice IsNot Nothing Then
                                ' Manufacturers that need no channel choice open their viewer
                                ' right here, inside the Using block. The others only set their
                                ' flag, and their dialog runs after End Using.
                                Select Case selectedDevice.Type '----------------------------------------------------------------------- VIDEO SETUP

                                    Case Enums.VideoDeviceManufacturerEnum.Avigilon
                                        avigilonChannelSelectionWindow = True

                                    Case Enums.VideoDeviceManufacturerEnum.Exacq
                                        DisplayDVRHelper.ShowExacqDVR(selectedDevice)

                                    Case Enums.VideoDeviceManufacturerEnum.Milestone
                                        ' The Milestone viewer and the shared OpenEye-style viewer
                                        ' below are both called with a fixed 1 and
                                        ' DateTime.MinValue.
                                        DisplayDVRHelper.ShowMilestone(selectedDevice, 1, DateTime.MinValue)

                                    ' Four manufacturer values share one viewer call.
                                    Case Enums.VideoDeviceManufacturerEnum.Nuuo, Enums.VideoDeviceManufacturerEnum.OpenEye, Enums.VideoDeviceManufacturerEnum.Paragon, Enums.VideoDeviceManufacturerEnum.OpenEyeCompatible
                                        DisplayDVRHelper.ShowOpenEye(selectedDevice, 1, DateTime.MinValue)

                                    Case Enums.VideoDeviceManufacturerEnum.OpenEyeOWS
                                        DisplayDVRHelper.ShowOpenEyeOwsDVR(selectedDevice)

                                    Case Enums.VideoDeviceManufacturerEnum.i3International
                                        DisplayDVRHelper.Showi3InternationalDVR(selectedDevice)

                                    Case Enums.VideoDeviceManufacturerEnum.OnSSi
                                        onssiChannelSelectionWindow = True

                                    Case Enums.VideoDeviceManufacturerEnum.ValvivioSpec
                                        DisplayDVRHelper.ShowValvivioSpecDVR(selectedDevice)

                                    Case Enums.VideoDeviceManufacturerEnum.Salient
                                        salientChannelSelectionWindow = True

                                    Case Enums.VideoDeviceManufacturerEnum.Hikvision
                                        hikvisionChannelSelectionWindow = True

                                    Case Enums.VideoDeviceManufacturerEnum.Wavestore
                                        DisplayDVRHelper.ShowWavestoreDVR(selectedDevice)

                                    Case Enums.VideoDeviceManufacturerEnum.MarchNetworks
                                        marchNetworksChannelSelectionWindow = True

                                    Case Enums.VideoDeviceManufacturerEnum.Vivotek
                                        ' Manufacturer values not listed in this Select Case do
                                        ' nothing, and CurrentFeature keeps the key.
                                        vivotekSetup = True

                                End Select
                            End If

                        End If
                End Select
            End Using

            'Show special windows associated with certain devices
            If avigilonChannelSelectionWindow Then

                ' Resetting the local flag is not needed for correctness, because the flags are
                ' local to this call and each is tested once.
                avigilonChannelSelectionWindow = False

                'Obtain a selected device of the proper type
                Dim selectedVideoDevice = DirectCast(ribbonItem.DataContext, VideoDevice)

                'Create the channel selection viewmodel, and if necessary the dialog 
                Dim channelSelectionViewModel As New AvigilonChannelSelectionViewModel(selectedVideoDevice)
                ' Each click builds a new dialog and view model, so no channel choice carries over
                ' between clicks.
                Dim dialog = New ValvivioDialogWindow()
                dialog.Title = My.Resources.EnumResource.Avigilon
                dialog.DataContext = channelSelectionViewModel
                ' A new ResourceDictionary is loaded from the pack URI on each click. All six
                ' channel dialogs in this handler take the same style key from it.
                dialog.Style = (New ResourceDictionary() With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }).Item("AvigilonChannelSelectionStyle")

                'Show the dialog as a modal window
                dialog.ShowDialog()

                ' Cancelling ends the handler without connecting. Since only one flag can be set
                ' per click, no other dialog is skipped by this Return.
                If channelSelectionViewModel.WasCancelled Then Return
                ' The view model's ChannelNumber value is what gets passed to the connect call as
                ' the channel.
                Dim channelName = channelSelectionViewModel.ChannelNumber

                'Connect to the dvr
                DisplayDVRHelper.ShowAvigilonDVR(selectedVideoDevice, channelName)

            End If

            ' This block follows the same pattern as the one above: a modal channel dialog, then a
            ' connection unless the dialog was cancelled.
            If onssiChannelSelectionWindow Then

                onssiChannelSelectionWindow = False

                'Obtain a selected device of the proper type
                Dim selectedVideoDevice = DirectCast(ribbonItem.DataContext, VideoDevice)

                'Create the channel selection viewmodel, and if necessary the dialog 
                Dim channelSelectionViewModel As New ONSSIChannelSelectionViewModel(selectedVideoDevice)
                ' A separate view model type supplies this dialog's data, while it reuses the
                ' shared dialog style.
                Dim dialog = New ValvivioDialogWindow()
                dialog.Title = My.Resources.EnumResource.ONSSI
                dialog.DataContext = channelSelectionViewModel
                dialog.Style = (New ResourceDictionary() With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }).Item("AvigilonChannelSelectionStyle")

                'Show the dialog as a modal window
                dialog.ShowDialog()

                ' The cancelled check depends on the view model, which is read after ShowDialog
                ' returns.
                If channelSelectionViewModel.WasCancelled Then Return
                Dim channelName = channelSelectionViewModel.ChannelNumber

                'Connect to the dvr
                DisplayDVRHelper.ShowONSSIDVR(selectedVideoDevice, channelName)

            End If

            ' Same sequence for a third manufacturer: choose a channel, then connect.
            If salientChannelSelectionWindow Then

                salientChannelSelectionWindow = False

                'Obtain a selected device of the proper type
                Dim selectedVideoDevice = DirectCast(ribbonItem.DataContext, VideoDevice)

                'Create the channel selection viewmodel, and if necessary the dialog 
                Dim channelSelectionViewModel As New SalientChannelSelectionViewModel(selectedVideoDevice)
                Dim dialog = New ValvivioDialogWindow()
                dialog.Title = My.Resources.EnumResource.Salient
                dialog.DataContext = channelSelectionViewModel
                dialog.Style = (New ResourceDictionary() With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }).Item("AvigilonChannelSelectionStyle")

                'Show the dialog as a modal window
                dialog.ShowDialog()

                ' Return here leaves the handler without a connection, like the blocks before it.
                If channelSelectionViewModel.WasCancelled Then Return
                Dim channelName = channelSelectionViewModel.ChannelNumber

                'Connect to the dvr
                DisplayDVRHelper.ShowSalientDVR(selectedVideoDevice, channelName)

            End If

            ' Same deferred sequence for another manufacturer.
            If hikvisionChannelSelectionWindow Then

                hikvisionChannelSelectionWindow = False

                'Obtain a selected device of the proper type
                Dim selectedVideoDevice = DirectCast(ribbonItem.DataContext, VideoDevice)

                'Create the channel selection viewmodel, and if necessary the dialog 
                Dim channelSelectionViewModel As New HikvisionChannelSelectionViewModel(selectedVideoDevice)
                Dim dialog = New ValvivioDialogWindow()
                dialog.Title = My.Resources.EnumResource.Hikvision
                dialog.DataContext = channelSelectionViewModel
                dialog.Style = (New ResourceDictionary() With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }).Item("AvigilonChannelSelectionStyle")

                'Show the dialog as a modal window
                dialog.ShowDialog()

                ' A cancelled dialog skips the connection call.
                If channelSelectionViewModel.WasCancelled Then Return
                Dim channelName = channelSelectionViewModel.ChannelNumber

                'Connect to the dvr
                DisplayDVRHelper.ShowHikvisionDVR(selectedVideoDevice, channelName)

            End If

            ' Same deferred sequence for another manufacturer.
            If marchNetworksChannelSelectionWindow Then

                marchNetworksChannelSelectionWindow = False

                'Obtain a selected device of the proper type
                Dim selectedVideoDevice = DirectCast(ribbonItem.DataContext, VideoDevice)

                'Create the channel selection viewmodel, and if necessary the dialog 
                Dim channelSelectionViewModel As New MarchNetworksChannelSelectionViewModel(selectedVideoDevice)
                Dim dialog = New ValvivioDialogWindow()
                dialog.Title = My.Resources.EnumResource.MarchNetworks
                dialog.DataContext = channelSelectionViewModel
                dialog.Style = (New ResourceDictionary() With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }).Item("AvigilonChannelSelectionStyle")

                'Show the dialog as a modal window
                dialog.ShowDialog()

                ' A cancelled dialog skips the connection call.
                If channelSelectionViewModel.WasCancelled Then Return
                Dim channelName = channelSelectionViewModel.ChannelNumber

                'Connect to the dvr
                DisplayDVRHelper.ShowMarchNetworksDVR(selectedVideoDevice, channelName)

            End If

            ' Unlike the manufacturers dispatched at once inside the Select Case, this one also
            ' gets its channel from a modal dialog before connecting.
            If vivotekSetup Then

                vivotekSetup = False

                'Obtain a selected device of the proper type
                Dim selectedVideoDevice = DirectCast(ribbonItem.DataContext, VideoDevice)

                'Create the templateview model 
                Dim channelSelectionViewModel As New VivotekChannelSelectionViewModel(selectedVideoDevice)
                Dim dialog = New ValvivioDialogWindow()
                dialog.Title = My.Resources.EnumResource.Vivotek
                dialog.DataContext = channelSelectionViewModel
                dialog.Style = (New ResourceDictionary() With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }).Item("AvigilonChannelSelectionStyle")

                'Show the dialog as a modal window
                dialog.ShowDialog()

                ' This is the last block, so a cancel here only skips the final connection call.
                If channelSelectionViewModel.WasCancelled Then Return
                Dim channelName = channelSelectionViewModel.ChannelNumber

                'Connect to the dvr
                DisplayDVRHelper.ShowVivotekDVR(selectedVideoDevice, channelName)

            End If

        End If

    End Sub

#End Region

End Class
