Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Threading

''' <summary>
''' A site: one installation with its panels, groups, schedules, holidays and event settings. The
''' lists of a site are loaded on their first read.
''' </summary>
<DataContract()> Public Class Site
    Inherits UniqueBase

#Region " Events "
    ''' <summary>Raised inside the transaction that first saves a new site.</summary>
    Public Event NewSiteSaving(ByVal sender As Site, ByVal transaction As DbTransaction)
    ''' <summary>Raised when the first save of a new site is accepted.</summary>
    Public Event NewSiteWasAccepted(ByVal sender As Site)
    ''' <summary>Raised when a new site is rejected before it was saved.</summary>
    Public Event NewSiteWasRejected(ByVal sender As Site)
#End Region

#Region " Fields "
    Private _panels As PanelList
    Private _groups As GroupList
    Private _holidays As SiteHolidayList
    Private _doorGroups As DoorGroupList
    Private _bestDoorGroups As BestDoorGroupList
    Private _banks As BankList
    Private _priorities As PriorityList
    Private _optionalFields As OptionalFieldList
    Private _maps As MapList
    Private _timeZones As TimeZoneSettingsBySiteList
    Private _transactionSettings As TransactionSettingsList
    Private _sounds As SoundList
    Private _videoDevices As VideoDeviceList
    Private _doorGroupAccessLevels As DoorGroupAccessLevelList
    Private _ePlexGroupAccessLevels As EPlexGroupAccessLevelList
    Private _bestGroupAccessLevels As BestGroupAccessLevelList
    Private _assignedUsers As ValvivioPrincipalList
    Private _elevatorGroupAccessLevels As ElevatorGroupAccessLevelList
    Private _jalvaroAccessTemplates As HelperClasses.MTObservableCollection(Of JalvaroAccessTemplate)
    Private _jalvaroSettings As JalvaroSettingsBySite
    Private _photos As ValvivioImageList

    ''' <summary>Credentials given or taken settings for this site since the last accept.</summary>
    Private ReadOnly _addedCredentialIDs As New List(Of Guid)
    Private ReadOnly _removedCredentialIDs As New List(Of Guid)

    Private _elevatorPanelRefreshDepth As Integer
    Private _wasModified As Boolean
    Private _savedSystemTransaction As SystemTransaction
    Private _deletedSystemTransaction As SystemTransaction

    Private NameValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private DescriptionValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Description"}
#End Region

