Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Holds per-site settings for one credential. Deletions are deferred: items are marked, then
''' removed on Save, and _addedItems and _deletedItems allow AcceptChanges and RejectChanges.
''' </summary>
Public Class CredentialSettingsBySiteList
	Inherits HelperClasses.MTObservableCollection(Of CredentialSettingsBySite)

#Region "Events"

	''' <summary>
	''' Raised when a setting's MarkedForDeletion is set back to False.
	''' </summary>
	Friend Delegate Sub CredentialSettingsBySiteUnMarkedForDeletionEventEventHandler(ByVal sender As CredentialSettingsBySite)
	Friend Event CredentialSettingsBySiteUnMarkedForDeletionEvent As CredentialSettingsBySiteUnMarkedForDeletionEventEventHandler

	Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
	Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)

#End Region	'Events

#Region "Fields"

    Private _credential As Credential

    Private _addedItems As New List(Of CredentialSettingsBySite)
	Private _deletedItems As New List(Of CredentialSettingsBySite)
#End Region	'Fields

#Region "Constructors"

	Protected Friend Sub New(ByVal credential As Credential)
		MyBase.New(DAL.JoinCredentialSettingsBySite.GetSiteSettings(credential))
		_credential = credential

		' Both handlers filter by credential and site IDs, because these DAL events fire for every
		' credential.
		AddHandler DAL.JoinCredentialSettingsBySite.CredentialSettingDeleted, AddressOf CredentialSettingRemoved
		AddHandler DAL.JoinCredentialSettingsBySite.CredentialSettingAdded, AddressOf CredentialSettingAdded

		' Loaded settings are hooked so their changes bubble up through ChildPropertyChanged and
		' ChildCollectionChanged.
		For Each credSetting As CredentialSettingsBySite In Me.Items
			AddHandler credSetting.PropertyChanged, AddressOf CredentialSettingsBySite_PropertyChanged
			AddHandler credSetting.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler

		Next
	End Sub
	Private Sub New()
		MyBase.New()

	End Sub

#End Region	'Constructors

#Region "Methods"

#Region "Factory Methods"
	''' <summary>
	''' We hide this overload of the add method because you can't add a CredentialSettingsBySite to just any SiteList. You need to add it to a SiteList 
	''' when creating it or before saving the Credential it will be disctinct from.
	''' </summary>
	Public Shadows Sub Add(ByVal item As CredentialSettingsBySite)
		' Always throws. Settings are added only through Create, which hooks events, tracks
		' additions and syncs the site before calling MyBase.Add.
		Throw New NotImplementedException("Please use the appropriate add to site method to add a credential site setting")
	End Sub


	''' <summary>
	''' Use this factory method to create a new CredentialSettingsBySite object and add it to a collection of CredentialSettingsBySites. 
	''' </summary>
	Protected Friend Function Create(ByVal site As Site) As CredentialSettingsBySite
		If site Is Nothing Then
			Throw New ArgumentNullException(String.Empty, "Please provide a site")
		End If
		If _credential.Type = Enums.CredentialType.SymelorIntegratedCredential17Byte AndAlso Not ApplicationSettings.AppSettings.SymelorIntegratedMode Then
			Throw New InvalidOperationException(Utils.GetDataValidationResource("NotInSymelorMode"))
		End If
		If site.SiteAtMaxCredentials Then
			Throw New InvalidOperationException(String.Format(Utils.GetResource("TooManyCredentialsPerSite"), site, If(site.ExtendedMemory, 90000, 45000)))
		End If

		'check if there is already a setting for this site, possibly one marked for deletion
		Dim returnSetting As CredentialSettingsBySite = Nothing
		' Each setting is compared to the Site itself, so this relies on the setting's Equals
		' accepting a Site.
		Dim foundSetting As CredentialSettingsBySite = Me.Items.FirstOrDefault(Function(foundSettings) foundSettings.Equals(site))
		If foundSetting Is Nothing Then
			returnSetting = New CredentialSettingsBySite(site, _credential)
			AddHandler returnSetting.PropertyChanged, AddressOf CredentialSettingsBySite_PropertyChanged
			AddHandler returnSetting.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
			' Tracked so RejectChanges can remove it and AcceptChanges can drop it if it was later
			' marked for deletion.
			_addedItems.Add(returnSetting)

			'call AddCredentialSetting manually to keep the site settings and credential settings in sync
			site.AddCredentialSetting(_credential.ID)
			MyBase.Add(returnSetting)
			Return returnSetting
		Else
			If foundSetting.MarkedForDeletion Then
				foundSetting.MarkedForDeletion = False
				returnSetting = foundSetting
			Else
				Throw New ArgumentException($"There are already site settings for the credential at {site.Name}")
			End If
			Return returnSetting
		End If
	End Function

	Protected Friend Function Create(sites As List(Of Site), ByVal settingsToClone As CredentialSettingsBySite, ByVal groupPasteBehaviour As Enums.CopyBehaviourOptions, ByVal tempOptsPasteBehaviour As Enums.CopyBehaviourOptions, ByVal bestOptsPasteBehaviour As Enums.CopyBehaviourOptions, ByVal bgworker As ComponentModel.BackgroundWorker) As List(Of CredentialSettingsBySite)
		If sites Is Nothing OrElse sites.Count = 0 Then
			' An empty list also throws ArgumentNullException.
			Throw New ArgumentNullException(String.Empty, Utils.GetDataValidationResource("NoSelectedSite"))
		End If

		'Below is some code that works out the percent done for the progess bar
		Dim totalItems As Double = sites.Count * 3
		Dim itemsCompleted As Double = 0
		Dim percentDone As Double = 0

        'Suggest that it's going to be 0 percent because sometimes it gets to the end before the worker can get started.
        If bgworker IsNot Nothing AndAlso bgworker.WorkerReportsProgress Then bgworker.ReportProgress(CInt(percentDone), New ProgressInfo("Copying Site Settings"))

        ' ToList iterates a copy because the loop removes entries from sites. The removal also
        ' changes the list the caller passed in.
        For Each site In sites.ToList
			Dim site1 = site
            itemsCompleted += 1
            percentDone = (1 - (totalItems - itemsCompleted) / totalItems) * 100

            If bgworker IsNot Nothing AndAlso bgworker.WorkerReportsProgress Then bgworker.ReportProgress(CInt(percentDone), New ProgressInfo($"Checking if can assign to {site.DisplayName}"))


            Dim foundSetting As CredentialSettingsBySite = Me.Items.FirstOrDefault(Function(x) x.Site IsNot Nothing AndAlso Object.Equals(x.Site.ID, site1.ID))
            ' Copying a credential's own setting onto the site it came from is skipped. The site
            ' is also dropped from sites so the enrolment and assignment passes ignore it.
            If foundSetting IsNot Nothing AndAlso settingsToClone.Credential.Equals(_credential) AndAlso settingsToClone.Site.Equals(foundSetting.Site) Then
                sites.Remove(site)
                Continue For
            End If

            If foundSetting Is Nothing OrElse Not foundSetting.MarkedForDeletion Then
                If site.SiteAtMaxCredentials Then
                    Throw New InvalidOperationException(String.Format(Utils.GetDataValidationResource("TooManyCredentialsPerSite"), site, If(site.ExtendedMemory, 90000, 45000)))
                End If
            End If

            'If we're in do-not-copy groups mode then check the number of existing groups at the site. If the site has enough space to add the settings with their groups then go for it.
            If groupPasteBehaviour = Enums.CopyBehaviourOptions.DoNothing Then

                ' This checks the settings at every remaining selected site, not only the current
                ' one, so the same check repeats on each outer iteration.
                Dim exsitingAssignedGroupsAtSite = Me.Items.Where(Function(setting) sites.Contains(setting.Site))
                For Each settingsExistingAtSite In exsitingAssignedGroupsAtSite

                    ' Groups are matched by name, ignoring case. For example, if the clone has 5
                    ' groups, 2 of them already at the site, and the site holds 10, then 10 + 3 is
                    ' compared with MaxGroups.
                    Dim totalGroups = (From groupToClone In settingsToClone.AssignedGroups
                                       Join csettingGroup In settingsExistingAtSite.AssignedGroups
                                       On groupToClone.Name.ToLower Equals csettingGroup.Name.ToLower).Count()

                    Dim newGroupCount As Integer = settingsToClone.AssignedGroups.Count - totalGroups

                    If settingsExistingAtSite.AssignedGroups.Count + newGroupCount > CredentialSettingsBySite.MaxGroups Then
                        Throw New ValidationException(String.Format(Utils.GetResource("ExceededMaxGroupsPerSite"), CredentialSettingsBySite.MaxGroups))
                    End If
                Next

                If _deletedItems.Count > 0 Then
                    ' _deletedItems only holds settings that Save deleted since the last
                    ' AcceptChanges or RejectChanges.
                    Dim deletedSettingsAtSites = _deletedItems.Where(Function(setting) sites.Contains(setting.Site))
                    For Each settingsDeletedAtSite In deletedSettingsAtSites

                        Dim totalGroups = (From groupToClone In settingsToClone.AssignedGroups
                                           Join csettingGroup In settingsDeletedAtSite.AssignedGroups
                                           On groupToClone.Name.ToLower Equals csettingGroup.Name.ToLower).Count()


                        ' Here the count of new group names is added to the deleted setting's group
                        ' count.
                        If settingsDeletedAtSite.AssignedGroups.Count + (settingsToClone.AssignedGroups.Count - totalGroups) > CredentialSettingsBySite.MaxGroups Then
                            Throw New ValidationException(String.Format(Utils.GetResource("ExceededMaxGroupsPerSite"), CredentialSettingsBySite.MaxGroups))
                        End If
                    Next
                End If
            End If

        Next

		'Assigning can be slow (ie. PersonSettingBySite.ApplyCopiedSettings). Wrapping all the assigning after here in IsRefreshing makes it better. 
		_credential.Person.IsRefreshing = True

        For Each site In sites.ToList
            itemsCompleted += 1
            percentDone = (1 - (totalItems - itemsCompleted) / totalItems) * 100

            If bgworker IsNot Nothing AndAlso bgworker.WorkerReportsProgress Then bgworker.ReportProgress(CInt(percentDone), New ProgressInfo($"Adding the person to {site.DisplayName}"))

            Try
                ' Enrolment runs for every remaining site before any settings are assigned.
                CType(_credential.Parent, Person).LoadedEnrolledSites.Add(site)
            Catch ex As ArgumentException
                ' We don't want these silently caught. They should explode and tell us if we're doing something wrong. We currently don't know when or where the exception will be thrown 
                ' but when we know the circumstances we can fix them. Deleting them suppresses the able exceptions which have important things for us to know and get fixed. so we are catching it
                ' until then
            End Try
        Next

		_credential.Person.IsRefreshing = False
		Dim createdSettings As New List(Of CredentialSettingsBySite)()

        For Each site In sites
            itemsCompleted += 1
            percentDone = (1 - (totalItems - itemsCompleted) / totalItems) * 100

            If bgworker IsNot Nothing AndAlso bgworker.WorkerReportsProgress Then bgworker.ReportProgress(CInt(percentDone), New ProgressInfo($"Assigning to {site.DisplayName}"))

            Dim setting As CredentialSettingsBySite = Nothing
            Dim site1 = site
            Dim foundSetting As CredentialSettingsBySite = Me.Items.FirstOrDefault(Function(foundSettings) foundSettings.Equals(site1))
            If foundSetting Is Nothing Then
                setting = New CredentialSettingsBySite(settingsToClone, _credential, site, groupPasteBehaviour, tempOptsPasteBehaviour, bestOptsPasteBehaviour)

                AddHandler setting.PropertyChanged, AddressOf CredentialSettingsBySite_PropertyChanged
                AddHandler setting.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                _addedItems.Add(setting)

                'call AddCredentialSetting manually to keep the site settings and credential settings in sync
                site.AddCredentialSetting(_credential.ID)
                MyBase.Add(setting)
                createdSettings.Add(setting)
            Else
                ' A setting that was marked for deletion is reused rather than duplicated. Its
                ' handlers are already attached.
                If foundSetting.MarkedForDeletion Then
                    foundSetting.MarkedForDeletion = False
                End If
                ' A revived or existing setting takes the copied values instead of a new one being
                ' built.
                foundSetting.ApplyCopiedSettings(settingsToClone, site, groupPasteBehaviour, tempOptsPasteBehaviour, bestOptsPasteBehaviour)
                foundSetting.MarkedForDeletion = False
                createdSettings.Add(foundSetting)
            End If
        Next

        Return createdSettings
	End Function

	Protected Friend Function Create(ByVal credential As Credential, ByVal settingsToClone As CredentialSettingsBySite) As CredentialSettingsBySite
		If settingsToClone Is Nothing Then
			Throw New ArgumentNullException(String.Empty, "Please provide a CredentialSettingsBySite")
		End If
		If credential Is Nothing Then
			Throw New ArgumentNullException(String.Empty, "Please provide the Credential being cloned")
		End If
		If settingsToClone Is Nothing OrElse settingsToClone.Site Is Nothing Then
			Throw New ArgumentException("Please provide a valid CredentialSettingsBySite to be cloned")
		End If

		Dim site = settingsToClone.Site
		If _credential.Type = Enums.CredentialType.SymelorIntegratedCredential17Byte AndAlso Not ApplicationSettings.AppSettings.SymelorIntegratedMode Then
			Throw New InvalidOperationException(Utils.GetDataValidationResource("NotInSymelorMode"))
		End If
		If site.SiteAtMaxCredentials Then
			Throw New InvalidOperationException(String.Format(Utils.GetResource("TooManyCredentialsPerSite"), site, If(site.ExtendedMemory, 90000, 45000)))
		End If

		Dim foundSetting As CredentialSettingsBySite = Me.Items.FirstOrDefault(Function(foundSettings) foundSettings.Equals(site))
		Dim returnSetting As CredentialSettingsBySite = Nothing
		If foundSetting Is Nothing Then
			' The clone is built for the credential argument, while the mode and capacity checks
			' above use _credential.
			returnSetting = settingsToClone.Clone(credential)
			AddHandler returnSetting.PropertyChanged, AddressOf CredentialSettingsBySite_PropertyChanged
			AddHandler returnSetting.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
			_addedItems.Add(returnSetting)
			MyBase.Add(returnSetting)
			Return returnSetting
		Else
			If foundSetting.MarkedForDeletion Then
				foundSetting.MarkedForDeletion = False
				returnSetting = foundSetting
			Else
				Throw New ArgumentException($"There are already site settings for the credential at {site.Name}")
			End If
			' When a marked setting is revived, this overload returns it, like the
			' single-site overload.
			Return returnSetting
		End If
	End Function

