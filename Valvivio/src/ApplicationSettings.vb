' Keeps application-wide settings and reference lists in shared fields that the rest of the
' program reads through static properties. Most properties load their object once, on first read,
' and return that same instance afterwards, while Sites, the two firmware lists, the custom logo
' and RecycleLogins go to the database on every access. The Save methods follow one sequence:
' check the role of the thread's principal, validate into a shared error list, write a fixed group
' of cached objects inside one database transaction, and only after a commit call AcceptChanges
' and then Refresh(False) on each. Firmware insert and delete update the database first and then
' patch whichever cached collection already exists. Logo changes are announced through the shared
' CustomLogoModified event.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security
Public Class ApplicationSettings
    Implements INotifyPropertyChanged

#Region "Declarations"

    ''' <summary>
    ''' Each shared field here backs the property of the same purpose and stays Nothing until its
    ''' getter first runs; every caller in the process then shares that one instance, so unsaved
    ''' edits made through one screen are visible to every other reader.
    ''' </summary>
    Private Shared _smtp As SMTP

    Private Shared _appSettings As AppSettings

    Private Shared _commonOptionalFields As OptionalFieldList

    Private Shared _customTransactionNames As CustomTransactionNameList

    Private Shared _defaultDeviceImages As DefaultDeviceImageList

    Private Shared _deviceStatusImages As DeviceStatusImageList

    Private Shared _siteOptionalFields As OptionalFieldList

    Private Shared _statusImages As ValvivioImageList

    Private Shared _loggingReasons As LoggingReasonList

    Private Shared _masterHolidays As MasterHolidayList

    Private Shared _personTypes As PersonTypeList

    Private Shared _globalCardTemplates As CardTemplateList

    Private Shared _timeZones As TimeZoneList

    Private Shared _scheduledTasks As ScheduledTaskList

    Private Shared _communicationServer As CommunicationServerList

    Private Shared _gateways As GatewayList

    Private Shared _transactionReports As TransactionReportList

    Private Shared _ADAgentSettings As ADAgent

    ''' <summary>
    ''' Empty by default so ApplicationName falls back to the assembly's product name; assigning an
    ''' empty string or Nothing restores that fallback.
    ''' </summary>
    Private Shared _applicationName As String = String.Empty

    Private Shared _applicationVersion As String = String.Empty

    Private Shared _unassignedEPlexDoors As EPlexDoorList

    ''' <summary>
    ''' Built on the first successful Sites read and then updated in place by later reads rather
    ''' than replaced, so anything bound to it keeps the same collection.
    ''' </summary>
    Private Shared _sites As HelperClasses.MTObservableCollection(Of Site)

    Private Shared _cardFormats As CardFormatList

    Private Shared _outputModuleColumns As OutputModuleColumnList

    ''' <summary>
    ''' Unlike the other caches, these two are rebuilt on every read of their property; the insert
    ''' and delete methods edit them only when they already exist.
    ''' </summary>
    Private Shared _ePlexFirmwareFiles As HelperClasses.MTObservableCollection(Of EPlexFirmware) = Nothing

    Private Shared _legacyEPlexFirmwareFiles As HelperClasses.MTObservableCollection(Of EPlexFirmware) = Nothing

    Private Shared _lockdowns As LockdownList

#End Region

    Public Shared Event ItemChanged(sender As Object)

    Public Shared Property SaveSearchCriteria As Boolean = False

    ''' <summary>
    ''' The highest TCP/UDP port number, for range checks on port settings.
    ''' </summary>
    Public Const MaxPortNumber As Integer = 65535

    Public Const BestMaxPIN As Integer = 9999

    Public Shared Property ApplicationName() As String
        Get
            ' Falls back to the assembly metadata whenever no name has been set, so a value
            ' assigned at start-up overrides it for the rest of the process.
            If String.IsNullOrEmpty(_applicationName) Then
                Return My.Application.Info.ProductName.ToString()
            End If
            Return _applicationName
        End Get
        Set(value As String)
            _applicationName = value
        End Set
    End Property

    Public Shared Property ApplicationVersion() As String
        Get
            If String.IsNullOrEmpty(_applicationVersion) Then
                Return My.Application.Info.Version.ToString
            End If
            Return _applicationVersion
        End Get
        Set(value As String)
            _applicationVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this forces AppSettings to load from the database if it has not been read yet.
    ''' </summary>
    Public Shared ReadOnly Property LoggingLevel As Enums.LoggingLevel
        Get
            Return AppSettings.LoggingLevel
        End Get
    End Property

    Public Shared ReadOnly Property SMTP As SMTP
        Get
            If _smtp Is Nothing Then
                _smtp = DAL.SMTP.GetSMTP()
            End If
            Return _smtp
        End Get
    End Property

    Public Shared ReadOnly Property AppSettings As AppSettings
        Get
            ' The first read loads from the DAL; later reads return the same object, including any
            ' unsaved edits, until ResetAppSettings replaces it or SaveSettings refreshes it.
            If _appSettings Is Nothing Then
                _appSettings = DAL.ApplicationSettings.GetApplicationSettings()
            End If
            Return _appSettings
        End Get
    End Property

    ''' <summary>
    ''' Replaces the cached settings object outright; passing Nothing makes the next AppSettings
    ''' read load a fresh copy from the DAL.
    ''' </summary>
    Friend Shared Sub ResetAppSettings(aSettings As AppSettings)

        _appSettings = aSettings

    End Sub

    Public Shared ReadOnly Property CommonOptionalFields As OptionalFieldList
        Get
            If _commonOptionalFields Is Nothing Then
                ' The list is seeded from the DAL rows at creation; the second argument is True
                ' here and False for SiteOptionalFields, the only difference between how the two
                ' lists are built.
                _commonOptionalFields = New OptionalFieldList(DAL.CommonOptionalField.GetOptionalFields, True)
            End If
            Return _commonOptionalFields
        End Get
    End Property

    Public Shared ReadOnly Property CustomTransactionNames As CustomTransactionNameList
        Get
            If _customTransactionNames Is Nothing Then
                _customTransactionNames = New CustomTransactionNameList
            End If
            Return _customTransactionNames
        End Get
    End Property

    Public Shared ReadOnly Property DefaultDeviceImages As DefaultDeviceImageList
        Get
            If _defaultDeviceImages Is Nothing Then
                _defaultDeviceImages = New DefaultDeviceImageList
            End If
            Return _defaultDeviceImages
        End Get
    End Property

    Public Shared ReadOnly Property DeviceStatusImages As DeviceStatusImageList
        Get
            If _deviceStatusImages Is Nothing Then
                _deviceStatusImages = New DeviceStatusImageList
            End If
            Return _deviceStatusImages
        End Get
    End Property

    Public Shared ReadOnly Property SiteOptionalFields As OptionalFieldList
        Get
            If _siteOptionalFields Is Nothing Then
                _siteOptionalFields = New OptionalFieldList(DAL.SiteOptionalField.GetOptionalFields, False)
            End If
            Return _siteOptionalFields
        End Get
    End Property

    ''' <summary>
    ''' What the current principal may do, for bindings (OptionalFieldSetup's add buttons and delete
    ''' columns).
    ''' </summary>
    Public Shared ReadOnly Property Permissions As New PrincipalPermissions()


    Public Shared ReadOnly Property LoggingReasons() As LoggingReasonList
        Get
            If _loggingReasons Is Nothing Then
                _loggingReasons = New LoggingReasonList
            End If
            Return _loggingReasons
        End Get
    End Property

    Public Shared ReadOnly Property MasterHolidays() As MasterHolidayList
        Get
            If _masterHolidays Is Nothing Then
                _masterHolidays = New MasterHolidayList
            End If
            Return _masterHolidays
        End Get
    End Property

    Public Shared ReadOnly Property PersonTypes() As PersonTypeList
        Get
            If _personTypes Is Nothing Then
                _personTypes = New PersonTypeList
            End If
            Return _personTypes
        End Get
    End Property

    Public Shared ReadOnly Property GlobalCardTemplates() As CardTemplateList
        Get
            If _globalCardTemplates Is Nothing Then
                _globalCardTemplates = New CardTemplateList
            End If
            Return _globalCardTemplates
        End Get
    End Property

    Public Shared ReadOnly Property TimeZones() As TimeZoneList
        Get
            If _timeZones Is Nothing Then
                _timeZones = New TimeZoneList
            End If
            Return _timeZones
        End Get
    End Property

    Public Shared ReadOnly Property TransactionReports() As TransactionReportList
        Get
            If _transactionReports Is Nothing Then
                _transactionReports = New TransactionReportList
            End If
            Return _transactionReports
        End Get
    End Property

    Public Shared ReadOnly Property ScheduledTasks As ScheduledTaskList
        Get
            If _scheduledTasks Is Nothing Then
                _scheduledTasks = New ScheduledTaskList
            End If
            Return _scheduledTasks
        End Get
    End Property

    Public Shared ReadOnly Property ScheduledDatabaseBackup As ScheduledTask
        Get

            ' ScheduledTasks creates its list on first access, so this check only guards the
            ' getter's result; the search then runs over the whole cached list.
            If Not ScheduledTasks Is Nothing Then

                ' Returns the first task whose Type is DatabaseBackup, or Nothing when the list
                ' has none; any later match is ignored.
                Return ScheduledTasks.FirstOrDefault(Function(x) x.Type = Enums.ScheduleType.DatabaseBackup)

            End If

            Return Nothing

        End Get

    End Property

    Public Shared ReadOnly Property CommunicationServers() As CommunicationServerList
        Get
            If _communicationServer Is Nothing Then
                _communicationServer = New CommunicationServerList
            End If
            Return _communicationServer
        End Get
    End Property

    Public Shared ReadOnly Property Gateways() As GatewayList
        Get
            If _gateways Is Nothing Then
                _gateways = New GatewayList
            End If
            Return _gateways
        End Get
    End Property

    Public Shared ReadOnly Property UnassignedEPlexDoors As EPlexDoorList
        Get
            If _unassignedEPlexDoors Is Nothing Then
                ' The list is bound to whichever principal is current on the calling thread at
                ' first access; later callers under other principals get that same list.
                _unassignedEPlexDoors = New EPlexDoorList(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
            End If
            Return _unassignedEPlexDoors
        End Get
    End Property

    Public Shared ReadOnly Property ADAgentSettings() As ADAgent
        Get
            If _ADAgentSettings Is Nothing Then
                _ADAgentSettings = DAL.ADAgent.GetADAgent()
            End If
            Return _ADAgentSettings
        End Get
    End Property

    Public Shared Property RefreshTime() As Double
        Get
            ' The stored value is scaled by 60,000 on the way out and divided by the same factor
            ' on the way in, e.g. a stored 5 reads as 300000 and assigning 90000 stores 1.5. The
            ' setter writes into the cached AppSettings, so the change reaches the database only
            ' through SaveSettings.
            Return CDbl(AppSettings.RefreshTime * 60 * 1000)
        End Get
        Set(ByVal value As Double)
            AppSettings.RefreshTime = value / (60 * 1000)
        End Set
    End Property

    Public Shared ReadOnly Property AuroraCustomLogo As Byte()

        Get

            ' Nothing is cached here: every read checks the connection flag and, if it is set,
            ' queries the logo again, so each binding refresh means another query.
            If Not DAL.DatabaseState.CanConnect Then

                Return Nothing

            Else

                Return DAL.ApplicationSettings.GetCustomLogo

            End If


        End Get

    End Property

    ''' <summary>
    ''' Used by silent enrollment. When off (by default), a master limitation will be placed on the number of Client radios 
    ''' to the number of available logins. When it is on, the limitation is a combination of logins plus radios. 
    ''' This will be used in cases where many enrollment stations are talking to one Valvivio Master database.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property RecycleLogins As Boolean
        Get
            ' Reads and writes go straight to the DAL on each access rather than through
            ' AppSettings, so this value is not part of the SaveSettings transaction or its
            ' validation.
            Return DAL.AvailableLicenses.RecycleLogins
        End Get
        Set(value As Boolean)
            DAL.AvailableLicenses.RecycleLogins = value
        End Set
    End Property

    Public Shared ReadOnly Property Lockdowns As LockdownList
        Get
            If _lockdowns Is Nothing Then
                _lockdowns = New LockdownList
            End If
            Return _lockdowns
        End Get
    End Property

    Public Shared ReadOnly Property Sites As HelperClasses.MTObservableCollection(Of Site)
        Get

            Dim lsSites As List(Of Site) = Nothing

            Dim lsOldSites As List(Of Site) = Nothing

            ' Runs on every read. The DAL returns two lists: index 0 holds sites to add to the
            ' cache and index 1 holds sites whose IDs should be dropped from it.
            Dim lsSiteList As List(Of List(Of Site)) = DAL.Site.GetSites

            If Not lsSiteList Is Nothing Then

                lsSites = lsSiteList(0)

                lsOldSites = lsSiteList(1)

                ' The first successful load wraps the returned sites in a new collection; every
                ' later read takes the Else branch and updates that same collection in place.
                If _sites Is Nothing AndAlso Not lsSites Is Nothing Then

                    _sites = New HelperClasses.MTObservableCollection(Of Site)(lsSites)

                Else

                    If Not lsSites Is Nothing Then

                        ' Each site in the first list is appended as it is; no check is made for
                        ' an ID already present.
                        For Each site As Site In lsSites

                            _sites.Add(site)

                        Next

                    End If

                    If Not lsOldSites Is Nothing Then

                        For Each site As Site In lsOldSites

                            ' Object.Equals compares the IDs by value even when they are boxed, so
                            ' a fresh instance from the DAL finds the cached site with the same
                            ' ID.
                            Dim match As Site = _sites.FirstOrDefault(Function(x) Object.Equals(x.ID, site.ID))

                            If Not match Is Nothing Then

                                ' Both the cached instance and the DAL's copy are disposed once
                                ' removed. Example: a first read returns [A, B] and [], giving A,
                                ' B; a later read returns [C] and [A2] with A2.ID = A.ID, so C is
                                ' added, A is removed, and A and A2 are disposed, leaving B, C.
                                _sites.Remove(match)
                                match.Dispose()
                                site.Dispose()

                            End If

                        Next

                    End If

                End If

            End If

            ' If GetSites returns Nothing the cached collection comes back unchanged, which is
            ' Nothing before the first successful load.
            Return _sites

        End Get

    End Property

    Public Shared ReadOnly Property CardFormats As CardFormatList
        Get
            If _cardFormats Is Nothing Then
                _cardFormats = New CardFormatList
            End If
            Return _cardFormats
        End Get
    End Property

    Public Shared ReadOnly Property OutputModuleColumns As OutputModuleColumnList
        Get
            If _outputModuleColumns Is Nothing Then
                _outputModuleColumns = New OutputModuleColumnList()
            End If
            Return _outputModuleColumns
        End Get
    End Property

#Region "E-Plex Firmware"

    Public Shared ReadOnly Property EPlexFirmwareFiles As HelperClasses.MTObservableCollection(Of EPlexFirmware)
        Get

            ' The previous collection is cleared before being dropped, so anything still holding
            ' the old instance sees it empty rather than stale; callers must read the property
            ' again to get the new list.
            If Not _ePlexFirmwareFiles Is Nothing Then
                _ePlexFirmwareFiles.Clear()
                _ePlexFirmwareFiles = Nothing
            End If

            _ePlexFirmwareFiles = New HelperClasses.MTObservableCollection(Of EPlexFirmware)

            ' False selects the current firmware set; the legacy property passes True to the same
            ' call.
            For Each firmware In DAL.EPlexFirmware.GetFirmware(False)
                _ePlexFirmwareFiles.Add(firmware)
            Next

            Return _ePlexFirmwareFiles

        End Get
    End Property

    Public Shared ReadOnly Property LegacyEPlexFirmwareFiles As HelperClasses.MTObservableCollection(Of EPlexFirmware)
        Get

            ' Same rebuild-on-read pattern as EPlexFirmwareFiles, over the legacy set.
            If Not _legacyEPlexFirmwareFiles Is Nothing Then
                _legacyEPlexFirmwareFiles.Clear()
                _legacyEPlexFirmwareFiles = Nothing
            End If

            _legacyEPlexFirmwareFiles = New HelperClasses.MTObservableCollection(Of EPlexFirmware)

            For Each firmware In DAL.EPlexFirmware.GetFirmware(True)
                _legacyEPlexFirmwareFiles.Add(firmware)
            Next

            Return _legacyEPlexFirmwareFiles

        End Get
    End Property

#End Region

    Public Shared ReadOnly Property MaxPIN As Integer
        Get
            ' The limit follows the cached ExtendedPin flag, so changing that flag takes effect on
            ' the next read, even before it is saved.
            If (AppSettings.ExtendedPin) Then
                Return 9999999
            Else
                Return 65535
            End If
        End Get
    End Property

    Public Shared Sub ClearEliteEditionBranding()

        ' The event fires only when the DAL reports a deletion, so listeners are not told of a
        ' change when nothing was removed.
        If DAL.ApplicationSettings.DeleteCustomLogo Then

            RaiseEvent CustomLogoModified(CustomLogoPropertyChangedArgs)

        End If

    End Sub

    Public Shared Sub EnableEliteEditionBranding(image As Byte(), IV As Byte())

        Try

            ' The image arrives encrypted; it is decrypted with the given IV and the plain result
            ' is stored together with that IV. The event fires only after the store succeeds.
            DAL.ApplicationSettings.AddCustomLogo(Crypto.DecryptImageFromBytes_Aes(image, IV), IV)

            RaiseEvent CustomLogoModified(CustomLogoPropertyChangedArgs)

        Catch ex As Exception

            Call ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                        Environment.NewLine,
                                                        ex.ToString,
                                                        ex.StackTrace))

            ' Any failure, whether in decryption or storage, reaches the caller as a plain
            ' ArgumentException with no inner exception; the details exist only in the log written
            ' above.
            Throw New ArgumentException

        End Try

    End Sub

    Public Shared Sub SaveSettings()
        ' Only the Master role may save these settings; the check runs before validation and
        ' before any connection is opened.
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New SecurityException
        End If

        Dim validationErrors As New List(Of ValvivioValidationError)

        ' All validators add to one list, but only the first message is carried by the exception.
        If Not ValidateSettings(validationErrors) Then
            Throw New ComponentModel.DataAnnotations.ValidationException(validationErrors(0).ErrorMessage)
        End If

        If DAL.DatabaseState.CanConnect = True Then
            Dim saved As Boolean = False
            Try

                ' Every object below shares one transaction, so either all eight groups of
                ' settings are written or, on rollback, none are.
                Using connection = DAL.Common.GetNewConnectionNoSQLServerCheck(0)
                    connection.Open()
                    Using trans As DbTransaction = connection.BeginTransaction
                        Try
                            SMTP.Save(trans)
                            AppSettings.Save(trans)
                            LoggingReasons.Save(trans)
                            PersonTypes.Save(trans)
                            CommunicationServers.Save(trans)
                            ADAgentSettings.Save(trans)
                            Gateways.Save(trans)
                            OutputModuleColumns.Save(trans)

                            trans.Commit()
                            saved = True
                        Catch ex As DBConcurrencyException
                            trans.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            Call ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                                        Environment.NewLine,
                                                                        ex.ToString,
                                                                        ex.StackTrace))
                            trans.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DAL.DatabaseState.CanConnect = False
            End Try
            ' Runs only after a commit and after the connection is disposed. AcceptChanges marks
            ' each object clean, then Refresh(False) reloads it, in the same order as the saves.
            If saved Then
                SMTP.AcceptChanges()
                SMTP.Refresh(False)
                AppSettings.AcceptChanges()
                AppSettings.Refresh(False)
                LoggingReasons.AcceptChanges()
                LoggingReasons.Refresh(False)
                PersonTypes.AcceptChanges()
                PersonTypes.Refresh(False)
                CommunicationServers.AcceptChanges()
                CommunicationServers.Refresh(False)
                ADAgentSettings.AcceptChanges()
                ADAgentSettings.Refresh(False)
                Gateways.AcceptChanges()
                Gateways.Refresh(False)
                OutputModuleColumns.AcceptChanges()
                OutputModuleColumns.Refresh(False)
            End If
        End If

    End Sub

    Public Shared Sub SaveOptionalFields()

        ' Either the Master or the Edit-OptionalFields role is enough here, unlike SaveSettings,
        ' which requires Master.
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-OptionalFields") Then
            Throw New SecurityException
        End If

        Dim validationErrors As New List(Of ValvivioValidationError)

        If Not ValidateOptionalFields(validationErrors) Then
            Throw New ComponentModel.DataAnnotations.ValidationException(validationErrors(0).ErrorMessage)
        End If

        If DAL.DatabaseState.CanConnect = True Then
            Dim saved As Boolean = False
            Try

                Using connection = DAL.Common.GetNewConnection
                    connection.Open()
                    Using trans As DbTransaction = connection.BeginTransaction
                        Try
                            ' Both lists are written in one transaction, so common and site fields
                            ' are committed or rolled back together.
                            CommonOptionalFields.Save(trans)
                            SiteOptionalFields.Save(trans)

                            trans.Commit()
                            saved = True
                        Catch ex As DBConcurrencyException
                            trans.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            Call ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                                        Environment.NewLine,
                                                                        ex.ToString,
                                                                        ex.StackTrace))
                            trans.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DAL.DatabaseState.CanConnect = False
            End Try
            If saved Then
                CommonOptionalFields.AcceptChanges()
                CommonOptionalFields.Refresh(False)
                SiteOptionalFields.AcceptChanges()
                SiteOptionalFields.Refresh(False)
            End If
        End If

    End Sub

    Public Shared Sub SaveCardFormats()

        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New SecurityException
        End If

        Dim validationErrors As New List(Of ValvivioValidationError)

        ' Failed validation stops the save before any connection is made, using the first error's
        ' message.
        If Not ValidateOptionalFields(validationErrors) Then
            Throw New ComponentModel.DataAnnotations.ValidationException(validationErrors(0).ErrorMessage)
        End If

        If DAL.DatabaseState.CanConnect Then

            Dim saved As Boolean = False

            Try

                Using connection = DAL.Common.GetNewConnection
                    connection.Open()
                    Using trans As DbTransaction = connection.BeginTransaction
                        Try
                            CardFormats.Save(trans)

                            trans.Commit()
                            saved = True
                        Catch ex As DBConcurrencyException
                            trans.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As InvalidOperationException
                            trans.Rollback()
                            Throw ex
                        Catch ex As Exception
                            Call ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                                        Environment.NewLine,
                                                                        ex.ToString,
                                                                        ex.StackTrace))
                            trans.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DAL.DatabaseState.CanConnect = False
            End Try
            ' Same post-commit step as the other saves: mark clean, then reload.
            If saved Then
                CardFormats.AcceptChanges()
                CardFormats.Refresh(False)
            End If
        End If

    End Sub

    Private Shared Function ValidateOptionalFields(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' Both lists are validated even if the first reports errors, so the caller's list ends up
        ' holding every problem; a list passed in non-empty makes the result False.
        CommonOptionalFields.Validate(validationErrors)
        SiteOptionalFields.Validate(validationErrors)
        Return validationErrors.Count = 0
    End Function

    Private Shared Function ValidateSettings(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

        ' Each validator appends to the shared list; success means the list is still empty after
        ' all six have run.
        SMTP.Validate(validationErrors)
        AppSettings.Validate(validationErrors)
        LoggingReasons.Validate(validationErrors)
        PersonTypes.Validate(validationErrors)
        CommunicationServers.Validate(validationErrors)
        ADAgentSettings.Validate(validationErrors)

        Return validationErrors.Count = 0
    End Function

    Friend Shared Sub RefreshScheduledTasks()
        ' Only refreshes a list that has already been loaded; it does not force a first load.
        If _scheduledTasks IsNot Nothing Then
            _scheduledTasks.Refresh(False)
        End If
    End Sub

    Public Shared Sub RefreshUnassignedEPlexDoors()
        ' The highest row version is captured before the repopulate runs, and that earlier value
        ' is what CheckForChanges receives.
        Dim rowversion As Long = DAL.EPlexDoor.GetUnassignedMaxRowVersion()
        DAL.EPlexDoor.PopulateUnassignedEPlexDoors(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal), False)
        UnassignedEPlexDoors.CheckForChanges(rowversion)
    End Sub

    Public Shared Sub InsertEPlexFirmware(name As String, type As Enums.EPlexFirmwareFileTypes, family As Enums.EPlexFirmwareFamilyTypes, version As Double, firmwareData As Byte(), legacy As Boolean)

        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New SecurityException
        End If

        Try

            ' The object is built before the DAL call, so on success this same instance is what
            ' ends up in the cached collection.
            Dim newFirmware As New EPlexFirmware(name, type, family, version, firmwareData, legacy)

            If legacy Then

                ' A successful legacy insert replaces the whole cached legacy collection with just
                ' the new firmware; both steps are skipped when that collection has never been
                ' loaded.
                If DAL.EPlexFirmware.LegacyInsertFirmware(newFirmware) Then

                    _legacyEPlexFirmwareFiles?.Clear()

                    _legacyEPlexFirmwareFiles?.Add(newFirmware)

                End If

            Else

                ' InsertFirmware reports a count; only a positive result adds the firmware to the
                ' current cache, and again only if that cache has been loaded.
                If DAL.EPlexFirmware.InsertFirmware(newFirmware) > 0 Then

                    _ePlexFirmwareFiles?.Add(newFirmware)

                End If

            End If


        Catch ex As Exception

            Call ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                        Environment.NewLine,
                                                        ex.ToString,
                                                        ex.StackTrace))
            ' Throw without an argument passes the original exception and its stack trace on to
            ' the caller after logging.
            Throw
        End Try

    End Sub

    Public Shared Sub DeleteEPlexFirmware(firmware As Valvivio.EPlexFirmware)
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New SecurityException
        End If
        ' The cached collection is touched only after the DAL reports at least one deleted row;
        ' IsLegacy chooses which cache to remove from.
        If DAL.EPlexFirmware.DeleteFirmware(firmware) > 0 Then
            If firmware.IsLegacy Then
                _legacyEPlexFirmwareFiles.Remove(firmware)
            Else
                _ePlexFirmwareFiles.Remove(firmware)
            End If
        End If
    End Sub

    Private Shared Sub ItemHasChanged(ByVal sender As Object)
        RaiseEvent ItemChanged(sender)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Event argument objects are allocated once and reused for every notification.
    ''' </summary>
    Protected Shared ReadOnly HealthProblemsPropertyChangedArgs As New PropertyChangedEventArgs("HealthProblems")
    Protected Shared ReadOnly CommonOptionalFieldsPropertyChangedArgs As New PropertyChangedEventArgs("CommonOptionalFields")
    Protected Shared ReadOnly SiteOptionalFieldsPropertyChangedArgs As New PropertyChangedEventArgs("SiteOptionalFields")
    ''' <summary>
    ''' Its name matches the AuroraCustomLogo property, so a handler can treat the event as a change
    ''' to that property and read it again.
    ''' </summary>
    Protected Shared ReadOnly CustomLogoPropertyChangedArgs As New PropertyChangedEventArgs("AuroraCustomLogo")

    Public Shared Event CustomLogoModified(e As PropertyChangedEventArgs)

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The raise is handed to MTDispatchHelper.BeginInvoke rather than made inline on the
        ' calling thread.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

End Class