#Region " Constructors "
    ''' <summary>
    ''' A new site, named after the number of sites the user has.
    ''' </summary>
    Public Sub New()
        MyBase.New(DAL.Site.Create)
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("Site"), If(principal Is Nothing OrElse principal.Sites Is Nothing, 1, principal.Sites.Count + 1))
        _row("PollingSuspended") = False
        _row("AutoUpdate") = True
        _row("DefaultTimeZone_ID") = TimeZone.AllDay.ID
        _row("ADAgent") = False
        _row("ExtendedMemory") = False
        _row("ResetAntiPassbackTime") = 0
        _row("EPlexMasterPIN") = 0
        _row("SiteCode") = String.Empty
        _row("CardNumber") = String.Empty
        _row("EPlexHexNumber") = String.Empty
        _row("SiteNotes") = String.Empty
        _row("DefaultCredentialType") = CInt(Enums.CredentialType.Valvivio)
        _row("Deleted") = False
        _wasModified = True
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
    End Sub
#End Region

#Region " Properties "
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(100, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Name")>
    Public Property Name As String
        Get
            Return GetValue(Of String)("Name")
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            SetValue("Name", value)
        End Set
    End Property

    <StringLength(255, ErrorMessageResourceName:="LengthDescription", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Description As String
        Get
            Return GetValue(Of String)("Description")
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, DescriptionValidationContext)
            SetValue("Description", value)
        End Set
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return Name
        End Get
    End Property

    Public Property SiteNotes As String
        Get
            Return GetValue(Of String)("SiteNotes")
        End Get
        Set(value As String)
            SetValue("SiteNotes", value)
        End Set
    End Property

    Public Property CustomID As String
        Get
            Return GetValue(Of String)("CustomID")
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) AndAlso value <> CustomID AndAlso DAL.Site.CustomSiteIDExists(value) Then
                Throw New ValidationException(Utils.GetResource("CustomUniqueIdentifierAlreadyUsed"))
            End If
            SetValue("CustomID", If(String.IsNullOrEmpty(value), CObj(DBNull.Value), value))
        End Set
    End Property

    ''' <summary>The custom site identifier (CustomID) under the name the client sorts and filters by.</summary>
    Public ReadOnly Property CustomUniqueIdentifier As String
        Get
            Return CustomID
        End Get
    End Property

    ''' <summary>How many of the site's credentials the old panel firmware can't serve (DAL.JoinCredentialSettingsBySite).</summary>
    Public Function CredentialsAffectedByOldFirmware() As Integer
        Return DAL.JoinCredentialSettingsBySite.CredentialsAffectedByOldFirmware(Me)
    End Function

    Public Property PollingSuspended As Boolean
        Get
            Return GetValue(Of Boolean)("PollingSuspended")
        End Get
        Set(value As Boolean)
            SetValue("PollingSuspended", value)
        End Set
    End Property

    Public Property AutoUpdate As Boolean
        Get
            Return GetValue(Of Boolean)("AutoUpdate")
        End Get
        Set(value As Boolean)
            SetValue("AutoUpdate", value)
        End Set
    End Property

    Public Property ExtendedMemory As Boolean
        Get
            Return GetValue(Of Boolean)("ExtendedMemory")
        End Get
        Set(value As Boolean)
            SetValue("ExtendedMemory", value)
        End Set
    End Property

    Public Property ResetAntiPassbackTime As Integer
        Get
            Return GetValue(Of Integer)("ResetAntiPassbackTime")
        End Get
        Set(value As Integer)
            SetValue("ResetAntiPassbackTime", value)
        End Set
    End Property

    Public Property EPlexMasterPIN As Integer
        Get
            Return GetValue(Of Integer)("EPlexMasterPIN")
        End Get
        Set(value As Integer)
            SetValue("EPlexMasterPIN", value)
        End Set
    End Property

    Public ReadOnly Property SiteCode As String
        Get
            Return GetValue(Of String)("SiteCode")
        End Get
    End Property

    Public Property CardNumber As String
        Get
            Return GetValue(Of String)("CardNumber")
        End Get
        Set(value As String)
            SetValue("CardNumber", value)
        End Set
    End Property

    Public Property EPlexHexNumber As String
        Get
            Return GetValue(Of String)("EPlexHexNumber")
        End Get
        Set(value As String)
            SetValue("EPlexHexNumber", value)
        End Set
    End Property

    ''' <summary>
    ''' Makes number (as entered: "batch-card" or "card") of the given type the site's E-Plex master
    ''' credential: CardNumber and its EPlexHexNumber. Returns the problems found; the site changes
    ''' only when there is none.
    ''' </summary>
    Public Function SetEPlexMasterCredentialNumber(number As String, type As Enums.CredentialType) As List(Of Exception)
        Dim problems As New List(Of Exception)
        Dim ePlexHex As String = Credential.FormatCredentialToEplexHex(number, type)
        If String.IsNullOrWhiteSpace(ePlexHex) Then
            problems.Add(New ArgumentException(Utils.GetDataValidationResource("MasterCredentialRequired")))
            Return problems
        End If
        CardNumber = number
        EPlexHexNumber = ePlexHex
        Return problems
    End Function

    ''' <summary>Clears the site's E-Plex master credential (CardNumber and EPlexHexNumber).</summary>
    Public Sub RemoveEPlexMasterCredentialNumber()
        CardNumber = String.Empty
        EPlexHexNumber = String.Empty
    End Sub

    Public Property DefaultCredentialType As Enums.CredentialType
        Get
            Return CType(GetValue(Of Integer)("DefaultCredentialType"), Enums.CredentialType)
        End Get
        Set(value As Enums.CredentialType)
            SetValue("DefaultCredentialType", CInt(value))
        End Set
    End Property

    Public ReadOnly Property DefaultTimeZoneID As Guid
        Get
            Return GetValue(Of Guid)("DefaultTimeZone_ID")
        End Get
    End Property

    ''' <summary>
    ''' The schedule given to new group access levels of this site.
    ''' </summary>
    Public Property DefaultTimeZone As TimeZone
        Get
            Return ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) Object.Equals(tz.ID, _row("DefaultTimeZone_ID")))
        End Get
        Set(value As TimeZone)
            SetValue("DefaultTimeZone_ID", value.ID, "DefaultTimeZone")
        End Set
    End Property

    ''' <summary>
    ''' Set when the site was removed from the user by someone else.
    ''' </summary>
    Public Property WasDeleted As Boolean

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' True when the site holds as many credentials as its panels' memory allows.
    ''' </summary>
    Public ReadOnly Property SiteAtMaxCredentials As Boolean
        Get
            Dim count = DAL.Site.GetActiveCredentialCount(ID) + _addedCredentialIDs.Count - _removedCredentialIDs.Count
            Return count >= If(ExtendedMemory, 90000, 45000)
        End Get
    End Property

    Public ReadOnly Property AddedCredentialIDs As List(Of Guid)
        Get
            Return _addedCredentialIDs
        End Get
    End Property

    Public ReadOnly Property RemovedCredentialIDs As List(Of Guid)
        Get
            Return _removedCredentialIDs
        End Get
    End Property