#End Region 'Factory Methods

	''' <summary>
	''' This only marks the setting; Save does the actual delete. The Boolean result is returned
	''' boxed as Object.
	''' </summary>
	Public Overloads Function Remove(ByVal site As Site) As Object
		' DirectCast throws InvalidCastException unless the underlying Items list is a List(Of
		' CredentialSettingsBySite).
		Dim index As Integer = DirectCast(Me.Items, List(Of CredentialSettingsBySite)).FindIndex(Function(x) x.Equals(site))

		If index >= 0 Then
			Me(index).MarkedForDeletion = True
			Return True
		Else
			Return False
		End If
	End Function
	Public Sub Save(ByVal transaction As DbTransaction)
		' ToArray is needed because MyBase.Remove changes Items during the loop.
		For Each csSetting As CredentialSettingsBySite In Me.Items.ToArray
			If csSetting.MarkedForDeletion Then
				' Settings excluded by the enrolled-sites filter are neither saved nor removed,
				' whether marked or not.
				If ValvivioPrincipal.EnrolledSitesFilter(csSetting) Then
					' New settings were never written, so they are only dropped from the
					' collection. Persisted ones are deleted in the transaction and kept in
					' _deletedItems so RejectChanges can restore them.
					If Not csSetting.IsNew Then
						csSetting.Delete()
						csSetting.Save(transaction)
						_deletedItems.Add(csSetting)
						If _addedItems.Contains(csSetting) Then
							_addedItems.Remove(csSetting)
						End If
					End If
					MyBase.Remove(csSetting)
				End If
			Else
				If ValvivioPrincipal.EnrolledSitesFilter(csSetting) Then
					Dim site As Site = csSetting.Site
					If site IsNot Nothing Then
						' The person must be enrolled at the site before the setting for that site
						' is saved.
						If csSetting.Credential.Person.EnrolledSites.FirstOrDefault(Function(x) x.Site IsNot Nothing AndAlso x.Site = site) Is Nothing Then
							csSetting.Credential.Person.EnrollInSite(site)
						End If
						csSetting.Save(transaction)
					End If
				End If
			End If
		Next
	End Sub

	Friend Sub AcceptChanges()
		' Settings added and then marked for deletion are dropped from the collection here.
		For Each item As CredentialSettingsBySite In _addedItems
			If item.MarkedForDeletion Then
				MyBase.Remove(item)
			End If
		Next

		For Each item As CredentialSettingsBySite In _deletedItems
			item.AcceptChanges()
		Next

		For Each item As CredentialSettingsBySite In Me.Items
			item.AcceptChanges()
		Next
		_addedItems.Clear()
		_deletedItems.Clear()
	End Sub
	Friend Sub RejectChanges()
		' Unsaved additions are removed and saved deletions are put back through MyBase.Add,
		' because the shadowed Add always throws.
		For Each item As CredentialSettingsBySite In _addedItems
			item.RejectChanges()
			MyBase.Remove(item)
		Next
		For Each item As CredentialSettingsBySite In _deletedItems
			item.RejectChanges()
			MyBase.Add(item)
		Next
		For Each item As CredentialSettingsBySite In Me.Items.ToArray
			If item.MarkedForDeletion Then
				item.MarkedForDeletion = False
			End If
			item.RejectChanges()
		Next
		_addedItems.Clear()
		_deletedItems.Clear()
	End Sub
	Friend Sub Refresh(ByVal KeepChanges As Boolean)
		' Site IDs of locally modified settings are collected first so Populate can keep those
		' edits when KeepChanges is True.
		Dim modifiedItems As New List(Of Guid)
		If KeepChanges Then
			For Each item As CredentialSettingsBySite In Me.Items
				If item.WasModified AndAlso item.Site IsNot Nothing Then
					modifiedItems.Add(item.Site.ID)
				End If
			Next
		End If
		' The max row version is read before Populate runs. Each item then compares against this
		' value.
		Dim maxRowVer As Long = DAL.JoinCredentialSettingsBySite.GetMaxRowVersion(_credential.ID)
		DAL.JoinCredentialSettingsBySite.Populate(_credential.ID, KeepChanges, modifiedItems)

		For Each item As CredentialSettingsBySite In Me.Items
			item.Refresh(KeepChanges)
			item.CheckForChanges(maxRowVer)
		Next

		'This will remove any setting that are flagged for deletion and are not in the database (e.g. were added 
		'to a temporary template and then deleted from it before it was saved)
		If Not KeepChanges Then
			RejectChanges()
		End If

	End Sub

	''' <summary>
	''' Called when the Credential object calls its ValidateRules method. Errors are added to the validationErrors collection.
	''' </summary>
	Friend Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

		For Each toValidate As CredentialSettingsBySite In Me.Items
			If ValvivioPrincipal.EnrolledSitesFilter(toValidate) Then
				toValidate.Validate(validationErrors)
			End If
		Next
		' This also returns False when validationErrors already held errors before the call.
		Return validationErrors.Count = 0
	End Function

    ''' <summary>
    ''' Given a DataTable (excpected to be for a credential) of credential records from the
    ''' database, create a CredentialSettingsBySite object for each of the records in the Credential table, and
    ''' for each of those CredentialSettingsBySite objects create there related Sites and CredentialSettingsBySiteGroup.
    ''' Returns a DataSet of site setting data with site and groups nested inside. The idea is that a parent form has
    ''' a Person DataTable with a nested CredentialGroups Table.
    ''' </summary>
    Public Shared Function GetCredentialSiteSettings(credentialRecords As DataTable) As DataSet
		Dim returnVal As New System.Data.DataSet
		Dim table1 As DataTable = DAL.JoinCredentialSettingsBySite.GetCredentialSiteSettings(credentialRecords)
		Dim table2 As DataTable = DAL.JoinCredentialSiteGroups.GetCredentialSiteGroups(credentialRecords)
		' If either query returns Nothing, an empty DataSet is returned. Otherwise table 0 holds
		' site settings and table 1 holds groups.
		If table1 IsNot Nothing AndAlso table2 IsNot Nothing Then
			returnVal.Tables.Add(table1)
			returnVal.Tables.Add(table2)
			Return returnVal
		End If
		Return returnVal
	End Function

