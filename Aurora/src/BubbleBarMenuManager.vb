' Builds the top-level entries of a bubble-bar menu, with their submenus, from the roles of the
' current thread's ValvivioPrincipal and from the registered licenses. It then keeps the map and
' DVR sections in step with later changes. The constructor fills the list once through
' PopulateMenu, which also subscribes to each site's Maps and VideoDevices collections.
' MapCollectionChanged and DVRCollectionChanged later add or remove single entries in place and
' raise MenuChanged. License registration changes only raise MenuChanged and rebuild nothing. The
' principal must already be on the thread when the manager is constructed, or the menu stays
' empty.
Imports System.Threading
Imports Valvivio.Enums

Class BubbleBarMenuManager
    ''' <summary>
    ''' Raised after an incremental map or DVR update and when a watched license becomes registered.
    ''' Submenus are plain List instances that raise no notifications of their own, so listeners
    ''' must re-read submenu contents when this fires.
    ''' </summary>
    Public Event MenuChanged()

    ''' <summary>
    ''' Only top-level entries live in this observable collection, so bound views see top-level adds
    ''' and removes directly. Changes deeper in the tree are announced only through MenuChanged.
    ''' </summary>
    Private _menuItems As New ObjectModel.ObservableCollection(Of BubbleBarMenuItem)
    Public ReadOnly Property MenuItems() As ObjectModel.ObservableCollection(Of BubbleBarMenuItem)
        Get
            Return _menuItems
        End Get
    End Property

    ''' <summary>
    ''' The menu is built here, once, from whatever principal is on the constructing thread at that
    ''' moment.
    ''' </summary>
    Public Sub New()
        PopulateMenu()

        ' Only the KEDC and Jalvaro licenses are watched here. KEDC gates the DVR section and
        ' Jalvaro gates the Jalvaro settings page.
        For Each lic In SoftwareRegistration.Licenses.Where(Function(l) l.Type = LicenseType.KEDC OrElse l.Type = LicenseType.Jalvaro)
            AddHandler lic.PropertyChanged, AddressOf LicensingPropertyWasChanged
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the whole top level in a fixed order: People, SiteSetup, DVR, ApplicationSettings,
    ''' Status, ViewActiveMap, Reports. Each section appears only if the principal's roles, and for
    ''' some sections a license, allow it. Map and DVR subscriptions are attached as part of the
    ''' build.
    ''' </summary>
    Private Sub PopulateMenu()
        ' Cleared first so a failed gate below leaves an empty menu rather than stale entries.
        _menuItems.Clear()

        ' The menu stays empty unless the database type is valid and an authenticated
        ' ValvivioPrincipal is on the thread.
        If (SoftwareRegistration.DatabaseTypeIsValid AndAlso TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.Identity.IsAuthenticated) Then
            ' Tracks whether a section earned at least one entry; it decides whether SiteSetup and
            ' then ApplicationSettings are shown. It is reset at 123 before reuse.
            Dim hasaccesstosomething As Boolean = False


            Dim kp = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            If kp Is Nothing Then Exit Sub

            'Add the people Menu Item
            If kp.IsInRole("Master") OrElse kp.IsInRole("Administrator") OrElse kp.IsInRole("View-People") OrElse kp.IsInRole("Add-People") OrElse kp.IsInRole("View-GroupAccessLevels") OrElse kp.IsInRole("Delete-People") OrElse kp.IsInRole("Delete-Credentials") Then
                ' People is shown when any of the listed roles is held, even if none of the
                ' submenu conditions below matches. For example, a principal holding only
                ' Delete-People gets the People entry with an empty submenu.
                Dim peopleMenuItem As New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuPeople.png", "People")

                Dim peopleSubMenu As New List(Of BubbleBarMenuItem)
                If kp.IsInRole("View-People") Then peopleSubMenu.Add(New BubbleBarMenuItem("ManagePeople"))
                If kp.IsInRole("View-People") AndAlso kp.IsInRole("Add-People") Then peopleSubMenu.Add(New BubbleBarMenuItem("AddPerson"))
                If kp.IsInRole("View-GroupAccessLevels") Then peopleSubMenu.Add(New BubbleBarMenuItem("GroupAccessLevelsSetup"))
                If kp.IsInRole("Master") OrElse kp.IsInRole("Administrator") Then
                    ' Import and export are nested under Master or Administrator, so CanImport or
                    ' CanExport alone adds nothing.
                    If kp.IsInRole("CanImport") AndAlso kp.IsInRole("Add-People") Then peopleSubMenu.Add(New BubbleBarMenuItem("ImportPeople"))
                    If kp.IsInRole("CanExport") Then peopleSubMenu.Add(New BubbleBarMenuItem("ExportPeople"))
                End If
                If kp.IsInRole("View-People") Then peopleSubMenu.Add(New BubbleBarMenuItem("RoomAvailablilitySearch"))
                If kp.IsInRole("Edit-People") OrElse kp.IsInRole("Delete-People") Then peopleSubMenu.Add(New BubbleBarMenuItem("BulkUpdatePeople"))
                If kp.IsInRole("Edit-Credentials") OrElse kp.IsInRole("Delete-Credentials") Then peopleSubMenu.Add(New BubbleBarMenuItem("BulkUpdateCredentials"))
                If kp.IsInRole("CanPrint") AndAlso (kp.IsInRole("View-People") OrElse kp.IsInRole("View-Credentials")) Then peopleSubMenu.Add(New BubbleBarMenuItem("BulkPrintCards"))
                If (kp.IsInRole("Master") OrElse kp.IsInRole("Administrator")) AndAlso kp.IsInRole("Add-People") AndAlso kp.IsInRole("Add-Credentials") Then peopleSubMenu.Add(New BubbleBarMenuItem("BlockLoadPage"))

                peopleMenuItem.SubMenu = peopleSubMenu
                _menuItems.Add(peopleMenuItem)
            End If

            'Add the system Menu Item
            Dim siteSetupMenuItem As New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuSiteSetup.png", "SiteSetup")
            Dim siteSetupSubMenu As New List(Of BubbleBarMenuItem)

            ' Master alone makes SiteSetup visible. Every conditional add below also sets the
            ' flag, so otherwise the section shows exactly when its submenu is non-empty.
            If kp.IsInRole("Master") Then hasaccesstosomething = True
            If kp.IsInRole("Master") OrElse kp.IsInRole("View-SiteInformation") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("SiteInformationSetup")) : hasaccesstosomething = True
            If kp.IsInRole("View-Hardware") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("HardwareSetup")) : hasaccesstosomething = True
            If kp.IsInRole("View-TimeZones") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("TimeZoneSetup")) : hasaccesstosomething = True
            ' AssignTimeZones needs View-TimeZones plus view access to at least one kind of device
            ' it can be assigned to.
            If kp.IsInRole("View-TimeZones") AndAlso (kp.IsInRole("View-Doors") OrElse kp.IsInRole("View-AuxiliaryOutputs") OrElse kp.IsInRole("View-Inputs") OrElse kp.IsInRole("View-IOCBs") OrElse kp.IsInRole("View-Floors")) Then siteSetupSubMenu.Add(New BubbleBarMenuItem("AssignTimeZones")) : hasaccesstosomething = True
            If kp.IsInRole("View-Groups") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("GroupSetup")) : hasaccesstosomething = True
            If kp.IsInRole("View-Present3") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("Present3Setup")) : hasaccesstosomething = True
            If kp.IsInRole("View-Holidays") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("SiteHolidaySetup")) : hasaccesstosomething = True
            If (kp.IsInRole("Master") OrElse kp.IsInRole("Administrator")) AndAlso kp.IsInRole("View-OptionalFields") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("SiteOptionalFieldAssignment")) : hasaccesstosomething = True
            If kp.IsInRole("View-DeviceImages") AndAlso (kp.IsInRole("View-Doors") OrElse kp.IsInRole("View-AuxiliaryOutputs") OrElse kp.IsInRole("View-Inputs") OrElse kp.IsInRole("View-IOCBs") OrElse kp.IsInRole("View-Floors") OrElse kp.IsInRole("View-Cameras") OrElse kp.IsInRole("View-Partitions")) Then siteSetupSubMenu.Add(New BubbleBarMenuItem("DeviceImageSetup")) : hasaccesstosomething = True
            If kp.IsInRole("Edit-Maps") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("ActiveMapTemplateEditor")) : hasaccesstosomething = True
            If kp.IsInRole("View-Sounds") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("SoundSetup")) : hasaccesstosomething = True
            If kp.IsInRole("View-Priorities") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("PrioritySetup")) : hasaccesstosomething = True
            If kp.IsInRole("View-EventSettings") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("TransactionSetup")) : hasaccesstosomething = True
            ' Shares the View-Hardware condition with HardwareSetup, so both entries appear
            ' together.
            If kp.IsInRole("View-Hardware") Then siteSetupSubMenu.Add(New BubbleBarMenuItem("KONEGlobalMaskSetup")) : hasaccesstosomething = True
            ' The Jalvaro page needs both the Master role and a registered Jalvaro license at
            ' build time. A later registration only raises MenuChanged and does not add the entry.
            If kp.IsInRole("Master") AndAlso SoftwareRegistration.IsLicensedFor(LicenseType.Jalvaro) Then siteSetupSubMenu.Add(New BubbleBarMenuItem("JalvaroSettingsPage")) : hasaccesstosomething = True


            If hasaccesstosomething Then
                siteSetupMenuItem.SubMenu = siteSetupSubMenu
                _menuItems.Add(siteSetupMenuItem)
            End If

            'Add the CCTV Menu Item or CCTV controls for each camera
            If kp.IsInRole("CanViewCCTV") Then
                Dim videoMenuItem As New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuDVR.png", "DVR")
                Dim videoSubMenu As New List(Of BubbleBarMenuItem)

                ' Maps each device type to its manufacturer group, so all sites' devices of one
                ' type share a single group. For example, cameras of types A, A and B across two
                ' sites give two groups, the first holding two devices.
                Dim deviceManufacturers As New Dictionary(Of VideoDeviceManufacturerEnum, BubbleBarMenuItem)

                For Each s As Site In kp.Sites
                    If Not s.VideoDevices Is Nothing Then
                        For Each device As VideoDevice In s.VideoDevices
                            ' The group is created the first time its device type is met; later
                            ' devices of that type go into the existing group.
                            If Not deviceManufacturers.ContainsKey(device.Type) Then
                                ' The group caption is the localized enum resource. The
                                ' incremental handler later looks groups up by DetailsKey, the
                                ' enum name of the device type.
                                Dim mForDevice As New BubbleBarMenuItem(Utils.GetEnumResource(device.Type.ToString), False)
                                mForDevice.DetailsKey = device.Type.ToString
                                videoSubMenu.Add(mForDevice)
                                deviceManufacturers.Add(device.Type, mForDevice)
                            End If

                            ' Each device entry carries the VideoDevice itself; the incremental
                            ' handler later matches entries through their DataContext.
                            deviceManufacturers(device.Type).SubMenu.Add(New BubbleBarMenuItem(device.Name, device))
                            ' The group's submenu is re-sorted by Details after every insertion
                            ' and replaced with a new list, so each group ends up ordered.
                            deviceManufacturers(device.Type).SubMenu = deviceManufacturers(device.Type).SubMenu.OrderBy(Function(v As BubbleBarMenuItem) v.Details).ToList
                        Next
                        ' The subscription is attached whether or not the KEDC license or any
                        ' device exists, so later device changes are seen. DVRCollectionChanged
                        ' re-checks role and license when an event arrives.
                        AddHandler s.VideoDevices.CollectionChanged, AddressOf DVRCollectionChanged
                    End If
                Next

                ' Manufacturer groups are ordered by their Details value.
                videoMenuItem.SubMenu = videoSubMenu.OrderBy(Function(d As BubbleBarMenuItem) d.Details).ToList

                ' Without a KEDC license the DVR entry is built but never added. With the license
                ' it is added only when at least one manufacturer group exists.
                If SoftwareRegistration.IsLicensedFor(LicenseType.KEDC) Then
                    If videoMenuItem.SubMenu.Count > 0 Then _menuItems.Add(videoMenuItem)
                End If
            End If

            'Add the application menu
            hasaccesstosomething = False

            Dim applicationSetupMenuItem As New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuApplication.png", "ApplicationSettings")
            Dim applicationSetupSubMenu As New List(Of BubbleBarMenuItem)

            ' Master alone makes ApplicationSettings visible. This also covers the Master-only
            ' entries below that do not set the flag themselves.
            If kp.IsInRole("Master") Then hasaccesstosomething = True
            If (kp.IsInRole("Master") OrElse kp.IsInRole("Administrator")) AndAlso (kp.IsInRole("View-Users") OrElse kp.IsInRole("Add-Users")) Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("UserSetup")) : hasaccesstosomething = True
            If kp.IsInRole("Master") AndAlso kp.IsInRole("View-OptionalFields") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("CommonOptionalFields")) : hasaccesstosomething = True
            If kp.IsInRole("Master") AndAlso kp.IsInRole("View-Holidays") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("MasterHolidays")) : hasaccesstosomething = True
            If kp.IsInRole("Edit-CardTemplates") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("GlobalCardTemplateSetup")) : hasaccesstosomething = True
            If kp.IsInRole("Master") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("AppUtilities")) : applicationSetupSubMenu.Add(New BubbleBarMenuItem("DatabaseMaintenance"))
            If kp.IsInRole("Master") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("CardFormatSetup")) : hasaccesstosomething = True
            ' Administrator alone reaches this entry without setting the flag here. The flag is
            ' then set by the SoftwareRegistration entry, which has the same condition.
            If kp.IsInRole("Master") OrElse kp.IsInRole("Administrator") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("ScheduledTask"))
            If kp.IsInRole("Master") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("DefaultDeviceImages"))
            If kp.IsInRole("Master") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("DeviceStatusImages"))
            If kp.IsInRole("Master") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("CustomTransactionName"))
            If kp.IsInRole("Master") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("MemoryViewer"))
            If kp.IsInRole("Master") AndAlso SoftwareRegistration.IsLicensedFor(LicenseType.Lockdown) Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("LockdownSetup")) : hasaccesstosomething = True
            If kp.IsInRole("Master") OrElse kp.IsInRole("Administrator") Then applicationSetupSubMenu.Add(New BubbleBarMenuItem("SoftwareRegistration")) : hasaccesstosomething = True

            If hasaccesstosomething Then
                applicationSetupMenuItem.SubMenu = applicationSetupSubMenu
                _menuItems.Add(applicationSetupMenuItem)
            End If

            'Add the Status Menu Item
            Dim statusMenuItem As New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuStatus.png", "Status")
            ' Status is the one top-level entry added for every principal that passes the gate,
            ' always holding at least the Status page.
            Dim statusSubMenu As New List(Of BubbleBarMenuItem) From {
                New BubbleBarMenuItem("Status")
            }
            If kp.IsInRole("View-TransactionResponse") Then statusSubMenu.Add(New BubbleBarMenuItem("TransactionResponse"))
            If kp.IsInRole("CanLockdown") Then statusSubMenu.Add(New BubbleBarMenuItem("Lockdown"))
            statusMenuItem.SubMenu = statusSubMenu
            _menuItems.Add(statusMenuItem)

            'Add maps to the main menu
            If kp.IsInRole("View-Maps") Then
                Dim viewActiveMapMenuItem As New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuMap.png", "ViewActiveMap")

                Dim resourceMapSubMenu As New List(Of BubbleBarMenuItem)

                ' Maps from every site the principal can see are collected into one flat submenu;
                ' they are not grouped by site.
                For Each s In kp.Sites
                    If Not s.Maps Is Nothing Then
                        For Each m In s.Maps
                            resourceMapSubMenu.Add(New BubbleBarMenuItem(m.Name, m))
                        Next
                        ' Subscribed even when a site has no maps yet, so the first map added
                        ' later can create the ViewActiveMap entry.
                        AddHandler s.Maps.CollectionChanged, AddressOf MapCollectionChanged
                    End If
                Next
                ' The map entry is shown only when at least one map exists. MapCollectionChanged
                ' can add it later.
                If resourceMapSubMenu.Count > 0 Then
                    viewActiveMapMenuItem.SubMenu = resourceMapSubMenu.OrderBy(Function(m As BubbleBarMenuItem) m.Details).ToList
                    _menuItems.Add(viewActiveMapMenuItem)
                End If
            End If

            ' Reports never ends up empty: CanRunReports always adds TransactionReport, and
            ' View-AlarmWatch alone adds AlarmWatchSetup.
            If kp.IsInRole("CanRunReports") OrElse kp.IsInRole("View-AlarmWatch") Then
                Dim reportMenuItem As New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuReports.png", "Reports")
                Dim reportSubMenu As New List(Of BubbleBarMenuItem)

                If kp.IsInRole("CanRunReports") Then
                    ' Group items built with the False overload are filled through SubMenu.Add and
                    ' added to Reports only if they end up non-empty.
                    Dim peopleReportsMenu As New BubbleBarMenuItem("PeopleReports", False)
                    If kp.IsInRole("View-People") AndAlso kp.IsInRole("View-Hardware") Then
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("PeopleInOutReport"))
                    End If
                    If kp.IsInRole("View-People") Then
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("CumulativeHoursReport"))
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("PeopleInformationReport"))
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("VisitorInformationReport"))
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("VisitReport"))
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("DeletedPeopleReport"))
                        If kp.IsInRole("View-TimeZones") AndAlso kp.IsInRole("View-Groups") Then peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("PersonReaderAccessReport"))
                    End If
                    If kp.IsInRole("View-TimeZones") AndAlso kp.IsInRole("View-Groups") Then
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("GroupAccessReport"))
                    End If
                    ' Added for every CanRunReports principal, whatever view roles they hold.
                    peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("TotalPeopleByHourReport"))
                    If kp.IsInRole("View-Credentials") Then
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("CredentialUnusedSinceReport"))
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("CredentialActiveOrExpiredReport"))
                    End If
                    If kp.IsInRole("View-People") AndAlso kp.IsInRole("View-Credentials") Then
                        peopleReportsMenu.SubMenu.Add(New BubbleBarMenuItem("FirstUsageReport"))
                    End If
                    If peopleReportsMenu.SubMenu.Count > 0 Then reportSubMenu.Add(peopleReportsMenu)

                    ' The three door summaries need only CanRunReports; ReaderAccessReport also
                    ' needs View-TimeZones and View-Groups.
                    Dim doorReportsMenuItem As New BubbleBarMenuItem("DoorReports", False)
                    doorReportsMenuItem.SubMenu.Add(New BubbleBarMenuItem("DoorAccessGrantedSummaryReport"))
                    doorReportsMenuItem.SubMenu.Add(New BubbleBarMenuItem("DoorInOutSummaryReport"))
                    doorReportsMenuItem.SubMenu.Add(New BubbleBarMenuItem("DoorAccessSummaryReport"))
                    If kp.IsInRole("View-TimeZones") AndAlso kp.IsInRole("View-Groups") Then doorReportsMenuItem.SubMenu.Add(New BubbleBarMenuItem("ReaderAccessReport"))
                    If doorReportsMenuItem.SubMenu.Count > 0 Then reportSubMenu.Add(doorReportsMenuItem)

                    Dim ePlexReportsMenu As New BubbleBarMenuItem("EPlexReports", False)
                    If kp.IsInRole("View-Groups") Then ePlexReportsMenu.SubMenu.Add(New BubbleBarMenuItem("EPlexDoorAccessReport"))
                    If kp.IsInRole("View-Hardware") Then ePlexReportsMenu.SubMenu.Add(New BubbleBarMenuItem("EPlexBatteryLevelReport"))
                    If kp.IsInRole("View-Gateways") Then ePlexReportsMenu.SubMenu.Add(New BubbleBarMenuItem("GatewayInformationReport"))
                    If ePlexReportsMenu.SubMenu.Count > 0 Then reportSubMenu.Add(ePlexReportsMenu)

                    Dim bestReportsMenu As New BubbleBarMenuItem("BESTReports", False)
                    If kp.IsInRole("View-Hardware") Then
                        bestReportsMenu.SubMenu.Add(New BubbleBarMenuItem("BestAvailableGuestCredentialsReport"))
                        bestReportsMenu.SubMenu.Add(New BubbleBarMenuItem("BestAvailableGuestRangesReport"))
                        bestReportsMenu.SubMenu.Add(New BubbleBarMenuItem("BestUsedGuestRangesReport"))
                    End If
                    If kp.IsInRole("View-People") AndAlso kp.IsInRole("View-TimeZones") AndAlso kp.IsInRole("View-Groups") Then bestReportsMenu.SubMenu.Add(New BubbleBarMenuItem("BestDoorAccessReport"))
                    If kp.IsInRole("View-People") AndAlso kp.IsInRole("View-Groups") Then bestReportsMenu.SubMenu.Add(New BubbleBarMenuItem("BestGuestDoorAccessReport"))
                    If kp.IsInRole("View-Doors") Then bestReportsMenu.SubMenu.Add(New BubbleBarMenuItem("BestDoorCredentialAssignmentReport"))
                    If kp.IsInRole("View-People") AndAlso kp.IsInRole("View-Credentials") Then bestReportsMenu.SubMenu.Add(New BubbleBarMenuItem("BestCredentialHistoryReport"))
                    If bestReportsMenu.SubMenu.Count > 0 Then reportSubMenu.Add(bestReportsMenu)

                    ' These three reports sit directly under Reports rather than in a group.
                    If kp.IsInRole("View-Groups") Then reportSubMenu.Add(New BubbleBarMenuItem("GroupStatusReport"))
                    If kp.IsInRole("View-Holidays") Then reportSubMenu.Add(New BubbleBarMenuItem("HolidayReports"))
                    If kp.IsInRole("View-TimeZones") Then reportSubMenu.Add(New BubbleBarMenuItem("ScheduleAssignmentReport"))

                End If

                If kp.IsInRole("View-AlarmWatch") Then
                    reportSubMenu.Add(New BubbleBarMenuItem("AlarmWatchSetup"))
                End If

                ' Site information and system log reports also need Master or Administrator. They
                ' and TransactionReport are placed after AlarmWatchSetup, which fixes their order
                ' in the submenu.
                If kp.IsInRole("CanRunReports") Then
                    If kp.IsInRole("Master") OrElse kp.IsInRole("Administrator") Then
                        reportSubMenu.Add(New BubbleBarMenuItem("SiteInformationReport"))
                        reportSubMenu.Add(New BubbleBarMenuItem("SystemLogReport"))
                    End If
                    reportSubMenu.Add(New BubbleBarMenuItem("TransactionReport"))
                End If

                reportMenuItem.SubMenu = reportSubMenu
                _menuItems.Add(reportMenuItem)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies a single Add or Remove on a site's Maps collection to the ViewActiveMap submenu
    ''' instead of rebuilding. Other actions, such as Reset or Replace, change nothing but still
    ''' raise MenuChanged when the role check passes.
    ''' </summary>
    Private Sub MapCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' ObservableCollection has no Find method, so a List snapshot is searched. The found item
        ' is still the same object held in _menuItems.
        Dim mList As List(Of BubbleBarMenuItem) = _menuItems.ToList
        Dim mapmenu As BubbleBarMenuItem = mList.Find(Function(x As BubbleBarMenuItem)
                                                          Return x.DetailsKey = "ViewActiveMap"
                                                      End Function)
        ' The principal is read from the thread raising the collection event. If it is not a
        ' ValvivioPrincipal holding View-Maps, nothing changes and no event is raised.
        Dim kp As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not kp Is Nothing AndAlso kp.IsInRole("View-Maps") Then
            ' Covers the case where no map existed at build time, or the last one was removed
            ' earlier.
            If mapmenu Is Nothing Then
                Dim m = New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuMap.png", "ViewActiveMap")
                _menuItems.Add(m)
                mapmenu = m
            End If

            If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                For Each i As Map In e.NewItems
                    ' Maps are matched by Equals on the DataContext, so a map already listed is
                    ' not added twice. New entries are appended, not sorted.
                    Dim existing As BubbleBarMenuItem = mapmenu.SubMenu.Find(Function(x As BubbleBarMenuItem) CType(x.DataContext, Map).Equals(i))
                    If existing Is Nothing Then mapmenu.SubMenu.Add(New BubbleBarMenuItem(i.Name, i))
                Next
            ElseIf e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
                For Each i As Map In e.OldItems
                    Dim existing As BubbleBarMenuItem = mapmenu.SubMenu.Find(Function(x As BubbleBarMenuItem) CType(x.DataContext, Map).Equals(i))
                    mapmenu.SubMenu.Remove(existing)

                    ' Once the last map is gone, the top-level map entry is taken out of the bar.
                    ' A later Add recreates it at 264.
                    If mapmenu.SubMenu.Count = 0 Then _menuItems.Remove(mapmenu)
                Next
            End If
            RaiseEvent MenuChanged()
        End If
    End Sub

    ''' <summary>
    ''' Applies a single Add or Remove on a site's VideoDevices collection to the two-level DVR
    ''' submenu: the top-level DVR entry holds manufacturer groups, which hold devices. Role and
    ''' KEDC license are checked when the event arrives.
    ''' </summary>
    Public Sub DVRCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Dim mList As List(Of BubbleBarMenuItem) = _menuItems.ToList
        Dim menu As BubbleBarMenuItem = mList.Find(Function(x As BubbleBarMenuItem)
                                                       Return x.DetailsKey = "DVR"
                                                   End Function)
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not principal Is Nothing AndAlso principal.IsInRole("CanViewCCTV") AndAlso SoftwareRegistration.IsLicensedFor(LicenseType.KEDC) Then
            ' Recreated when DVR was absent at build time, for example when no devices existed, or
            ' after its last group was removed.
            If menu Is Nothing Then
                menu = New BubbleBarMenuItem("/Aurora;component/Resources/Images/MenuDVR.png", "DVR")
                _menuItems.Add(menu)
            End If

            If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                For Each i As VideoDevice In e.NewItems
                    ' Groups are found by DetailsKey, which holds the enum name of the device
                    ' type, as set at 102 and 304.
                    Dim manufacturerMenu As BubbleBarMenuItem = menu.SubMenu.Find(Function(x As BubbleBarMenuItem) x.DetailsKey.Equals(i.Type.ToString))
                    If manufacturerMenu Is Nothing Then
                        manufacturerMenu = New BubbleBarMenuItem(Utils.GetEnumResource(i.Type.ToString), False)
                        manufacturerMenu.DetailsKey = i.Type.ToString
                        menu.SubMenu.Add(manufacturerMenu)
                    End If

                    Dim existing As BubbleBarMenuItem = manufacturerMenu.SubMenu.Find(Function(x As BubbleBarMenuItem) CType(x.DataContext, VideoDevice).Equals(i))
                    ' Duplicates are skipped by VideoDevice equality. New groups and devices are
                    ' appended without the sorting done at build time.
                    If existing Is Nothing Then manufacturerMenu.SubMenu.Add(New BubbleBarMenuItem(i.Name, i))
                Next
            ElseIf e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
                For Each i As VideoDevice In e.OldItems
                    Dim manufacturerMenu As BubbleBarMenuItem = menu.SubMenu.Find(Function(x As BubbleBarMenuItem) x.DetailsKey.Equals(i.Type.ToString))
                    If Not manufacturerMenu Is Nothing Then
                        ' A device whose group or entry cannot be found is skipped silently.
                        Dim existing As BubbleBarMenuItem = manufacturerMenu.SubMenu.FirstOrDefault(Function(x As BubbleBarMenuItem) CType(x.DataContext, VideoDevice).Equals(i))
                        If Not existing Is Nothing Then
                            manufacturerMenu.SubMenu.Remove(existing)

                            ' Removing a group's last device removes the group. For example, with
                            ' one group holding one camera, removing it leaves DVR with zero
                            ' groups, and the check after the loop then removes DVR.
                            If manufacturerMenu.SubMenu.Count = 0 Then
                                menu.SubMenu.Remove(manufacturerMenu)
                            End If
                        End If
                    End If
                Next

                ' Checked once after all removals, so the DVR entry disappears only when no
                ' manufacturer group is left.
                If menu.SubMenu.Count = 0 Then _menuItems.Remove(menu)
            End If
            RaiseEvent MenuChanged()
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to IsRegistered becoming true on a KEDC or Jalvaro license, and then only raises
    ''' MenuChanged. The menu items themselves are not rebuilt, and unregistering raises nothing.
    ''' </summary>
    Private Sub LicensingPropertyWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsRegistered" Then
            If CType(sender, License).IsRegistered Then
                RaiseEvent MenuChanged()
            End If
        End If
    End Sub

End Class