#End Region

#Region " Lists "
    Private _alarmWatch As AlarmWatch
    ''' <summary>
    ''' The site's alarm watch (AlarmWatchSetup, AlarmWatchReadersViewModel): the stored one, else a
    ''' new one that is written on its first Save.
    ''' </summary>
    Public ReadOnly Property AlarmWatch As AlarmWatch
        Get
            If _alarmWatch Is Nothing Then _alarmWatch = If(DAL.AlarmWatch.GetAlarmWatch(Me), New AlarmWatch(Me))
            Return _alarmWatch
        End Get
    End Property

    Private _totalPeopleByHourReport As TotalPeopleByHourReport
    ''' <summary>
    ''' The site's total people by hour report (TotalPeopleByHourReportPage): the stored one, else a
    ''' new one that is written on its first Save.
    ''' </summary>
    Public ReadOnly Property TotalPeopleByHourReport As TotalPeopleByHourReport
        Get
            If _totalPeopleByHourReport Is Nothing Then _totalPeopleByHourReport = If(DAL.TotalPeopleByHourReport.GetTotalPeopleByHourReport(Me), New TotalPeopleByHourReport(Me))
            Return _totalPeopleByHourReport
        End Get
    End Property

    ''' <summary>Credentials of the site that are active (as stored), for the panel card count widget.</summary>
    Public ReadOnly Property NumberOfActiveCredentials As Integer
        Get
            Return DAL.Site.GetActiveCredentialCount(ID)
        End Get
    End Property

    ''' <summary>Credentials of the site that are inactive (as stored).</summary>
    Public ReadOnly Property NumberOfInactiveCredentials As Integer
        Get
            Return DAL.Site.GetInactiveCredentialCount(ID)
        End Get
    End Property

    ''' <summary>
    ''' Queues an anti-passback reset for the panels of the site where the given anti-passback
    ''' alarms were raised, or for every panel of the site when none are given.
    ''' </summary>
    Public Sub ResetAntipassback(Optional ByVal alarms As List(Of Transaction) = Nothing)
        For Each p As Panel In Panels
            If alarms Is Nothing OrElse alarms.Count = 0 OrElse alarms.Any(Function(t) Object.Equals(t.Panel_ID, p.ID)) Then Comms.CreateResetAntiPassbackTimePackage(p)
        Next
    End Sub

    Public ReadOnly Property Panels As PanelList
        Get
            If _panels Is Nothing Then _panels = New PanelList(Me)
            Return _panels
        End Get
    End Property

    Public ReadOnly Property Groups As GroupList
        Get
            If _groups Is Nothing Then _groups = New GroupList(Me)
            Return _groups
        End Get
    End Property

    ''' <summary>The users assigned to the site; adds and removes are saved with the site.</summary>
    Public ReadOnly Property AssignedUsers As ValvivioPrincipalList
        Get
            If _assignedUsers Is Nothing Then
                _assignedUsers = New ValvivioPrincipalList(New List(Of ValvivioPrincipal), Me)
                If Not IsNew Then _assignedUsers.Refresh(False)
            End If
            Return _assignedUsers
        End Get
    End Property

    Public ReadOnly Property Holidays As SiteHolidayList
        Get
            If _holidays Is Nothing Then _holidays = New SiteHolidayList(Me)
            Return _holidays
        End Get
    End Property

    Public ReadOnly Property DoorGroups As DoorGroupList
        Get
            If _doorGroups Is Nothing Then _doorGroups = New DoorGroupList(Me)
            Return _doorGroups
        End Get
    End Property

    Public ReadOnly Property BestDoorGroups As BestDoorGroupList
        Get
            If _bestDoorGroups Is Nothing Then _bestDoorGroups = New BestDoorGroupList(Me)
            Return _bestDoorGroups
        End Get
    End Property

    Public ReadOnly Property Banks As BankList
        Get
            If _banks Is Nothing Then _banks = New BankList(Me)
            Return _banks
        End Get
    End Property

    Public ReadOnly Property Priorities As PriorityList
        Get
            If _priorities Is Nothing Then _priorities = New PriorityList(Me)
            Return _priorities
        End Get
    End Property

    Public ReadOnly Property OptionalFields As OptionalFieldList
        Get
            If _optionalFields Is Nothing Then _optionalFields = New OptionalFieldList(Me)
            Return _optionalFields
        End Get
    End Property

    Public ReadOnly Property Maps As MapList
        Get
            If _maps Is Nothing Then _maps = New MapList(Me)
            Return _maps
        End Get
    End Property

    Public ReadOnly Property TimeZones As TimeZoneSettingsBySiteList
        Get
            If _timeZones Is Nothing Then _timeZones = New TimeZoneSettingsBySiteList(Me)
            Return _timeZones
        End Get
    End Property

    Public ReadOnly Property TransactionSettings As TransactionSettingsList
        Get
            If _transactionSettings Is Nothing Then _transactionSettings = New TransactionSettingsList(Me)
            Return _transactionSettings
        End Get
    End Property

    Public ReadOnly Property Sounds As SoundList
        Get
            If _sounds Is Nothing Then _sounds = New SoundList(Me)
            Return _sounds
        End Get
    End Property

    Public ReadOnly Property VideoDevices As VideoDeviceList
        Get
            If _videoDevices Is Nothing Then _videoDevices = New VideoDeviceList(Me)
            Return _videoDevices
        End Get
    End Property

    Public ReadOnly Property DoorGroupAccessLevels As DoorGroupAccessLevelList
        Get
            If _doorGroupAccessLevels Is Nothing Then _doorGroupAccessLevels = New DoorGroupAccessLevelList(Me)
            Return _doorGroupAccessLevels
        End Get
    End Property

    Public ReadOnly Property EPlexGroupAccessLevels As EPlexGroupAccessLevelList
        Get
            If _ePlexGroupAccessLevels Is Nothing Then _ePlexGroupAccessLevels = New EPlexGroupAccessLevelList(Me)
            Return _ePlexGroupAccessLevels
        End Get
    End Property

    Public ReadOnly Property BestGroupAccessLevels As BestGroupAccessLevelList
        Get
            If _bestGroupAccessLevels Is Nothing Then _bestGroupAccessLevels = New BestGroupAccessLevelList(Me)
            Return _bestGroupAccessLevels
        End Get
    End Property

    Public ReadOnly Property ElevatorGroupAccessLevels As ElevatorGroupAccessLevelList
        Get
            If _elevatorGroupAccessLevels Is Nothing Then _elevatorGroupAccessLevels = New ElevatorGroupAccessLevelList(Me)
            Return _elevatorGroupAccessLevels
        End Get
    End Property

    Public ReadOnly Property JalvaroAccessTemplates As HelperClasses.MTObservableCollection(Of JalvaroAccessTemplate)
        Get
            If _jalvaroAccessTemplates Is Nothing Then _jalvaroAccessTemplates = New HelperClasses.MTObservableCollection(Of JalvaroAccessTemplate)(DAL.JalvaroAccessTemplate.GetJalvaroAccessTemplates(Me))
            Return _jalvaroAccessTemplates
        End Get
    End Property

    ''' <summary>
    ''' The elevator destination dispatch settings of the site; Nothing when it has none.
    ''' </summary>
    Public ReadOnly Property JalvaroSettings As JalvaroSettingsBySite
        Get
            If _jalvaroSettings Is Nothing Then _jalvaroSettings = DAL.JalvaroSettingsBySite.GetJalvaroSettingsBySite(Me)
            Return _jalvaroSettings
        End Get
    End Property

    ''' <summary>
    ''' The site's picture: the first image of its image list, Nothing when it has none. Setting it
    ''' replaces that image (the list checks Edit-SiteInformation); it is written with the site.
    ''' </summary>
    Public Property Photo As ValvivioImage
        Get
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            If _photos.Count <> 0 Then Return _photos(0)
            Return Nothing
        End Get
        Set(value As ValvivioImage)
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            If _photos.Count > 0 Then _photos.Remove(_photos(0))
            If value IsNot Nothing Then _photos.Add(value)
            _propertyHistory.Add("Photo", DBNull.Value, Me, False, String.Empty, False, Nothing)
            _wasModified = True
            OnPropertyChanged(New PropertyChangedEventArgs("Photo"))
        End Set
    End Property

    Public ReadOnly Property DoorGroupAccessLevelsAreLoaded As Boolean
        Get
            Return _doorGroupAccessLevels IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ElevatorGroupAccessLevelsAreLoaded As Boolean
        Get
            Return _elevatorGroupAccessLevels IsNot Nothing
        End Get
    End Property