#End Region	'Methods

#Region "Event Handlers"

	Private Sub CredentialSettingsBySite_PropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
		' LastRefreshed changes are not forwarded to listeners.
		If (e.PropertyName <> "LastRefreshed") Then
			' Unmarking raises its own event before the general ChildPropertyChanged.
			If e.PropertyName = "MarkedForDeletion" AndAlso CType(sender, CredentialSettingsBySite).MarkedForDeletion = False Then
				RaiseEvent CredentialSettingsBySiteUnMarkedForDeletionEvent(CType(sender, CredentialSettingsBySite))
			End If
			RaiseEvent ChildPropertyChanged(sender, e)
		End If
	End Sub

	Private Sub ChildCollectionChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
		RaiseEvent ChildCollectionChanged(sender, e)
	End Sub
	Private Sub CredentialSettingAdded(ByVal row As DataRow, ByVal e As System.EventArgs)
		Dim person_was_refreshing As Boolean = False
		Dim cred_was_refreshing As Boolean = False
		' The DAL event is shared by all lists, so rows for other credentials are ignored.
		If Object.Equals(row("Credential_ID"), _credential.ID) Then
			If _credential IsNot Nothing Then
				' The earlier IsRefreshing state is recorded so that only flags set by this
				' handler are cleared at the end, leaving an outer refresh in progress.
				If _credential.IsRefreshing Then
					cred_was_refreshing = True
				Else
					_credential.IsRefreshing = True
				End If
			End If


			If _credential.Person IsNot Nothing Then
				If _credential.Person.IsRefreshing Then
					person_was_refreshing = True
				Else
					_credential.Person.IsRefreshing = True
				End If
			End If
			Dim credID As Guid = CType(row("Credential_ID"), Guid)
			Dim SiteID As Guid = CType(row("Site_ID"), Guid)
			Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) x.Site IsNot Nothing AndAlso Object.Equals(x.Credential.ID, credID) AndAlso Object.Equals(x.Site.ID, SiteID))

			' A row with no local match becomes a new setting. A matching row confirms a setting
			' created locally, so the site accepts it.
			If index < 0 Then
				Dim cSetting As CredentialSettingsBySite = New CredentialSettingsBySite(row, _credential)
				AddHandler cSetting.PropertyChanged, AddressOf CredentialSettingsBySite_PropertyChanged
				AddHandler cSetting.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
				MyBase.Add(cSetting)
			Else
				If Me.Items(index).Site IsNot Nothing Then
					Me.Items(index).Site.AcceptCredentialSetting(_credential.ID)
				End If
			End If
			If _credential IsNot Nothing Then

				If Not cred_was_refreshing Then
					_credential.IsRefreshing = False
				End If
                If _credential.Person IsNot Nothing Then

                    If Not person_was_refreshing Then
                        _credential.Person.IsRefreshing = False
                    End If
                End If

            End If

        End If
	End Sub
	Private Sub CredentialSettingRemoved(ByVal CredID As Guid, ByVal SiteID As Guid, ByVal e As System.EventArgs)
		Dim person_was_refreshing As Boolean = False
		Dim cred_was_refreshing As Boolean = False
		Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) x.Site IsNot Nothing AndAlso Object.Equals(x.Credential.ID, CredID) AndAlso Object.Equals(x.Site.ID, SiteID))
		If index >= 0 And index < Me.Items.Count Then
			If _credential IsNot Nothing Then
				If _credential.IsRefreshing Then
					cred_was_refreshing = True
				Else
					_credential.IsRefreshing = True
				End If

				If _credential.Person IsNot Nothing Then
					If _credential.Person.IsRefreshing Then
						person_was_refreshing = True
					Else
						_credential.Person.IsRefreshing = True
					End If
				End If
			End If

			Dim csetting As CredentialSettingsBySite = Items(index)
			' Dropping the setting from the tracking lists stops AcceptChanges and RejectChanges
			' from acting on a row the database already removed.
			If _deletedItems.Contains(csetting) Then
				_deletedItems.Remove(csetting)
			ElseIf _addedItems.Contains(csetting) Then
				_addedItems.Remove(csetting)
			End If
			If csetting.Site IsNot Nothing Then
				csetting.Site.AcceptCredentialSetting(_credential.ID)
			End If

			MyBase.RemoveAt(index)
			If _credential IsNot Nothing Then

				If Not cred_was_refreshing Then
					_credential.IsRefreshing = False
				End If
                If _credential.Person IsNot Nothing Then

                    If Not person_was_refreshing Then
                        _credential.Person.IsRefreshing = False
                    End If
                End If

            End If

		End If
	End Sub
#End Region	'Event Handlers

End Class
