' Presents one Site to the user interface: its panels split into ACU, ICU, ECU and intrusion
' partition and area lists, its door groups, video devices, holidays and assigned users, plus
' commands that add or delete hardware, banks, door groups and holidays. SetSite (or the
' constructor that takes a site) must run first; until then most properties return Nothing. The
' ACU, ICU, partition and area lists are built on first read and then kept in step by
' PanelsCollectionChanged. That handler is attached the first time Panels is read, and SetSite
' detaches it and drops the lists. Adding hardware starts from the NewPanel command:
' AddNewHardware switches on the DataContext of NewHardwareType, checks communication servers,
' roles and licences, asks for confirmation, creates the item through the site's collections and
' raises HardwareAdded with it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Text
Imports Valvivio.Commands
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.HelperClasses
Imports Valvivio.ResourceTools

''' <summary>
''' Equality goes by the ID that SetSite copies from the site, so two view models built over the
''' same site compare equal.
''' </summary>
Class SiteViewModel
	Inherits ViewModelBase
	Implements IEquatable(Of SiteViewModel)

	''' <summary>
	''' Raised with the newly created object after each successful create: a Bank, DoorGroup, Panel,
	''' VideoDevice or best door group, depending on the path taken.
	''' </summary>
	Public Event HardwareAdded(hardwareAdded As Object)

	''' <summary>
	''' The site being shown. It is Nothing until SetSite runs, and every property and command that
	''' reads it first checks for Nothing or relies on the surrounding catch blocks.
	''' </summary>
	Private WithEvents _site As Site
	''' <summary>
	''' Cache of the site's panels whose exact type is ACU. Nothing means not built yet, and the
	''' ACUs getter builds it from Panels on the next read.
	''' </summary>
	Private _acus As ObservableCollection(Of ACU)
	''' <summary>
	''' Cache of the site's ICU panels. It also feeds Partitions and Areas, which are built only
	''' once this list exists.
	''' </summary>
	Private _icus As ObservableCollection(Of ICU)
	''' <summary>
	''' Cache of partitions gathered from every ICU. It is Nothing until Partitions is read, and
	''' SetSite sets it back to Nothing.
	''' </summary>
	Private _partitions As ObservableCollection(Of IntrusionPartition)
	''' <summary>
	''' Cache of areas gathered from every ICU, built and reset the same way as the partitions
	''' cache.
	''' </summary>
	Private _areas As ObservableCollection(Of IntrusionArea)
	''' <summary>
	''' The site's assigned users other than the signed-in user. SetSite and RefreshSiteUsers empty
	''' it in place, and loadSiteUsers refills it only while it is empty.
	''' </summary>
	Private _siteUsers As MTObservableCollection(Of ValvivioPrincipal)
	''' <summary>
	''' Every principal the signed-in user can see, except that user. refreshSiteUserOptions moves
	''' the site's own users to the front of it.
	''' </summary>
	Private _siteUserOptions As MTObservableCollection(Of ValvivioPrincipal)
	''' <summary>
	''' Its Source is set in the constructor. AddNewHardware reads its "newECUStyle" entry for the
	''' bank selection dialog.
	''' </summary>
	Dim stylesDictionary As System.Windows.ResourceDictionary = New System.Windows.ResourceDictionary
	''' <summary>
	''' True while PanelsCollectionChanged is attached to the current site's panel collection. It
	''' stops the Panels getter from attaching the handler twice.
	''' </summary>
	Private _listeningForPanelChanges As Boolean

#Region "Command Properties"
	''' <summary>
	''' Bound to AddNewHardware by the parameterless constructor. It adds whatever type
	''' NewHardwareType currently carries.
	''' </summary>
	Property NewPanel As RelayCommand

	''' <summary>
	''' Bound to DeleteSelectedHardware, which takes the selected object as the command parameter.
	''' </summary>
	Property DeletePanel As RelayCommand

	''' <summary>
	''' Bound to CreateBank, whose command parameter is the number of floors for the new bank.
	''' </summary>
	Property NewBank As RelayCommand

	Property DeleteBank As RelayCommand
	''' <summary>
	''' Bound to RemoveDoorGroup. DeleteBestDoorGroup is bound to RemoveBestDoorGroup, and
	''' NewHoliday to AddHolidayClick.
	''' </summary>
	Property DeleteDoorGroup As RelayCommand
	Property DeleteBestDoorGroup As RelayCommand
	Property NewHoliday As RelayCommand

#End Region