#End Region

#Region " Row access "
    Private Function GetValue(Of T)(column As String) As T
        Dim version = If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        Dim value = _row(column, version)
        If IsDBNull(value) Then Return Nothing
        Return CType(value, T)
    End Function

    Private Sub SetValue(column As String, value As Object, Optional propertyName As String = Nothing)
        propertyName = If(propertyName, column)
        _propertyHistory.Add(propertyName, _row(column), Me)
        _row(column) = value
        OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
        If Not IsRefreshing Then _wasModified = True
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function
#End Region

#Region " Credentials "
    Friend Sub AddCredentialSetting(credentialID As Guid)
        If Not _removedCredentialIDs.Remove(credentialID) Then _addedCredentialIDs.Add(credentialID)
    End Sub

    Friend Sub RemoveCredentialSetting(credentialID As Guid)
        If Not _addedCredentialIDs.Remove(credentialID) Then _removedCredentialIDs.Add(credentialID)
    End Sub

    Friend Sub AcceptCredentialSetting(credentialID As Guid)
        _addedCredentialIDs.Remove(credentialID)
        _removedCredentialIDs.Remove(credentialID)
    End Sub

    Friend Sub RejectCredentialSetting(credentialID As Guid)
        AcceptCredentialSetting(credentialID)
    End Sub
#End Region

#Region " Group access levels "
    Friend Sub LoadDoorGroupAccessLevels()
        If _doorGroupAccessLevels Is Nothing Then _doorGroupAccessLevels = New DoorGroupAccessLevelList(Me)
    End Sub

    Friend Sub LoadElevatorGroupAccessLevels()
        If _elevatorGroupAccessLevels Is Nothing Then _elevatorGroupAccessLevels = New ElevatorGroupAccessLevelList(Me)
    End Sub

    Public Sub RefreshDoorGroupAccessLevels(Optional panel As ACU = Nothing, Optional keepChanges As Boolean = False)
        If _doorGroupAccessLevels Is Nothing Then Return
        If panel Is Nothing Then
            _doorGroupAccessLevels.Refresh(keepChanges)
        Else
            _doorGroupAccessLevels.Refresh(panel, keepChanges)
        End If
    End Sub

    Friend Sub SaveNewDoorGroupAccessLevels(panel As ACU, transaction As DbTransaction)
        If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.Save(panel, transaction)
    End Sub

    Friend Function DeleteDoorGroupAccessLevels(panel As ACU) As List(Of DataRow)
        Return DoorGroupAccessLevels.Delete(panel)
    End Function

    Friend Sub AcceptChangesDoorGroupAccessLevels(rows As List(Of DataRow))
        If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.AcceptChanges(rows)
    End Sub

    Friend Sub RejectChangesDoorGroupAccessLevels(panel As ACU)
        If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.RejectChanges(panel)
    End Sub

    Public Sub RefreshEPlexGroupAccessLevels(doorGroup As DoorGroup, Optional keepChanges As Boolean = False)
        If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.Refresh(doorGroup, keepChanges)
    End Sub

    Friend Function DeleteEPlexGroupAccessLevels(door As EPlexDoor) As List(Of DataRow)
        Return EPlexGroupAccessLevels.Delete(door)
    End Function

    Friend Sub AcceptChangesEPlexGroupAccessLevels(doorGroup As DoorGroup)
        If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.AcceptChanges(doorGroup)
    End Sub

    Friend Sub AcceptChangesEPlexGroupAccessLevels(rows As List(Of DataRow))
        If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.AcceptChanges(rows)
    End Sub

    Friend Sub RejectChangesEPlexGroupAccessLevels(door As EPlexDoor)
        If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.RejectChanges(door)
    End Sub

    Public Sub RefreshBestGroupAccessLevels(doorGroup As BestDoorGroup, Optional keepChanges As Boolean = False)
        If _bestGroupAccessLevels IsNot Nothing Then _bestGroupAccessLevels.Refresh(doorGroup, keepChanges)
    End Sub

    Public Sub RefreshEPlexGroupAccessLevels(Optional keepChanges As Boolean = False)
        If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.Refresh(keepChanges)
    End Sub

    Public Sub RefreshBestGroupAccessLevels(Optional keepChanges As Boolean = False)
        If _bestGroupAccessLevels IsNot Nothing Then _bestGroupAccessLevels.Refresh(keepChanges)
    End Sub

    ''' <summary>Saves the site's door, elevator, E-Plex and BEST group access levels that are loaded.</summary>
    Public Sub SaveGroupAccessLevels()
        If _doorGroupAccessLevels IsNot Nothing Then _doorGroupAccessLevels.Save()
        If _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.Save()
        If _ePlexGroupAccessLevels IsNot Nothing Then _ePlexGroupAccessLevels.Save()
        If _bestGroupAccessLevels IsNot Nothing Then _bestGroupAccessLevels.Save()
    End Sub

    ''' <summary>
    ''' Checks the site for an offline BEST export (DAL.BestExport.CheckExport); True when nothing
    ''' blocks it, else the lists hold what does.
    ''' </summary>
    Public Function CheckBestExport(ByRef duplicateCredentialNumbers As List(Of String), ByRef largePINs As List(Of String), ByRef noCardFormats As List(Of String), ByRef readerCardsNumber As List(Of String), ByRef doorGroupsMismatchTimeZones As List(Of String)) As Boolean
        Return DAL.BestExport.CheckExport(Me, duplicateCredentialNumbers, largePINs, noCardFormats, readerCardsNumber, doorGroupsMismatchTimeZones)
    End Function

    ''' <summary>Writes the site's offline BEST file (DAL.BestExport.Export).</summary>
    Public Function BestExport(exportFilePath As String, sitePrefix As String, password As String) As Boolean
        Return DAL.BestExport.Export(Me, exportFilePath, sitePrefix, password)
    End Function

    ''' <summary>True when the offline BEST file already holds history (DAL.BestExport.HasHistory).</summary>
    Public Function BestHasHistory(exportFilePath As String, sitePrefix As String) As Boolean
        Return DAL.BestExport.HasHistory(exportFilePath, sitePrefix)
    End Function

    ''' <summary>
    ''' Checks an offline BEST file before its import (DAL.BestExport.CheckImport): it must be this
    ''' site's export, opened with the password given at export. The problems are added to
    ''' validationErrors and thrown as a ValvivioValidationException.
    ''' </summary>
    Public Function CheckBestImport(importFilePath As String, sitePrefix As String, password As String, validationErrors As List(Of ValvivioValidationError)) As Boolean
        If Not DAL.BestExport.CheckImport(Me, importFilePath, sitePrefix, password, validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        Return True
    End Function

    ''' <summary>Takes in the history of the file CheckBestImport accepted (DAL.BestExport.Import).</summary>
    Public Function BestImport() As Boolean
        Return DAL.BestExport.Import(Me)
    End Function

    ''' <summary>Empties the history of the file CheckBestImport accepted (DAL.BestExport.DeleteHistory).</summary>
    Public Sub DeleteBestHistory()
        DAL.BestExport.DeleteHistory()
    End Sub

    ''' <summary>Gives each target site's groups the names of the source site's groups of the same number, and saves them.</summary>
    Public Shared Sub CopyGroupNamesToSites(source As Site, targets As List(Of Site))
        For Each target As Site In targets
            If target Is Nothing OrElse target Is source Then Continue For
            For Each sourceGroup As Group In source.Groups
                Dim targetGroup As Group = target.Groups.FirstOrDefault(Function(g) g.Number = sourceGroup.Number)
                If targetGroup IsNot Nothing AndAlso targetGroup.Name <> sourceGroup.Name Then targetGroup.Name = sourceGroup.Name
            Next
            target.Groups.Save()
        Next
    End Sub

    Public Sub RefreshElevatorGroupAccessLevels(Optional keepChanges As Boolean = True)
        If _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.Refresh(keepChanges)
    End Sub

    Friend Sub AcceptChangesElevatorGroupAccessLevels(bank As Bank)
        If _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.AcceptChanges(bank)
    End Sub

    Friend Sub RejectChangesElevatorGroupAccessLevels(bank As Bank)
        If _elevatorGroupAccessLevels IsNot Nothing Then _elevatorGroupAccessLevels.RejectChanges(bank)
    End Sub
#End Region

#Region " Refresh "
    Public Sub RefreshPanels()
        If _panels IsNot Nothing Then _panels.Refresh(True)
    End Sub

    Public Sub RefreshElevatorBanks()
        If _banks IsNot Nothing Then _banks.Refresh(True)
    End Sub

    Public Sub RefreshTransactionSettings()
        If _transactionSettings IsNot Nothing Then _transactionSettings.Refresh(True)
    End Sub

    Public Sub RefreshSiteOptionalFields()
        If _optionalFields IsNot Nothing Then _optionalFields.Refresh(True)
    End Sub

    ''' <summary>
    ''' Reloads the time zone states of the panels already loaded.
    ''' </summary>
    Public Sub RefreshTimeZoneStatuses()
        If _panels Is Nothing Then Return
        For Each acu In _panels.OfType(Of ACU).ToList
            acu.TimeZonesStatus.RefreshStatus()
        Next
        For Each ecu In _panels.OfType(Of ECU).ToList
            ecu.RefreshTimeZoneStatusList()
        Next
    End Sub

    ''' <summary>
    ''' Panels and banks refresh together: the banks' panels are read from the site's panels.
    ''' Nested calls are counted and the outermost end tells the views that both lists changed.
    ''' </summary>
    Friend Sub BeginRefreshElevatorPanels()
        _elevatorPanelRefreshDepth += 1
    End Sub

    Friend Sub EndRefreshElevatorPanels()
        _elevatorPanelRefreshDepth -= 1
        If _elevatorPanelRefreshDepth = 0 Then
            OnPropertyChanged(New PropertyChangedEventArgs("Panels"))
            OnPropertyChanged(New PropertyChangedEventArgs("Banks"))
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the site row, keeping local edits when keepChanges is True.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal Is Nothing Then Return
        IsRefreshing = True
        Try
            DAL.Site.Populate(principal.ID, keepChanges)
            CheckForChanges(DAL.Site.GetMaxRowVersion)
        Finally
            IsRefreshing = False
        End Try
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion <> maxRowVersion Then RaisePropertyChangedEvents()
    End Sub
#End Region

#Region " Holidays "
    ''' <summary>
    ''' Removes this site's copy of a master holiday; Nothing when the site has none.
    ''' </summary>
    Friend Function DeleteMasterHoliday(master As MasterHoliday) As SiteHoliday
        Dim siteHoliday = Holidays.FirstOrDefault(Function(h) Object.Equals(h.Holiday, master))
        If siteHoliday IsNot Nothing Then Holidays.Remove(siteHoliday)
        Return siteHoliday
    End Function
#End Region

#Region " Save "
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        MyBase.Validate(validationErrors)
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Saves the site row. A new site raises NewSiteSaving inside the transaction, so that the
    ''' user's assignment to it is saved with it.
    ''' </summary>
    Public Sub Save()
        If Not _wasModified AndAlso Not IsNew AndAlso Not (_assignedUsers IsNot Nothing AndAlso _assignedUsers.WasModified) Then Return
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        Dim errors As New List(Of ValvivioValidationError)
        If Not Validate(errors) Then Throw New ValvivioValidationException(errors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        Dim isNewSite = IsNew
        PreSave()
        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(If(isNewSite, Enums.SystemTransactionType.Added, Enums.SystemTransactionType.Updated), New List(Of Object)({Me}), _propertyHistory, Me)
        Using cnn As DbConnection = DAL.Common.GetNewConnection()
            cnn.Open()
            Using trn = cnn.BeginTransaction
                Try
                    DAL.Site.Save(_row, trn)
                    If isNewSite Then RaiseEvent NewSiteSaving(Me, trn)
                    If _assignedUsers IsNot Nothing Then _assignedUsers.Save(trn)
                    If _photos IsNot Nothing Then _photos.Save(trn)
                    _savedSystemTransaction.Save(trn)
                    trn.Commit()
                Catch ex As DBConcurrencyException
                    trn.Rollback()
                    Throw New ValvivioConcurrencyException()
                Catch ex As Exception
                    trn.Rollback()
                    ErrorManagement.LogError(ex.ToString)
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using
        AcceptChanges()
        If isNewSite Then RaiseEvent NewSiteWasAccepted(Me)
    End Sub

    Friend Overridable Sub AcceptChanges()
        DAL.Site.AcceptChanges(_row)
        If _assignedUsers IsNot Nothing Then _assignedUsers.AcceptChanges()
        If _photos IsNot Nothing Then _photos.AcceptChanges()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
        _propertyHistory.Clear()
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        Dim wasNew = IsNew
        MyBase.RejectChanges()
        If _assignedUsers IsNot Nothing Then _assignedUsers.RejectChanges()
        If _photos IsNot Nothing Then _photos.RejectChanges()
        _propertyHistory.Clear()
        _wasModified = False
        If wasNew Then RaiseEvent NewSiteWasRejected(Me)
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Marks the site deleted; the delete is written with the user's site assignments.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Nothing, String.Empty, Name)
        End If
        DAL.Site.Delete(_row)
    End Sub
#End Region

#Region " Dispose "

    ''' <summary>
    ''' A discarded site releases its event settings list, whose timer and shared DAL handlers
    ''' would otherwise keep it alive and refreshing.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _transactionSettings IsNot Nothing Then
                    _transactionSettings.Dispose()
                    _transactionSettings = Nothing
                End If
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