#Region " Properties "

	Public ReadOnly Property Site As Site
		Get
			Return _site
		End Get
	End Property

	''' <summary>
	''' Holds the item picked from the new-hardware menu. AddNewHardware reads only its DataContext,
	''' compares it against PanelType, VideoDeviceManufacturerEnum and DoorGroupType values, and
	''' treats -1 as "nothing chosen".
	''' </summary>
	Private _newHardwareType As System.Windows.Controls.MenuItem = New System.Windows.Controls.MenuItem With {.DataContext = PanelACUType.ACU, .Header = Utils.GetEnumResource(PanelACUType.ACU.ToString)}
	Public Property NewHardwareType As System.Windows.Controls.MenuItem
		Get
			Return _newHardwareType
		End Get
		Set(ByVal value As System.Windows.Controls.MenuItem)
			_newHardwareType = value
			' Raising the change lets bindings that read NewHardwareType pick up the newly chosen
			' menu item.
			RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("NewHardwareType"))
		End Set
	End Property
	'Returns a list of active groups based on the active property.
	Public ReadOnly Property ActiveGroups As IEnumerable(Of Group)
		Get
			' The groups are copied to a List so FindAll can filter them. Group_PropertyChanged
			' raises a change for this property whenever a group's Active flag changes.
			If _site IsNot Nothing Then
				Dim groups = _site.Groups.ToList
				Return groups.FindAll(Function(g)
															Return g.Active
														End Function).AsEnumerable
			End If
			Return Nothing
		End Get
	End Property
	'Returns a list of active eplex only groups based on the active property.
	Public ReadOnly Property ActiveEPlexGroups As IEnumerable(Of Group)
		Get
			' Keeps only groups that are both Active and IsEPlex. For example, of three active
			' groups where one is EPlex, only that one is returned.
			If _site IsNot Nothing Then
				Dim groups = _site.Groups.ToList
				Return groups.FindAll(Function(g)
															Return g.Active AndAlso g.IsEPlex
														End Function).AsEnumerable
			End If
			Return Nothing
		End Get
	End Property


	''' <summary>
	''' Gets the site panel collection.
	''' </summary>
	''' <value>The panels.</value>
	Public ReadOnly Property Panels As MTObservableCollection(Of Panel)
		Get
			' The first read of Panels with a site set subscribes once to the site's panel
			' collection. This keeps the cached ACU, ICU, partition and area lists in step with adds
			' and removes. SetSite removes the handler and clears the flag before switching sites.
			If _listeningForPanelChanges = False AndAlso _site IsNot Nothing Then
				_listeningForPanelChanges = True
				AddHandler CType(_site.Panels, MTObservableCollection(Of Panel)).CollectionChanged, AddressOf PanelsCollectionChanged
			End If
			' Returns the site's own panel collection, so adds and removes made through it raise
			' the CollectionChanged event handled above.
			Return If((_site IsNot Nothing), _site.Panels, Nothing)
		End Get
	End Property

	''' <summary>
	''' Gets the site acu collection.
	''' </summary>
	''' <value>The acus.</value>
	Public ReadOnly Property ACUs As MTObservableCollection(Of ACU)
		Get
			' Built once per site. Reading Me.Panels also attaches the collection handler, so
			' panels added later reach this list through PanelsCollectionChanged.
			If _site IsNot Nothing AndAlso _acus Is Nothing Then
				' Matching here is on the exact runtime type. PanelsCollectionChanged matches
				' later additions with TypeOf instead.
				Dim acuPanels = From p In Me.Panels Where p.GetType Is GetType(ACU) Select CType(p, ACU)
				_acus = New MTObservableCollection(Of ACU)(acuPanels)
			End If
			Return _acus
		End Get
	End Property

	''' <summary>
	''' Gets the partitions.
	''' </summary>
	''' <value>The partitions.</value>
	Public ReadOnly Property Partitions As MTObservableCollection(Of IntrusionPartition)
		Get
			' Reading ICUs first ensures the ICU cache exists. Without a site, ICUs is Nothing and
			' so is this list.
			If ICUs IsNot Nothing AndAlso _partitions Is Nothing Then
				_partitions = New MTObservableCollection(Of IntrusionPartition)
				For Each icuPanel As ICU In ICUs
					' Only partitions numbered 8 or lower are included when the list is first
					' built. An ICU with partitions 1 to 10 contributes partitions 1 to 8 here.
					For Each ip In icuPanel.Partitions.Where(Function(i) i.Number <= 8)
						_partitions.Add(ip)
					Next
				Next
				Return _partitions
			End If
			Return _partitions
		End Get
	End Property

	''' <summary>
	''' Gets the areas.
	''' </summary>
	''' <value>The areas.</value>
	Public ReadOnly Property Areas As MTObservableCollection(Of IntrusionArea)
		Get
			' Unlike partitions, every area of every ICU is included, with no number filter.
			If ICUs IsNot Nothing AndAlso _areas Is Nothing Then
				_areas = New MTObservableCollection(Of IntrusionArea)
				For Each icuPanel As ICU In ICUs
					For Each ia In icuPanel.Areas
						_areas.Add(ia)
					Next
				Next
				Return _areas
			End If
			Return _areas
		End Get
	End Property

	''' <summary>
	''' Gets the site ICU collection.
	''' </summary>
	''' <value>The Icus.</value>
	Public ReadOnly Property ICUs As MTObservableCollection(Of ICU)
		Get
			' Same lazy pattern as ACUs, matching the exact type ICU. The result is what
			' AddNewHardware checks before offering an intrusion panel.
			If _site IsNot Nothing AndAlso _icus Is Nothing Then
				Dim icuPanels = From p In Me.Panels Where p.GetType Is GetType(ICU) Select CType(p, ICU)
				_icus = New MTObservableCollection(Of ICU)(icuPanels)
			End If
			Return _icus
		End Get
	End Property

	''' <summary>
	''' Gets the site ECU collection.
	''' </summary>
	Public ReadOnly Property ECUs As IEnumerable(Of ECU)
		Get
			' Not cached: each read filters the panel collection with OfType and returns a new
			' list, so SetSite has nothing to reset for ECUs.
			Return If((_site IsNot Nothing), _site.Panels.OfType(Of ECU)().ToList, Nothing)
		End Get
	End Property

	''' <summary>
	''' Gets the EPlex doors assigned to the site's door groups.
	''' </summary>
	Public ReadOnly Property EPlexDoors As IEnumerable(Of EPlexDoor)
		Get
			' Flattens every door group's AssignedDoors and skips groups whose list is Nothing.
			' Groups holding 2 doors, 3 doors and Nothing give 5 doors.
			Return If((_site IsNot Nothing), _site.DoorGroups.Where(Function(dg) dg.AssignedDoors IsNot Nothing).SelectMany(Function(dg) dg.AssignedDoors).ToList, Nothing)
		End Get
	End Property

	Public ReadOnly Property VideoDevices As VideoDeviceList
		Get
			' Returns the site's own video device collection, the same one DeleteSelectedHardware
			' and AddNewHardware change.
			Return If((_site IsNot Nothing), Me.Site.VideoDevices, Nothing)
		End Get
	End Property

	Public ReadOnly Property TransactionSettings As TransactionSettingsList
		Get
			Return If((_site IsNot Nothing), _site.TransactionSettings, Nothing)
		End Get
	End Property

	''' <summary>
	''' The master holidays a site holiday can be added from, and the holiday roles the holiday
	''' page re-reads (SiteHolidayList checks the same roles).
	''' </summary>
	Public ReadOnly Property MasterHolidays As MasterHolidayList
		Get
			' Comes from application settings, so it is the same for every site and does not
			' depend on SetSite.
			Return ApplicationSettings.MasterHolidays
		End Get
	End Property

	Public ReadOnly Property CanAddHolidays As Boolean
		Get
			' Checked against the thread's current principal on every read, so a change of
			' principal shows up on the next read. The edit and delete checks below work the same
			' way.
			Return Threading.Thread.CurrentPrincipal.IsInRole("Add-Holidays")
		End Get
	End Property

	Public ReadOnly Property CanEditHolidays As Boolean
		Get
			Return Threading.Thread.CurrentPrincipal.IsInRole("Edit-Holidays")
		End Get
	End Property

	Public ReadOnly Property CanDeleteHolidays As Boolean
		Get
			Return Threading.Thread.CurrentPrincipal.IsInRole("Delete-Holidays")
		End Get
	End Property

	Public ReadOnly Property SiteUsers As MTObservableCollection(Of ValvivioPrincipal)
		Get
			' Each read calls loadSiteUsers, which fills the list only while it is empty or
			' missing and empties it when there is no site or signed-in user.
			loadSiteUsers()
			Return _siteUsers
		End Get
	End Property

	Public ReadOnly Property SiteUserOptions As MTObservableCollection(Of ValvivioPrincipal)
		Get
			' TryCast yields Nothing when the thread principal is not a ValvivioPrincipal. In that
			' case the list is neither built nor changed.
			Dim currentUser As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
			' The list is filled only when it is missing or empty. A non-empty list is returned as
			' it is; refreshSiteUserOptions is what brings it up to date.
			If _site IsNot Nothing AndAlso
					(_siteUserOptions Is Nothing OrElse _siteUserOptions.Count = 0) AndAlso
					currentUser IsNot Nothing Then
				If _siteUserOptions Is Nothing Then
					' The signed-in user is left out by comparing IDs with Object.Equals, so it is
					' a value comparison and not a reference check.
					_siteUserOptions = New MTObservableCollection(Of ValvivioPrincipal)(currentUser.Principals.Where(Function(p) Not Object.Equals(p.ID, currentUser.ID)))
				Else
					' An existing but empty list is refilled in place, keeping the same collection
					' instance that anything bound to it already holds.
					Dim allAvailableSystemUsers As New List(Of ValvivioPrincipal)(currentUser.Principals.Where(Function(p) Not Object.Equals(p.ID, currentUser.ID)))
					If allAvailableSystemUsers IsNot Nothing AndAlso allAvailableSystemUsers.Count > 0 Then
						For Each user As ValvivioPrincipal In allAvailableSystemUsers
							_siteUserOptions.Add(user)
						Next
					End If
				End If


			End If

			Return _siteUserOptions

		End Get
	End Property

	''' <summary>
	''' Refresh the list of System Users.
	''' </summary>
	Friend Sub RefreshSiteUsers()
		' Emptying the list makes the next loadSiteUsers call reload it from the site's
		' AssignedUsers, for example after AddUser or RemoveUser changed them.
		If Me._siteUsers IsNot Nothing Then
			Me._siteUsers.Clear()
		End If
		refreshSiteUserOptions()
	End Sub

	''' <summary>
	''' Updates Site User Options
	''' </summary>
	Private Sub refreshSiteUserOptions()
		Dim currentUser As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
		' Reading SiteUserOptions here may build the list first. If that leaves it Nothing, for
		' example with no site, nothing is refreshed.
		If SiteUserOptions IsNot Nothing AndAlso currentUser IsNot Nothing Then

			Dim allAvailableSystemUsers As New List(Of ValvivioPrincipal)(currentUser.Principals.Where(Function(p) (Not Object.Equals(p.ID, currentUser.ID))))


			' The loop runs over a ToList copy because removing items from a collection while
			' enumerating it directly throws InvalidOperationException.
			For Each siteUser In SiteUserOptions.ToList
				' Options no longer among the visible principals are dropped, then missing ones
				' are added, so the list ends with the same members as allAvailableSystemUsers.
				If Not allAvailableSystemUsers.Contains(siteUser) Then
					SiteUserOptions.Remove(siteUser)
				End If
			Next

			For Each user As ValvivioPrincipal In allAvailableSystemUsers
				If Not SiteUserOptions.Contains(user) Then
					SiteUserOptions.Add(user)
				End If
			Next

			' RefreshSiteUsers has just emptied _siteUsers, so this call reloads it before the
			' site users are moved to the front.
			loadSiteUsers()
			Dim counter As Integer = 0

			' The site's users, ordered by surname, are moved to the front in that order. Options
			' [A,B,C,D] with site users [D,B] become [D,A,B,C], then [D,B,A,C]. With only one site
			' user, nothing is reordered.
			Dim subListOfUsers = SiteUsers.OrderBy(Function(u) u.Surname).ToList
			If subListOfUsers.Count > 1 Then
				For Each user In subListOfUsers
					SiteUserOptions.Remove(user)
					SiteUserOptions.Insert(counter, user)
					counter += 1
				Next
			End If


		End If
	End Sub


	''' <summary>
	''' Fills _siteUsers from the site's assigned users, excluding the signed-in user. A non-empty
	''' list is not reloaded; RefreshSiteUsers clears it first. With no site or no signed-in
	''' ValvivioPrincipal, the list is emptied.
	''' </summary>
	Private Sub loadSiteUsers()
		Dim currentUser As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
		If _site IsNot Nothing AndAlso currentUser IsNot Nothing Then
			' The filtered list is built on every call, but it is only used when _siteUsers is
			' missing or empty.
			Dim availableSystemUsers As List(Of ValvivioPrincipal) = New List(Of ValvivioPrincipal)(_site.AssignedUsers.Where(Function(p) Not Object.Equals(p.ID, currentUser.ID)))
			If availableSystemUsers IsNot Nothing Then
				If _siteUsers Is Nothing Then
					_siteUsers = New MTObservableCollection(Of ValvivioPrincipal)(availableSystemUsers)
				ElseIf _siteUsers.Count = 0 Then
					For Each user As ValvivioPrincipal In availableSystemUsers
						_siteUsers.Add(user)
					Next
				End If
			End If
		Else
			If _siteUsers IsNot Nothing AndAlso _siteUsers.Count > 0 Then
				_siteUsers.Clear()
			End If
		End If
	End Sub

	''' <summary>
	''' Adds a user to the site only when there is a site and the signed-in ValvivioPrincipal has
	''' Master or Administrator, and also has Edit-Users, or has Edit-SiteInformation while the site
	''' is still new. Otherwise it does nothing and shows nothing.
	''' </summary>
	Friend Sub AddUser(valvivioUser As ValvivioPrincipal)
		If _site IsNot Nothing Then
			Dim currentUser As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
			If currentUser IsNot Nothing Then
				If currentUser IsNot Nothing Then
					If (System.Threading.Thread.CurrentPrincipal.IsInRole("Master") Or
		  System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) AndAlso
		 (System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse
		 (System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso _site.IsNew)) Then
						Try
							' Only the site's AssignedUsers changes here. _siteUsers picks the
							' user up after RefreshSiteUsers clears it and loadSiteUsers reloads
							' it.
							_site.AssignedUsers.Add(valvivioUser)
						Catch ex As ArgumentException
							'do nothing it has already been added
						Catch ex As InvalidOperationException
							'Do nothing, it's already added.
						Catch ex As System.Security.SecurityException
							' A SecurityException shows a permission message. Other unexpected
							' errors are logged with full details and shown as a general
							' assignment error.
							MessageBox.Show(LocalizationExtension.GetResource("NoEditUserPermission", Nothing))
						Catch ex As Exception
							ErrorManagement.LogError(String.Format("Something went wrong assigning a user to a site from the site screen: {0}{1}",
																Environment.NewLine,
																ex.ToString))
							MessageBox.Show(LocalizationExtension.GetResource("SiteAssignmentError", Nothing))
						End Try
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Uses the same role rule as AddUser, and also does nothing when there is no site, no
	''' ValvivioPrincipal or no matching role.
	''' </summary>
	Friend Sub RemoveUser(valvivioUser As ValvivioPrincipal)
		If _site IsNot Nothing Then
			Dim currentUser As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
			If currentUser IsNot Nothing Then
				If (System.Threading.Thread.CurrentPrincipal.IsInRole("Master") Or
	  System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) AndAlso
	 (System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse
	 (System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso _site.IsNew)) Then

					Try
						' Argument and InvalidOperation exceptions are ignored and treated as
						' "already removed". Permission and other failures are reported the same
						' way as in AddUser.
						_site.AssignedUsers.Remove(valvivioUser)
					Catch ex As ArgumentException
						'do nothing it's already been removed.
					Catch ex As InvalidOperationException
						'do nothing
					Catch ex As System.Security.SecurityException
						MessageBox.Show(LocalizationExtension.GetResource("NoEditUserPermission", Nothing))
					Catch ex As Exception
						ErrorManagement.LogError(String.Format("Something went wrong removing a user from a site from the site screen: {0}{1}",
															Environment.NewLine,
															ex.ToString))
						MessageBox.Show(LocalizationExtension.GetResource("SiteAssignmentError", Nothing))
					End Try

				End If
			End If
		End If
	End Sub

	''' <summary>
	''' These argument objects are created once and reused for every "Site" and "ActiveGroups"
	''' change notification.
	''' </summary>
	Private ReadOnly SiteChangedEventArgs As New PropertyChangedEventArgs("Site")
	Private ReadOnly SiteGroupsChangedEventArgs As New PropertyChangedEventArgs("ActiveGroups")

#End Region


#Region " Constructors "

	''' <summary>
	''' Calls the parameterless constructor first so the styles and commands exist. SetSite runs
	''' only for a non-Nothing site, so New(Nothing) leaves the view model with no site.
	''' </summary>
	Public Sub New(site As Site)
		Me.New
		If site IsNot Nothing Then
			SetSite(site)
		End If
	End Sub

	Public Sub New()
		' The pack URI loads dialog styles from the application's resources. The "newECUStyle"
		' entry that AddNewHardware reads must be present there.
		stylesDictionary.Source = New System.Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
		' Each command wraps one method of this class; the UI's command parameter becomes that
		' method's argument where it takes one.
		NewPanel = New RelayCommand(AddressOf AddNewHardware)
		DeletePanel = New RelayCommand(AddressOf DeleteSelectedHardware)
		NewBank = New RelayCommand(AddressOf CreateBank)
		DeleteBank = New RelayCommand(AddressOf RemoveBank)
		DeleteDoorGroup = New RelayCommand(AddressOf RemoveDoorGroup)
		DeleteBestDoorGroup = New RelayCommand(AddressOf RemoveBestDoorGroup)
		NewHoliday = New RelayCommand(AddressOf AddHolidayClick)
	End Sub

#End Region


#Region " Methods "


	''' <summary>
	''' Switches the view model to another site, or to none when passed Nothing. Handlers must come
	''' off the old site's groups and panel collection before _site is replaced, because afterwards
	''' the old collections can no longer be reached. Otherwise the old site's events would keep
	''' raising changes here and changing the new site's lists.
	''' </summary>
	Public Sub SetSite(site As Site)
		If _site IsNot Nothing Then

			' ID returns to Guid.Empty and gets the new site's ID only once a new site is set, so
			' a view model switched to Nothing no longer equals one showing the old site.
			ID = System.Guid.Empty
			For Each g In _site.Groups
				RemoveHandler g.PropertyChanged, AddressOf Group_PropertyChanged
			Next

			' The panel handler is removed only if the Panels getter attached it; the flag is
			' cleared either way.
			If _listeningForPanelChanges Then
				RemoveHandler CType(_site.Panels, MTObservableCollection(Of Panel)).CollectionChanged, AddressOf PanelsCollectionChanged
			End If
			_listeningForPanelChanges = False
		End If
		' The cached user, ACU, ICU, partition and area lists are emptied so that their next read is
		' rebuilt from the new site. loadSiteUsers refills _siteUsers only when it is empty.
		If _siteUsers IsNot Nothing Then
			' The user list is emptied in place instead of set to Nothing, so views bound to
			' SiteUsers keep their instance and see it refill for the new site.
			_siteUsers.Clear()
		End If
		If _acus IsNot Nothing Then
			' Emptying the old list before dropping it leaves anything still holding that instance
			' with no panels from the old site. The next read builds a new list.
			_acus.Clear()
			_acus = Nothing
		End If

		If _icus IsNot Nothing Then
			_icus.Clear()
			_icus = Nothing
		End If
		' Partitions and areas are simply dropped. They are rebuilt from the new ICU list on next
		' read.
		_partitions = Nothing
		_areas = Nothing


		_site = site

		If _site IsNot Nothing Then
			' The new site is refreshed before handlers are attached, so the handlers go on the
			' group objects the site holds after the refresh.
			_site.Refresh(False)
			For Each g In _site.Groups
				AddHandler g.PropertyChanged, AddressOf Group_PropertyChanged
			Next
			ID = _site.ID
		End If
		' Raised even when the site is Nothing, so bindings re-read every site-dependent property.
		RaisePropertyChangedEvent(Me, SiteChangedEventArgs)
	End Sub


	''' <summary>
	''' No property-level validation is done here; every property name reports valid.
	''' </summary>
	Public Overrides Function Validate(propertyName As String) As Boolean
		Return True
	End Function

	''' <summary>
	''' Creates a bank with the given floor count and returns it, or returns Nothing after showing a
	''' message. AddNewHardware relies on that Nothing to skip creating the panel. With no site set,
	''' the NullReferenceException ends up in the general catch, where it is logged and shown.
	''' </summary>
	Public Function CreateBank(numberOfFloors As Integer) As Bank
		Dim _bank As Bank
		Try
			Dim newBank As Bank
			newBank = _site.Banks.Create(numberOfFloors)
			' HardwareAdded is raised only once the create succeeded, and before the bank is
			' returned to the caller.
			RaiseEvent HardwareAdded(newBank)
			_bank = newBank

		Catch ex As SecurityException
			Dim title As String = LocalizationExtension.GetResource("Bank", Nothing)
			MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), title),
													title,
													System.Windows.MessageBoxButton.OK,
													System.Windows.MessageBoxImage.Error)
			_bank = Nothing

		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing),
											LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing),
											 System.Windows.MessageBoxButton.OK,
											 System.Windows.MessageBoxImage.Error)
			_bank = Nothing
		Catch ex As Exception
			Dim title As String = LocalizationExtension.GetResource("AddError", Nothing)
			' The log entry is "Add Error", a newline, ex.ToString, another newline and the stack
			' trace, from the format's repeated {1} placeholder.
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
			' The localized AddError text is the message and the localized "Bank" text is the
			' caption.
			MessageBox.Show(title,
											LocalizationExtension.GetResource("Bank", Nothing),
											System.Windows.MessageBoxButton.OK,
											System.Windows.MessageBoxImage.Error)
			_bank = Nothing
		End Try

		Return _bank
	End Function

	''' <summary>
	''' Creates one door group on the site and follows the same pattern as CreateBank: it raises
	''' HardwareAdded and returns the group, or Nothing after a message.
	''' </summary>
	Public Function CreateDoorGroup() As DoorGroup
		Dim _doorgroup As DoorGroup

		Try
			Dim newDoorGroup As DoorGroup
			newDoorGroup = _site.DoorGroups.Create()
			RaiseEvent HardwareAdded(newDoorGroup)
			_doorgroup = newDoorGroup
		Catch ex As SecurityException
			Dim title As String = LocalizationExtension.GetResource("DoorGroup", Nothing)
			MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), title),
										  title,
										  MessageBoxButton.OK, MessageBoxImage.Error)
			_doorgroup = Nothing
		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing),
											LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing),
											 System.Windows.MessageBoxButton.OK,
											 System.Windows.MessageBoxImage.Error)
			_doorgroup = Nothing
		Catch ex As Exception
			Dim title As String = LocalizationExtension.GetResource("AddError", Nothing)
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
			MessageBox.Show(title, LocalizationExtension.GetResource("DoorGroup", Nothing),
											System.Windows.MessageBoxButton.OK,
											System.Windows.MessageBoxImage.Error)
			_doorgroup = Nothing
		End Try

		Return _doorgroup
	End Function

	''' <summary>
	''' Deletes a bank after a Yes/No prompt whose default answer is No. A lost database connection
	''' is reported before any prompt, and a Nothing bank does nothing.
	''' </summary>
	Private Sub RemoveBank(selectedBank As Bank)
		If DbExtensions.DatabaseState.CanConnect Then
			If selectedBank IsNot Nothing Then
				Dim title As String = LocalizationExtension.GetResource("Bank", Nothing)
				Dim message As String = String.Format(LocalizationExtension.GetResource("ConfirmBankDeletion", Nothing),
																							selectedBank.Name)
				Dim sb As StringBuilder
				' When the bank still has ECUs, each is listed under a warning. For message M,
				' warning W and ECUs A and B, the text becomes a newline, M, a newline, W, a
				' newline, "- A" and "- B", each on its own line.
				If selectedBank.ECUs.Count > 0 Then
					sb = New StringBuilder
					For Each ecuPanel In selectedBank.ECUs
						sb.AppendLine(String.Format("- {0}", ecuPanel.Name))
					Next
					message = String.Format("{1}{0}{1}{2}{1}{3}",
																	message,
																	Environment.NewLine,
																	LocalizationExtension.GetResource("BankDeletionWarning", Nothing),
																	sb.ToString())
				End If
				If MessageBox.Show(message,
										title,
										System.Windows.MessageBoxButton.YesNo,
										System.Windows.MessageBoxImage.Exclamation,
										System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
					Try
						' Each failure has its own handling: a permission message, a
						' connection-lost message, a silent refresh of the bank list if the bank
						' was already deleted, or a logged error after the bank's RejectChanges.
						_site.Banks.Delete(selectedBank)
					Catch ex As SecurityException
						message = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), title)
						MessageBox.Show(message, title,
									  MessageBoxButton.OK, MessageBoxImage.Error)
					Catch ex As ValvivioDatabaseConnectionLostException
						MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing),
											LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing),
											 System.Windows.MessageBoxButton.OK,
											 System.Windows.MessageBoxImage.Error)
					Catch ex As ItemAlreadyDeleted
						'Ignore
						_site.Banks.Refresh(False)
					Catch ex As Exception
						' RejectChanges runs on the bank before the error is logged and shown, so
						' the bank object is rolled back through its own method.
						selectedBank.RejectChanges()
						message = LocalizationExtension.GetResource("DeleteError", Nothing)
						ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
						MessageBox.Show(message, title,
									  MessageBoxButton.OK, MessageBoxImage.Error)
					End Try
				End If
			End If
		Else
			MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing),
														 LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing),
														 System.Windows.MessageBoxButton.OK,
														 System.Windows.MessageBoxImage.Error)
		End If
	End Sub


	''' <summary>
	''' Deletes an EPlex door group after a Yes/No prompt with No as default, after first checking
	''' that the database can be reached.
	''' </summary>
	Private Sub RemoveDoorGroup(selectedDoorGroup As DoorGroup)
		If DbExtensions.DatabaseState.CanConnect Then
			If selectedDoorGroup IsNot Nothing Then

				Dim title As String = LocalizationExtension.GetResource("EPlexDoorGroup", Nothing)
				Dim message As String = String.Format(LocalizationExtension.GetResource("ConfirmEPlexDoorGroupDeletion", Nothing),
																						  selectedDoorGroup.Name)
				If MessageBox.Show(message,
								   title,
								   System.Windows.MessageBoxButton.YesNo,
								   System.Windows.MessageBoxImage.Exclamation,
								   System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
					Try
						_site.DoorGroups.Delete(selectedDoorGroup)
						' When the last door group is gone, the site's Groups are reloaded;
						' ActiveGroups and ActiveEPlexGroups read Groups and so return the
						' reloaded list on their next read.
						If _site.DoorGroups.Count = 0 Then
							_site.Groups.Refresh(False)
						End If

					Catch ex As InvalidOperationException
						' An InvalidOperationException rolls the group back and shows the
						' exception's own message, not a localized one.
						selectedDoorGroup.RejectChanges()
						MessageBox.Show(ex.Message, title, MessageBoxButton.OK, MessageBoxImage.Error)
					Catch ex As SecurityException
						message = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), title)
						MessageBox.Show(message, title,
									  MessageBoxButton.OK, MessageBoxImage.Error)
					Catch ex As ValvivioDatabaseConnectionLostException
						MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
					Catch ex As Exception
						selectedDoorGroup.RejectChanges()
						message = LocalizationExtension.GetResource("DeleteError", Nothing)
						ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}",
																						"Delete Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
						MessageBox.Show(message, title,
									  MessageBoxButton.OK, MessageBoxImage.Error)
					End Try
				End If
			End If
		Else
			MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
		End If
	End Sub


	''' <summary>
	''' Same flow as RemoveDoorGroup for best door groups, but messages go through HelperFunctions
	''' and Groups are not reloaded afterwards.
	''' </summary>
	Private Sub RemoveBestDoorGroup(selectedDoorGroup As BestDoorGroup)
		If DbExtensions.DatabaseState.CanConnect Then
			If selectedDoorGroup IsNot Nothing Then
				Dim title As String = LocalizationExtension.GetResource("BestDoorGroup", Nothing)
				Dim response As MessageBoxResult = MessageBox.Show(String.Format(LocalizationExtension.GetResource("ConfirmDeletionOf", Nothing), selectedDoorGroup.Name),
								   title,
								   System.Windows.MessageBoxButton.YesNo,
								   System.Windows.MessageBoxImage.Exclamation,
								   System.Windows.MessageBoxResult.No)
				If response = MessageBoxResult.Yes Then
					Try
						' The selected group's RejectChanges runs on invalid-operation and
						' unexpected failures. Permission and connection failures only show a
						' message.
						_site.BestDoorGroups.Delete(selectedDoorGroup)
					Catch ex As InvalidOperationException
						selectedDoorGroup.RejectChanges()
						HelperFunctions.DisplayErrorMessage(ex.Message, title)
					Catch ex As SecurityException
						HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), title), title)
					Catch ex As ValvivioDatabaseConnectionLostException
						HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
					Catch ex As Exception
						selectedDoorGroup.RejectChanges()
						ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}",
																						"Delete Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
						HelperFunctions.DisplayExceptionMessage(LocalizationExtension.GetResource("DeleteError", Nothing), title, ex)
					End Try
				End If
			End If

		Else
			HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
		End If
	End Sub

	''' <summary>
	''' Deletes the selected hardware.
	''' </summary>
	Private Sub DeleteSelectedHardware(selectedHardware As Object)
		If DbExtensions.DatabaseState.CanConnect Then
			Dim _hardwareType As String = LocalizationExtension.GetResource("Hardware", Nothing)
			Dim text As String
			Try
				Dim objectType = selectedHardware.GetType
				If objectType Is GetType(ACU) OrElse objectType Is GetType(ECU) OrElse objectType Is GetType(ICU) Then
					Try
						' IsPanelAMaster returns an Object that is compared with True. A master
						' panel gets the DeleteMasterPanel warning in place of the usual
						' confirmation that names the panel.
						Dim isMaster As Object = Panel.IsPanelAMaster(TryCast(selectedHardware, Panel).ID)

						If isMaster = True Then
							text = LocalizationExtension.GetResource("DeleteMasterPanel", Nothing)
						Else
							text = String.Format(LocalizationExtension.GetResource("ConfirmPanelDeletion", Nothing), selectedHardware.Name)
						End If
						If MessageBox.Show(text, _hardwareType, _
						  System.Windows.MessageBoxButton.YesNo, _
						  System.Windows.MessageBoxImage.Exclamation, _
						  System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
							' The Using block disposes the WaitCursor when the delete returns or
							' throws.
							Using wc As New WaitCursor
								' If the delete removes the panel from the collection,
								' PanelsCollectionChanged drops it and its partitions and areas
								' from the cached lists.
								_site.Panels.Delete(CType(selectedHardware, Panel))
							End Using
						End If
					Catch ex As ValvivioDatabaseConnectionLostException
						MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
					Catch ex As ItemAlreadyDeleted
						' An already-deleted panel is not an error here. The panel list is
						' refreshed so the view matches the store.
						_site.Panels.Refresh(False, True)
					Catch ex As Exception
						' The type decides which RejectChanges to call and which caption to show.
						' The final branch can only be an ICU, because the outer test allows only
						' these three types.
						If TypeOf selectedHardware Is ACU Then
							CType(selectedHardware, ACU).RejectChanges()
							_hardwareType = LocalizationExtension.GetResource("ACU", Nothing)
						ElseIf TypeOf selectedHardware Is ECU Then
							CType(selectedHardware, ECU).RejectChanges()
							_hardwareType = LocalizationExtension.GetResource("ECU", Nothing)
						Else
							CType(selectedHardware, ICU).RejectChanges()
							_hardwareType = LocalizationExtension.GetResource("ICU", Nothing)
						End If
						text = LocalizationExtension.GetResource("DeleteError", Nothing)
						ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}",
																						"Delete Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
						MessageBox.Show(text, _hardwareType,
									  MessageBoxButton.OK, MessageBoxImage.Error)
					End Try

				ElseIf objectType Is GetType(VideoDevice) Then
					Try
						text = String.Format(LocalizationExtension.GetResource("ConfirmVideoDeviceDeletion", Nothing), selectedHardware.Name)
						If MessageBox.Show(text, _hardwareType, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Exclamation, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
							' Video devices are deleted through the site's VideoDevices
							' collection, with no master-panel check.
							_site.VideoDevices.Delete(CType(selectedHardware, VideoDevice))
						End If
					Catch ex As ValvivioDatabaseConnectionLostException
						MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
					Catch ex As Exception
						CType(selectedHardware, VideoDevice).RejectChanges()
						text = LocalizationExtension.GetResource("DeleteError", Nothing)
						ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}",
																						"Delete Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
						MessageBox.Show(text, LocalizationExtension.GetResource("VideoDevice", Nothing),
									  MessageBoxButton.OK, MessageBoxImage.Error)
					End Try
				Else
					' This exception is caught by the outer general handler below, so an
					' unsupported object is logged and shown like any other delete error.
					Throw New ArgumentException("Invalid object.")
				End If

			Catch ex As SecurityException
				text = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), _hardwareType)
				MessageBox.Show(text, _hardwareType,
									  MessageBoxButton.OK, MessageBoxImage.Error)
			Catch ex As ValvivioDatabaseConnectionLostException
				MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
			Catch ex As Exception
				text = LocalizationExtension.GetResource("DeleteError", Nothing)
				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}",
																						"Delete Error",
																						Environment.NewLine,
																						ex.ToString,
																						ex.StackTrace))
				MessageBox.Show(text, _hardwareType,
									  MessageBoxButton.OK, MessageBoxImage.Error)
			End Try
		Else
			MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
		End If
	End Sub


	Friend Sub AddNewHardware()
		' Stays False unless the delegate set through SetConfirmExitBeforeAddingNewHardware
		' returns True, so with no delegate set the command does nothing at all.
		Dim exitBeforeAdd As Boolean
		If DbExtensions.DatabaseState.CanConnect Then
			If _confirmExitBeforeAdding IsNot Nothing Then
				exitBeforeAdd = _confirmExitBeforeAdding()
			End If

			If exitBeforeAdd Then

				' The comparisons on DataContext, an Object, are late-bound. Enum values are
				' compared by their numeric value, and in the Select Case blocks below the first
				' matching Case wins.
				If _newHardwareType.DataContext = -1 Then
					'This condition occurs when the drop-down is clicked but no item chosen.  exit the method.
					Return
				End If
				' Panels can be added only when at least one communication server exists. Video
				' manufacturers and door group types skip that test. For example, with no servers,
				' choosing PanelType.ACU250 shows the AddOrStartComms message.
				If ApplicationSettings.CommunicationServers.Count > 0 Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Pelco Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Exacq Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Milestone Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Honeywell Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Panasonic Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.OpenEyeOWS Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Toshiba Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.ToshibaESeries Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Nice_Digital Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.LiLIN Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.ValvivioSpec Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.DVTel Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Verint Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Wavestore Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.MarchNetworks Or
					_newHardwareType.DataContext = VideoDeviceManufacturerEnum.Vivotek Or
					_newHardwareType.DataContext = DoorGroupType.AperioEPlex Or
					_newHardwareType.DataContext = DoorGroupType.EPLEXInternal Or
					_newHardwareType.DataContext = DoorGroupType.CardGroup Then

					Dim title As String = LocalizationExtension.GetResource("ConfirmHardwareInstallation", Nothing)
					Dim text As String = LocalizationExtension.GetResource("ConfirmHardwareInstallationMessage", Nothing)
					Dim currentPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
					' Without the Add-Hardware role an error is shown and nothing is created.
					' Licence checks and prompts come only after this role check.
					If Not currentPrincipal.IsInRole("Add-Hardware") Then
						title = LocalizationExtension.GetResource("Hardware", Nothing)
						HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), title), title)
					Else
						' Licence pre-check by type: access panels need a free hardware licence,
						' intrusion panels an intrusion licence and video devices a video licence.
						' On failure the licence message appears if the database is reachable,
						' otherwise the connection-lost message, and the method returns.
						Select Case _newHardwareType.DataContext
							Case PanelType.ACU150, PanelType.ACU250, PanelType.ACU4500, PanelType.ACU8500, PanelType.ECU1500, PanelType.ECU2500, PanelType.ICU150, PanelType.ICU150N, PanelType.ICU150EvKX, PanelType.KC2A, PanelType.KC4A, PanelType.KC8A
								If Not SoftwareRegistration.HardwareLicenseAvailable Then
									If DbExtensions.DatabaseState.CanConnect Then
										HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("NoAvailableEliteEditionLockoutLicenses", "BaseDataValidation"),
																				FileAttributes.AssemblyTitle)
									Else
										HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
									End If
									Return
								End If
							Case PanelType.ICU4, PanelType.ICU8, PanelType.ICU16, PanelType.ICU2X8, PanelType.DMPXR100
								If Not SoftwareRegistration.IsLicensedFor(LicenseType.Intrusion) Then
									If DbExtensions.DatabaseState.CanConnect Then
										HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("NoIntrusionLicenseAvailable", "BaseDataValidation"),
																				FileAttributes.AssemblyTitle)
									Else
										HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
									End If
									Return
								End If
							Case VideoDeviceManufacturerEnum.Pelco,
								VideoDeviceManufacturerEnum.Exacq,
								VideoDeviceManufacturerEnum.Nice_Digital,
								VideoDeviceManufacturerEnum.ValvivioSpec,
								VideoDeviceManufacturerEnum.Milestone,
								VideoDeviceManufacturerEnum.LiLIN,
								VideoDeviceManufacturerEnum.Honeywell,
								VideoDeviceManufacturerEnum.Panasonic,
								VideoDeviceManufacturerEnum.Toshiba,
								VideoDeviceManufacturerEnum.ToshibaESeries,
								VideoDeviceManufacturerEnum.DVTel,
								VideoDeviceManufacturerEnum.Verint,
								VideoDeviceManufacturerEnum.Wavestore,
								VideoDeviceManufacturerEnum.OpenEyeOWS,
								VideoDeviceManufacturerEnum.MarchNetworks,
								VideoDeviceManufacturerEnum.Vivotek
								If Not SoftwareRegistration.IsLicensedFor(LicenseType.VideoLicense) Then
									If DbExtensions.DatabaseState.CanConnect Then
										HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("NoVideoLicense", "BaseDataValidation"),
																				FileAttributes.AssemblyTitle)
									Else
										HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
									End If
									Return
								End If
						End Select
						' Only licence, connection and validation exceptions are caught here. Any
						' other exception from a create passes up to whatever invoked the command.
						Try
							'Based on the product code, create accordingly
							Select Case _newHardwareType.DataContext
								' The confirmation text is the localized installation message
								' followed by a model code. Some models also get a firmware note;
								' for ACU250 it is the message, "CA250", a blank line and
								' RequiredFirmwareNotification.
								Case PanelType.ACU150, PanelType.ACU250, PanelType.ACU4500, PanelType.ACU8500, PanelType.ICU150, PanelType.ICU150N, PanelType.KC2A, PanelType.KC4A, PanelType.KC8A
									Select Case _newHardwareType.DataContext
										Case PanelType.ACU150
											text += "CA150" + Environment.NewLine + Environment.NewLine + LocalizationExtension.GetResource("RequiredFirmwareNotificationCA150", Nothing)
										Case PanelType.ACU250
											text += "CA250" + Environment.NewLine + Environment.NewLine + LocalizationExtension.GetResource("RequiredFirmwareNotification", Nothing)
										Case PanelType.ACU4500
											text += "CA4500" + Environment.NewLine + Environment.NewLine + LocalizationExtension.GetResource("RequiredFirmwareNotification", Nothing)
										Case PanelType.ACU8500
											text += "CA8500" + Environment.NewLine + Environment.NewLine + LocalizationExtension.GetResource("RequiredFirmwareNotification", Nothing)
										Case PanelType.ICU150
											text += "CA150WL"
										Case PanelType.ICU150N
											text += "CA150WLN"
										Case PanelType.KC2A
											text += "KC2A"
										Case PanelType.KC4A
											text += "KC4A"
										Case PanelType.KC8A
											text += "KC8A"
									End Select


									' This prompt has no explicit default button. The panel is
									' created only on Yes, and HardwareAdded then carries it.
									If MessageBox.Show(text, _
								title, _
								System.Windows.MessageBoxButton.YesNo, _
								System.Windows.MessageBoxImage.Exclamation) = System.Windows.MessageBoxResult.Yes Then
										Using wc As New WaitCursor
											If _site.Panels IsNot Nothing Then
												Dim _hardware As Panel = _site.Panels.Create(CType(_newHardwareType.DataContext, PanelType))
												RaiseEvent HardwareAdded(_hardware)

											End If
										End Using

									End If
								Case PanelType.ICU4, PanelType.ICU8, PanelType.ICU16, PanelType.ICU2X8, PanelType.DMPXR100
									Select Case _newHardwareType.DataContext
										Case PanelType.ICU4
											' The intrusion model names come from enum resources,
											' not literal codes.
											text += LocalizationExtension.GetEnumResource("DSCMaxsys", Nothing)
										Case PanelType.ICU8
											text += LocalizationExtension.GetEnumResource("DSCPC1616", Nothing)
										Case PanelType.ICU16
											text += LocalizationExtension.GetEnumResource("DSCPC1832", Nothing)
										Case PanelType.ICU2X8
											text += LocalizationExtension.GetEnumResource("DSCPC1864", Nothing)
										Case PanelType.DMPXR100
											text += LocalizationExtension.GetEnumResource("DMPXR550", Nothing)
									End Select
									' An intrusion panel is only offered for creation once the
									' ICUs list has been built; otherwise this branch does nothing.
									If _icus IsNot Nothing Then
										If MessageBox.Show(text, _
										title, _
										System.Windows.MessageBoxButton.YesNo, _
										System.Windows.MessageBoxImage.Exclamation) = System.Windows.MessageBoxResult.Yes Then
											Using wc As New WaitCursor
												If _site.Panels IsNot Nothing Then
													Dim _hardware As Panel = _site.Panels.Create(CType(_newHardwareType.DataContext, PanelType))
													RaiseEvent HardwareAdded(_hardware)

												End If
											End Using
										End If


									End If
								' These types need a bank. If the site already has banks, a dialog
								' lets the user pick one or ask for a new one. A new bank needs
								' the Add-Banks role and is created with the chosen number of
								' floors.
								Case PanelType.ECU1500, PanelType.ECU2500, PanelType.ICU150EvKX, PanelType.ICU150EvTX
									Select Case _newHardwareType.DataContext
										Case PanelType.ECU1500
											text += "EC1500" + Environment.NewLine + Environment.NewLine + LocalizationExtension.GetResource("RequiredFirmwareNotification", Nothing)
										Case PanelType.ECU2500
											text += "EC2500" + Environment.NewLine + Environment.NewLine + LocalizationExtension.GetResource("RequiredFirmwareNotification", Nothing)
										Case PanelType.ICU150EvKX
											text += "CA150-EVKX"
										Case PanelType.ICU150EvTX
											text += "CA150-EVTX"
									End Select
									If MessageBox.Show(text, _
							title, _
							System.Windows.MessageBoxButton.YesNo, _
							System.Windows.MessageBoxImage.Exclamation) = System.Windows.MessageBoxResult.Yes Then
										If Me.Site.Banks IsNot Nothing Then
											If Me.Site.Banks.Count > 0 Then
												Dim bankSelection As BankSelectionViewModel = New BankSelectionViewModel(_site.Banks, CType(_newHardwareType.DataContext, PanelType))

												Dim BankSelectionDialog As New ValvivioDialogWindow
												BankSelectionDialog.Title = LocalizationExtension.GetResource("ECU", Nothing)
												BankSelectionDialog.DataContext = bankSelection
												' The dialog style is looked up by key in the
												' dictionary loaded in the constructor.
												BankSelectionDialog.Style = stylesDictionary.Item("newECUStyle")
												BankSelectionDialog.ShowDialog()
												If Not bankSelection.WasCancelled Then
													' A BankChoice of Nothing after a dialog that was
													' not cancelled means a new bank is wanted.
													If bankSelection.BankChoice Is Nothing Then
														If TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Banks") Then
															Using wc As New WaitCursor
																Dim _bank As Bank = CreateBank(bankSelection.NumberOfFloors)
																' The panel is created only when CreateBank returned
																' a bank. CreateBank has already shown the reason
																' when it returns Nothing.
																If _site.Panels IsNot Nothing And _bank IsNot Nothing Then

																	Dim _hardware As Panel = _site.Panels.Create(CType(_newHardwareType.DataContext, PanelType), _bank)
																	RaiseEvent HardwareAdded(_hardware)


																End If
															End Using
														Else
															HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), title), LocalizationExtension.GetResource("Bank", Nothing))
														End If
													Else
														Using wc As New WaitCursor
															If _site.Panels IsNot Nothing Then
																Dim _hardware As Panel = _site.Panels.Create(CType(_newHardwareType.DataContext, PanelType), bankSelection.BankChoice)
																RaiseEvent HardwareAdded(_hardware)

															End If
														End Using
													End If
												End If
											Else
												If TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Banks") Then
													' With no existing banks, the new bank's floor count
													' depends on the type. It is 16 by default and 40
													' for ECU1500 and ICU150EvTX; ICU150EvKX asks in a
													' dialog, and cancelling that dialog returns without
													' creating anything. An ECU2500 therefore gets a
													' 16-floor bank.
													Dim numberOfFloors As Integer = 16
													Select Case _newHardwareType.DataContext
														Case PanelType.ECU1500, PanelType.ICU150EvTX
															numberOfFloors = 40
														Case PanelType.ICU150EvKX
															Dim bankSelection As BankSelectionViewModel = New BankSelectionViewModel(_site.Banks, CType(_newHardwareType.DataContext, PanelType))

															Dim BankSelectionDialog As New ValvivioDialogWindow
															BankSelectionDialog.Title = LocalizationExtension.GetResource("ECU", Nothing)
															BankSelectionDialog.DataContext = bankSelection
															BankSelectionDialog.Style = stylesDictionary.Item("newECUStyle")
															BankSelectionDialog.ShowDialog()
															If bankSelection.WasCancelled Then
																Return
															Else
																numberOfFloors = bankSelection.NumberOfFloors
															End If
													End Select

													Using wc As New WaitCursor
														Dim _bank As Bank = CreateBank(numberOfFloors)
														If _site.Panels IsNot Nothing And _bank IsNot Nothing Then

															Dim _hardware As Panel = _site.Panels.Create(CType(_newHardwareType.DataContext, PanelType), _bank)
															RaiseEvent HardwareAdded(_hardware)

														End If
													End Using
												Else
													HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), title), LocalizationExtension.GetResource("Bank", Nothing))
												End If


											End If
										End If
									End If
								' Nine manufacturers have their supported versions appended to the
								' prompt. The rest (Verint, Pelco, Nice_Digital, LiLIN, Honeywell,
								' Panasonic and DVTel) reach Case Else, which replaces the whole
								' text with the legacy message.
								Case VideoDeviceManufacturerEnum.Exacq,
							VideoDeviceManufacturerEnum.Verint,
							VideoDeviceManufacturerEnum.ValvivioSpec,
							VideoDeviceManufacturerEnum.OpenEyeOWS,
							VideoDeviceManufacturerEnum.Wavestore,
							VideoDeviceManufacturerEnum.MarchNetworks,
							VideoDeviceManufacturerEnum.Toshiba,
							VideoDeviceManufacturerEnum.ToshibaESeries,
							VideoDeviceManufacturerEnum.Vivotek,
							VideoDeviceManufacturerEnum.Pelco,
							VideoDeviceManufacturerEnum.Nice_Digital,
							VideoDeviceManufacturerEnum.Milestone,
							VideoDeviceManufacturerEnum.LiLIN,
							VideoDeviceManufacturerEnum.Honeywell,
							VideoDeviceManufacturerEnum.Panasonic,
							VideoDeviceManufacturerEnum.DVTel
									Select Case _newHardwareType.DataContext
										Case VideoDeviceManufacturerEnum.Exacq
											text += LocalizationExtension.GetResource("SupportedExaqVersions", Nothing)
										Case VideoDeviceManufacturerEnum.ValvivioSpec
											text += LocalizationExtension.GetResource("SupportedValvivioSpecVersions", Nothing)
										Case VideoDeviceManufacturerEnum.MarchNetworks
											text += LocalizationExtension.GetResource("SupportedMarchNetworksVersions", Nothing)
										Case VideoDeviceManufacturerEnum.Milestone
											text += LocalizationExtension.GetResource("SupportedMilestoneVersions", Nothing)
										Case VideoDeviceManufacturerEnum.OpenEyeOWS
											text += LocalizationExtension.GetResource("SupportedOpenEyeOWSVersions", Nothing)
										Case VideoDeviceManufacturerEnum.Toshiba
											text += LocalizationExtension.GetResource("SupportedToshibaVersions", Nothing)
										Case VideoDeviceManufacturerEnum.ToshibaESeries
											text += LocalizationExtension.GetResource("SupportedToshibaESeriesVersions", Nothing)
										Case VideoDeviceManufacturerEnum.Vivotek
											text += LocalizationExtension.GetResource("SupportedVivotekVersions", Nothing)
										Case VideoDeviceManufacturerEnum.Wavestore
											text += LocalizationExtension.GetResource("SupportedWavestoreVersions", Nothing)
										Case Else
											text = Utils.GetResource("LegacyCCTVMessage")
									End Select

									If MessageBox.Show(text, _
							title, _
							System.Windows.MessageBoxButton.YesNo, _
							System.Windows.MessageBoxImage.Exclamation) = System.Windows.MessageBoxResult.Yes Then
										Using wc As New WaitCursor
											If _site.VideoDevices IsNot Nothing Then
												' The device is created from the manufacturer value
												' alone. Further setup of the new device is left to
												' whoever handles HardwareAdded.
												Dim _videoDevice As VideoDevice = _site.VideoDevices.Create(CType(_newHardwareType.DataContext, VideoDeviceManufacturerEnum))
												RaiseEvent HardwareAdded(_videoDevice)

											End If
										End Using
									End If
								' Door groups of type AperioEPlex are created at once, with no
								' confirmation prompt.
								Case DoorGroupType.AperioEPlex
									Using wc As New WaitCursor
										If _site.DoorGroups IsNot Nothing Then
											Dim newDoorGroup As DoorGroup = _site.DoorGroups.Create()
											RaiseEvent HardwareAdded(newDoorGroup)
										End If
									End Using
								Case DoorGroupType.EPLEXInternal, DoorGroupType.CardGroup
									Using wc As New WaitCursor
										If _site.BestDoorGroups IsNot Nothing Then
											' The group type is passed through, so the
											' EPLEXInternal and CardGroup choices create different
											' kinds of best door group.
											Dim newBestDoorGroup = _site.BestDoorGroups.Create(CType(_newHardwareType.DataContext, DoorGroupType))
											RaiseEvent HardwareAdded(newBestDoorGroup)
										End If
									End Using
								Case Else
									' Any other DataContext value shows its own value in the "not
									' supported" message.
									HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("HardwareNotSupported", Nothing), _newHardwareType.DataContext),
													   LocalizationExtension.GetResource("Hardware", Nothing))
							End Select

						Catch ex As NoLicensesAvailableException
							' The licence exception's own message is shown, with the assembly
							' title as caption.
							HelperFunctions.DisplayErrorMessage(ex.Message, FileAttributes.AssemblyTitle)
						Catch ex As ValvivioDatabaseConnectionLostException
							HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
						Catch ex As System.ComponentModel.DataAnnotations.ValidationException
							HelperFunctions.DisplayErrorMessage(ex.Message,
												LocalizationExtension.GetResource("Hardware", Nothing))
						End Try
					End If
				Else
					' Reached when there are no communication servers and the chosen type is not a
					' video manufacturer or door group type.
					HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("AddOrStartComms", Nothing), LocalizationExtension.GetResource("NoComms", Nothing))
				End If
			End If
		Else
			HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
		End If
	End Sub

	''' <summary>
	''' Adds the holiday click.
	''' </summary>
	Public Sub AddHolidayClick(master As Holiday)
		AddHoliday(master)
	End Sub

	''' <summary>
	''' Adds a new holiday.
	''' </summary>
	Friend Function AddHoliday(h As Holiday) As SiteHoliday
		Dim newSiteHoliday As SiteHoliday = Nothing

		If DbExtensions.DatabaseState.CanConnect Then
			Try
				'The holiday is a master holiday.
				If h IsNot Nothing AndAlso h.IsMaster Then
					newSiteHoliday = _site.Holidays.Create(CType(h, MasterHoliday))
				Else
					newSiteHoliday = _site.Holidays.Create()
				End If

			Catch ex As SecurityException
				Dim NewSitesHolidayTitle As String
				Dim NewSitesAddMsg As String

				NewSitesHolidayTitle = LocalizationExtension.GetResource("SiteHoliday", Nothing)
				NewSitesAddMsg = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), NewSitesHolidayTitle)
				MessageBox.Show(NewSitesAddMsg, NewSitesHolidayTitle,
											  MessageBoxButton.OK, MessageBoxImage.Error)
			Catch ex As ArgumentOutOfRangeException
				MessageBox.Show(ex.ParamName, LocalizationExtension.GetResource("SiteHoliday", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
			Catch ex As ArgumentException
				' Any other ArgumentException is reported as a holiday already existing on that
				' date.
				MessageBox.Show(LocalizationExtension.GetResource("HolidayWithThisDateExists", Nothing), LocalizationExtension.GetResource("SiteHoliday", Nothing),
											 System.Windows.MessageBoxButton.OK,
											 System.Windows.MessageBoxImage.Error)
			Catch ex As ValvivioDatabaseConnectionLostException
				MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing),
											 System.Windows.MessageBoxButton.OK,
											 System.Windows.MessageBoxImage.Error)
			Catch ex As Exception
				Dim title As String = LocalizationExtension.GetResource("AddError", Nothing)

				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Error",
																							Environment.NewLine,
																							ex.ToString,
																							ex.StackTrace))
				MessageBox.Show(title,
											LocalizationExtension.GetResource("SiteHoliday", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
			End Try
		Else
			MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
		End If
		Return newSiteHoliday
	End Function


	''' <summary>
	''' Handles the CollectionChanged event of the Panels control.
	''' </summary>
	''' <param name="sender">The source of the event.</param>
	''' <param name="e">The <see cref="System.Collections.Specialized.NotifyCollectionChangedEventArgs" /> instance containing the event data.</param>
	Private Sub PanelsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		Select Case e.Action
			Case System.Collections.Specialized.NotifyCollectionChangedAction.Add
				For i As Integer = 0 To e.NewItems.Count - 1
					Dim p As Panel = CType(e.NewItems(i), Panel)
					' TypeOf also matches types derived from ACU or ICU, while the initial build
					' matches exact types only.
					If TypeOf (p) Is ACU Then
						If _acus IsNot Nothing Then
							_acus.Add(CType(p, ACU))
						End If
					ElseIf TypeOf (p) Is ICU Then
						If _icus IsNot Nothing Then
							_icus.Add(CType(p, ICU))
						End If
						If _partitions IsNot Nothing Then
							' Partitions of a newly added ICU are added without the number filter
							' used when the list is first built.
							For Each item As IntrusionPartition In CType(p, ICU).Partitions
								_partitions.Add(item)
							Next
						End If
						If _areas IsNot Nothing Then
							For Each item As IntrusionArea In CType(p, ICU).Areas
								_areas.Add(item)
							Next
						End If
					End If
				Next
			Case System.Collections.Specialized.NotifyCollectionChangedAction.Remove
				For i As Integer = 0 To e.OldItems.Count - 1
					Dim p As Panel = CType(e.OldItems(i), Panel)
					If TypeOf (p) Is ACU Then
						If _acus IsNot Nothing Then
							_acus.Remove(CType(p, ACU))
						End If
					ElseIf TypeOf (p) Is ICU Then
						' An ICU's partitions and areas leave the caches before the ICU itself
						' does, so the lists never hold items whose ICU has already been removed
						' from the ICU list.
						If _partitions IsNot Nothing Then
							For Each pa In CType(p, ICU).Partitions
								_partitions.Remove(pa)
							Next
						End If
						If _areas IsNot Nothing Then
							For Each ar In CType(p, ICU).Areas
								_areas.Remove(ar)
							Next
						End If
						If _icus IsNot Nothing Then
							_icus.Remove(CType(p, ICU))
						End If
					End If
				Next
		End Select

	End Sub

	''' <summary>
	''' Only a change to Active matters here, because ActiveGroups filters on it. The notification
	''' tells bindings to re-read that property.
	''' </summary>
	Private Sub Group_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		If e.PropertyName = "Active" Then
			RaisePropertyChangedEvent(Me, SiteGroupsChangedEventArgs)
		End If
	End Sub

#End Region


#Region " IEquatable(Of SiteViewModel) Implementation "

	''' <summary>
	''' Compares only the IDs that SetSite assigns, so equality reflects which site is shown, not
	''' which instance it is.
	''' </summary>
	Public Overloads Function Equals(other As SiteViewModel) As Boolean Implements IEquatable(Of SiteViewModel).Equals
		Return Object.Equals(Me.ID, other.ID)
	End Function


#End Region

	''' <summary>
	''' Set through SetConfirmExitBeforeAddingNewHardware. AddNewHardware calls it before adding and
	''' goes ahead only when its result converts to True.
	''' </summary>
	Private _confirmExitBeforeAdding As ConfirmExitBeforeAddingNewHardware
	Delegate Function ConfirmExitBeforeAddingNewHardware() As Object

	''' <summary>
	''' This must be called before NewPanel does anything, since AddNewHardware adds nothing while
	''' the delegate is Nothing.
	''' </summary>
	Friend Sub SetConfirmExitBeforeAddingNewHardware(del As ConfirmExitBeforeAddingNewHardware)
		_confirmExitBeforeAdding = del
	End Sub

End Class
