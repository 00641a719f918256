' Keeps the registration state shared across the whole process: the customer and dealer contacts,
' a main license list and an additional license list. Each is loaded lazily through its property,
' and ItemWasChanged and CollectionWasChanged raise a modified flag; Save, RejectChanges and a
' successful Register clear it. Registration runs along three paths. ExportRegistration produces
' JSON, and CompleteRegistration later applies the file that comes back; RegisterOnlineAsync sends
' the same data to the registration service; ImportLicenses fills license bodies from a license
' file. The first two paths end in the private Register, which writes all changes in one database
' transaction tied to MachineKey. The feature, trial and lockout queries all read the cached
' lists.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml.Serialization
Imports Valvivio.Enums
Imports Registration.PublicRegistration.Client.NetFramework

Public Class SoftwareRegistration
    'Shared variables to hold model objects

    Private Shared _customerContact As CustomerContact
    Private Shared _dealerContact As DealerContact
    ''' <summary>
    ''' Null until the Licenses getter first runs. Save, Validate, Refresh and RejectChanges skip
    ''' any null holder, so parts that were never touched are never written or reloaded.
    ''' </summary>
    Private Shared _licenses As LicenseList
    ''' <summary>
    ''' Null until AdditionalLicenses first runs. It holds the client-pack and module licenses that
    ''' ImportAdditionalType creates.
    ''' </summary>
    Private Shared _additionalLicenses As LicenseList
    ''' <summary>
    ''' Caches the first Basic license found. Once set, it is never cleared by Refresh or
    ''' RejectChanges, so later reads return the same object.
    ''' </summary>
    Private Shared _basic As License
    Private Shared _enterprise As License
    ''' <summary>
    ''' Set by the list change handlers. Validate and Refresh save and restore it so that their own
    ''' notifications don't count as edits.
    ''' </summary>
    Private Shared _wasModified As Boolean
    ''' <summary>
    ''' Caches the machine key for the process. Register empties it after a successful commit so the
    ''' next read builds a fresh key.
    ''' </summary>
    Private Shared _mkey As String
    Private Const DemoLicenseValue As String = "<DEMO_LICENSE_KEY>"
    ''' <summary>
    ''' Compared case-insensitively against the Basic license value by the two properties below.
    ''' </summary>
    Private Const CYVORIALicense As String = "<SPECIAL_LICENSE_KEY_1>"
    Private Const AmazonLicense As String = "<SPECIAL_LICENSE_KEY_2>"

    ''' <summary>
    ''' Reads through BasicLicense, so the first call can load the license list. Returns False when
    ''' no Basic license exists.
    ''' </summary>
    Public Shared ReadOnly Property IsCYVORIALicense As Boolean
        Get
            Dim retval As Boolean = False
            If Not BasicLicense Is Nothing Then
                If String.Compare(BasicLicense.LicenseValue, CYVORIALicense, True) = 0 Then
                    retval = True
                End If
            End If
            Return retval
        End Get
    End Property

    ''' <summary>
    ''' Same case-insensitive comparison as the property above, made against the second special
    ''' constant.
    ''' </summary>
    Public Shared ReadOnly Property IsAmazonLicense As Boolean
        Get
            Dim retval As Boolean = False
            If Not BasicLicense Is Nothing Then
                If String.Compare(BasicLicense.LicenseValue, AmazonLicense, True) = 0 Then
                    retval = True
                End If
            End If
            Return retval
        End Get
    End Property

    Friend Shared ReadOnly Property BasicLicense As License
        Get
            ' Queries only while nothing is cached. With no Basic license in the list, _basic
            ' stays Nothing and each later read queries again.
            If _basic Is Nothing AndAlso Not Licenses Is Nothing Then

                Dim matches = From l In Licenses
                              Where l.Type = LicenseType.Basic Select l

                If matches.Count > 0 Then
                    _basic = matches(0)
                End If
            End If

            Return _basic
        End Get
    End Property

    ''' <summary>
    ''' Works like BasicLicense but for the Enterprise type, and caches in _enterprise in the same
    ''' way.
    ''' </summary>
    Friend Shared ReadOnly Property EnterpriseLicense As License
        Get
            If _enterprise Is Nothing AndAlso Not Licenses Is Nothing Then

                Dim matches = From l In Licenses
                              Where l.Type = LicenseType.Enterprise Select l

                If matches.Count > 0 Then
                    _enterprise = matches(0)
                End If
            End If

            Return _enterprise
        End Get
    End Property

    Public Shared ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' This property returns the current state of the main software license.
    ''' </summary>
    ''' <value></value>
    ''' <returns>True if registered, False if not.</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property BasicSoftwareIsRegistered As Boolean
        Get
            If BasicLicense Is Nothing Then Return False
            Return BasicLicense.IsRegistered
        End Get
    End Property

    ''' <summary>
    ''' This property checks to see if the trial period of the application has expired.
    ''' </summary>
    ''' <value></value>
    ''' <returns>True if trial time has expired, False if not.</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property TrialPeriodExpired As Boolean
        Get
            ' Starts as True, so a system with no Basic license at all counts as expired.
            Dim expired As Boolean = True
            If Not BasicLicense Is Nothing Then
                If BasicLicense.IsRegistered Then
                    Return False
                Else
                    ' TrialTimeLeft returns 0 once the window has passed. For example, a license
                    ' created 31 days ago gives 0 and is reported as expired, while one created 12
                    ' days ago gives 18 and is not.
                    If TrialTimeLeft <> 0 Then
                        expired = False
                    End If
                End If
            End If
            Return expired
        End Get
    End Property

    Public Shared ReadOnly Property EnterpriseLockoutEnabled As Boolean
        Get
            If Not AdditionalLicenses Is Nothing Then
                ' Reloads the additional list on every read, so each check of this property costs
                ' a database round trip.
                AdditionalLicenses.Refresh()
                ' Any registered single, five-pack or ten-pack Enterprise client license turns
                ' lockout on.
                Dim enterpriseLicenses = From al In AdditionalLicenses
                                         Where al.IsRegistered = True AndAlso
                                        (al.Type = LicenseType.EnterpriseSingleClient Or
                                        al.Type = LicenseType.EnterpriseFivePackClient Or
                                        al.Type = LicenseType.EnterpriseTenPackClient)
                Return (enterpriseLicenses.Count > 0)
            End If
            Return False
        End Get
    End Property


    Public Shared ReadOnly Property ReverseNetworkLicenseUsageInformation As String
        Get
            Dim retval As String = String.Empty
            ' Returns an empty string when no reverse-network licenses exist. For example, a total
            ' of 10 with 3 used fills the resource format with "7" and "10".
            Dim totalLicenses = DAL.AvailableLicenses.NumReverseNetworkLicensesTotal
            If totalLicenses > 0 Then
                Dim usedLicenses = DAL.AvailableLicenses.ReverseNetworkLicensesUsed
                retval = String.Format(Utils.GetResource("ReverseNetworkLicenseUsageInformation"), (totalLicenses - usedLicenses).ToString, totalLicenses.ToString)
            End If
            Return retval
        End Get
    End Property

    Public Shared ReadOnly Property HardwareLicenseAvailable As Boolean
        Get
            Dim retval As Boolean = True
            ' Without lockout, hardware is always allowed. With lockout,
            ' AssignableEnterpriseLicense decides whether another panel license remains.
            If EnterpriseLockoutEnabled Then
                retval = AssignableEnterpriseLicense.NewPanelLicenseAvailable()
            End If
            Return retval
        End Get
    End Property

    Public Shared ReadOnly Property EnterpriseLicenseUseageInformation As String
        Get
            Dim retval As String = String.Empty
            ' Same pattern as the reverse-network text. For example, 5 total with 5 used gives "0"
            ' and "5", and a total of 0 gives an empty string.
            Dim totalLicenses = DAL.AvailableLicenses.NumEnterpriseLockoutLicensesTotal
            If totalLicenses > 0 Then
                Dim usedLicenses = DAL.AvailableLicenses.NumEnterpriseLockoutLicensesUsed
                retval = String.Format(Utils.GetResource("EnterpriseLockoutLicenseUsageInformation"), (totalLicenses - usedLicenses).ToString, totalLicenses.ToString)
            End If
            Return retval
        End Get
    End Property

    Public Shared ReadOnly Property Licenses As LicenseList
        Get
            If _licenses Is Nothing Then
                ' The two lists differ at construction only by this flag: False here, True for
                ' AdditionalLicenses. Handlers are attached once, at creation, and feed
                ' _wasModified.
                _licenses = New LicenseList(False)
                AddHandler _licenses.ChildPropertyChanged, AddressOf ItemWasChanged
                AddHandler _licenses.CollectionChanged, AddressOf CollectionWasChanged
            ElseIf DAL.DbExtensions.DatabaseState.CanConnect AndAlso _licenses.Count = 0 Then
                _licenses.Refresh()
            End If
            Return _licenses
        End Get

    End Property

    ''' <summary>
    ''' The customer and dealer contacts sent with a registration, loaded on first use.
    ''' </summary>
    Public Shared ReadOnly Property CustomerContact As CustomerContact
        Get
            ' Fetched once from the data layer. Refresh then reloads this same object rather than
            ' replacing it.
            If _customerContact Is Nothing Then _customerContact = DAL.ApplicationContact.GetCustomerContact()
            Return _customerContact
        End Get
    End Property

    Public Shared ReadOnly Property DealerContact As DealerContact
        Get
            If _dealerContact Is Nothing Then _dealerContact = DAL.ApplicationContact.GetDealerContact()
            Return _dealerContact
        End Get
    End Property

    Public Shared ReadOnly Property AdditionalLicenses As LicenseList
        Get
            ' Created on first use like Licenses, but an empty list is never refreshed again here.
            If _additionalLicenses Is Nothing Then
                _additionalLicenses = New LicenseList(True)
                AddHandler _additionalLicenses.ChildPropertyChanged, AddressOf ItemWasChanged
                AddHandler _additionalLicenses.CollectionChanged, AddressOf CollectionWasChanged
            End If
            Return _additionalLicenses
        End Get
    End Property

    Public Shared ReadOnly Property TrialTimeLeft As Integer
        Get
            If Not BasicLicense Is Nothing Then
                ' Days is truncated toward zero, so 30 days and 23 hours counts as 30, which falls
                ' to the last branch and returns 0.
                If Now.Subtract(BasicLicense.DateCreated).Days > 30 Then
                    Return 0
                ElseIf 30 - Now.Subtract(BasicLicense.DateCreated).Days > 31 Then
                    If BasicLicense.IsRegistered = False Then
                        DAL.License.UpdateBasicLicenseCreateDate()
                    End If
                    Return 0
                Else
                    ' Remaining whole days. For example, creation 12 days ago returns 18, and a
                    ' date 1 day ahead returns 31.
                    Return 30 - Now.Subtract(BasicLicense.DateCreated).Days
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Caches the result of DatabaseTypeIsValid. Refresh and a successful Register clear the flag
    ''' so the check runs again.
    ''' </summary>
    Private Shared _dbTypeCheckRetrieved As Boolean = False
    Private Shared _dbTypeCheck As Boolean = False
    Public Shared ReadOnly Property DatabaseTypeIsValid As Boolean
        Get
            If _dbTypeCheckRetrieved = False Then
                ' The database is acceptable when a registered FullSQL license exists or the
                ' server is SQL Server Express.
                If IsLicensedFor(LicenseType.FullSQL) OrElse DAL.DatabaseMaintenance.IsSQLServerExpress() Then
                    _dbTypeCheck = True
                Else
                    _dbTypeCheck = False
                End If
                _dbTypeCheckRetrieved = True
            End If
            Return _dbTypeCheck
        End Get
    End Property

    Public Shared ReadOnly Property MachineKey As String
        Get
            ' Looks for a key in order: first the code stored in the database, then the config
            ' file (only while Basic is unregistered), and finally a newly generated key that is
            ' written back.
            If String.IsNullOrEmpty(_mkey) Then
                Try
                    ' A failure to read is only logged. The method then falls through to the other
                    ' sources.
                    _mkey = DAL.SoftwareRegistrationMetaData.GetRegistrationMachineCode()
                Catch ex As Exception
                    ErrorManagement.LogError($"Aurora registration is unable to retrieve the machine code: {ex.ToString()}")
                End Try


                If String.IsNullOrEmpty(_mkey) Then
                    ' A registered system never takes its key from the settings file. It goes
                    ' straight to generating one if the database has none.
                    If BasicLicense Is Nothing OrElse BasicLicense.IsRegistered = False Then
                        _mkey = GetMachineKeyFromConfig()
                    End If
                End If

                If String.IsNullOrEmpty(_mkey) Then
                    _mkey = GenerateMachineKey()
                    Try
                        ' An empty result from the update is treated as a failure and logged. The
                        ' generated key is still used for this process.
                        If DAL.SoftwareRegistrationMetaData.UpdateRegistrationMachineCode(_mkey) = String.Empty Then
                            ErrorManagement.LogError("Aurora failed to update machine code.")
                        End If
                    Catch ex As Exception
                        ErrorManagement.LogError($"Aurora failed to update machine code: {ex.ToString()}")
                    End Try
                End If
            End If

            Return _mkey
        End Get
    End Property

    Private Shared Function GenerateMachineKey() As String
        ' Seeded from the current tick count reduced below Integer.MaxValue, so two calls within
        ' the same tick produce the same sequence.
        Dim rng As New Random(CInt(DateTime.UtcNow.Ticks Mod Integer.MaxValue))
        ' Draws a number from 1 to 100000000, padded to at least eight digits.
        Dim num As String = Format(rng.Next(100000000) + 1, "00000000")

        Dim first As Integer = rng.Next(27) + 1
        Dim second As Integer = rng.Next(20) + 1
        ' Triples the last four digits. For example, "2345" becomes 7035.
        Dim num2 As Integer = CInt(num.Substring(num.Length - 4)) * 3
        Dim third As Integer = rng.Next(14) + 1

        Dim nameCount As Integer = Environment.MachineName.Length
        Dim fourth As Integer = rng.Next(27) + 1

        ' Joins the parts without padding, so the length varies. For example, first 5, digits
        ' "2345", second 12, 7035, third 3, and a machine name of 8 characters plus fourth 10 give
        ' "52345127035318".
        Return $"{first.ToString("d")}{num.Substring(num.Length - 4)}{second.ToString("d")}{num2.ToString()}{third.ToString("d")}{(nameCount + fourth).ToString("d")}"
    End Function

    Private Shared Function GetMachineKeyFromConfig() As String
        Dim settings As DAL.SQLServer = Nothing
        ' The settings file sits under the common application data folder. If it is missing, the
        ' method returns an empty string.
        If System.IO.File.Exists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valvivio\Aurora\serversettings.xml")) Then
            Dim x As New XmlSerializer(GetType(DAL.SQLServer))
            Using fs As New IO.FileStream(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valvivio\Aurora\serversettings.xml"), System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Try
                    ' An InvalidOperationException during deserialization leaves settings as
                    ' Nothing, so a malformed file also yields an empty string.
                    settings = TryCast(x.Deserialize(fs), DAL.SQLServer)
                Catch inv_Op_Ex As InvalidOperationException
                End Try

            End Using
        End If

        If settings IsNot Nothing Then Return settings.MachineKey

        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads _basic directly, not BasicLicense, so it stays False until something has loaded the
    ''' Basic license. The compare is case-sensitive, unlike IsCYVORIALicense and IsAmazonLicense.
    ''' </summary>
    Public Shared ReadOnly Property DealerDemoLicense As Boolean
        Get
            If Not _basic Is Nothing Then
                If _basic.LicenseValue = DemoLicenseValue Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Private Shared Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Any add, remove or reset in either list marks the registration state as modified.
    ''' </summary>
    Private Shared Sub CollectionWasChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        _wasModified = True
    End Sub


    Private Shared Sub ItemWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Refresh timestamps are ignored, so reloading data does not count as an edit.
        If e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Only the Master role may save. Validation runs first, and any error aborts the save with a
    ''' ValvivioValidationException.
    ''' </summary>
    Public Shared Sub Save()


        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New Security.SecurityException
        End If

        Dim validationErrors As New List(Of ValvivioValidationError)

        ' Validate restores _wasModified, so a failed save leaves the modified flag exactly as it
        ' was.
        If Not Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If

        Dim sucsess As Boolean = False
        ' When the database is flagged unreachable, nothing is written and sucsess stays False. No
        ' exception is raised, and the in-memory edits stay pending.
        If DAL.DbExtensions.DatabaseState.CanConnect Then

            Try
                'Get connection from the DAL Common Connect method which will set
                'the user and password if required
                Using conn As DbConnection = DAL.Common.GetNewConnectionNoSQLServerCheck()
                    conn.Open()
                    ' All four holders are written in one transaction, so either every part
                    ' commits or none does.
                    Using trn As DbTransaction = conn.BeginTransaction()
                        Try
                            If Not _customerContact Is Nothing Then
                                _customerContact.Save(trn)
                            End If

                            If Not _dealerContact Is Nothing Then
                                _dealerContact.Save(trn)
                            End If

                            If Not _licenses Is Nothing Then
                                _licenses.Save(trn)
                            End If

                            If Not _additionalLicenses Is Nothing Then
                                _additionalLicenses.Save(trn)
                            End If

                            ' Commit runs only when every Save above has returned. Any exception
                            ' before this point rolls the whole transaction back.
                            trn.Commit()
                            sucsess = True
                        Catch ex As DBConcurrencyException
                            trn.Rollback()
                            ' A concurrency conflict is rethrown as ValvivioConcurrencyException.
                            ' The in-memory changes are kept so the caller can refresh or reject
                            ' them.
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ' A SqlException thrown inside the transaction also passes through
                            ' here. It is logged and rolled back, then rethrown to the outer
                            ' handler.
                            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            trn.Rollback()
                            Throw ex
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ' Marks the database as unreachable and returns quietly. Later calls to Licenses,
                ' Save and Register then skip their database work until something sets CanConnect
                ' again.
                ErrorManagement.LogError(ex.ToString())
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
        End If

        ' Changes are accepted on all four parts before any of them is reloaded from the database.
        If sucsess Then
            If Not _customerContact Is Nothing Then
                _customerContact.AcceptChanges()
            End If

            If Not _dealerContact Is Nothing Then
                _dealerContact.AcceptChanges()
            End If

            If Not _licenses Is Nothing Then
                _licenses.AcceptChanges()
            End If

            If Not _additionalLicenses Is Nothing Then
                _additionalLicenses.AcceptChanges()
            End If


            If Not _customerContact Is Nothing Then
                _customerContact.Refresh()
            End If

            If Not _dealerContact Is Nothing Then
                _dealerContact.Refresh()
            End If

            If Not _licenses Is Nothing Then
                _licenses.Refresh()
            End If

            If Not _additionalLicenses Is Nothing Then
                _additionalLicenses.Refresh()
            End If
            ' Cleared last, after the refreshes, so any change notifications raised while
            ' reloading don't leave the flag set.
            _wasModified = False
        End If
    End Sub

    Public Shared Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Try

            ' Reloading raises change notifications, so the flag is saved here and restored
            ' afterwards. keepChanges is passed to every part unchanged.
            Dim reSetWasModified As Boolean = _wasModified

            If Not _customerContact Is Nothing Then
                _customerContact.Refresh(keepChanges)
            End If

            If Not _dealerContact Is Nothing Then
                _dealerContact.Refresh(keepChanges)
            End If

            If Not _licenses Is Nothing Then
                _licenses.Refresh(keepChanges)
            End If

            If Not _additionalLicenses Is Nothing Then
                _additionalLicenses.Refresh(keepChanges)
            End If
            ' Clears the cached database-type checks so the next DatabaseTypeIsValid read sees
            ' reloaded licenses.
            _dbTypeCheckRetrieved = False
            DAL.Common._dbTypeCheckRetrieved = False
            ' If a lost-connection exception is caught, this restore is skipped, and the flag may
            ' then have been changed by the parts that did reload.
            _wasModified = reSetWasModified
        Catch ex As ValvivioDatabaseConnectionLostException
            'Nothing to do here
        End Try
    End Sub

    ''' <summary>
    ''' Discards pending edits on every loaded part and clears the modified flag. Parts never loaded
    ''' are left alone.
    ''' </summary>
    Public Shared Sub RejectChanges()
        If Not _customerContact Is Nothing Then
            _customerContact.RejectChanges()
        End If

        If Not _dealerContact Is Nothing Then
            _dealerContact.RejectChanges()
        End If

        If Not _licenses Is Nothing Then
            _licenses.RejectChanges()
        End If

        If Not _additionalLicenses Is Nothing Then
            _additionalLicenses.RejectChanges()
        End If
        _wasModified = False
    End Sub

    Public Shared Sub Register()
        Throw New NotImplementedException("This method is not implemented: please use the Register method that takes a list of Valvivio Validation Errors")
    End Sub

    ''' <summary>
    ''' Runs each part's own validation into the shared list, in this order: licenses, additional
    ''' licenses, customer, dealer. It returns True only when the list ends up empty.
    ''' </summary>
    Public Shared Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim changeOccured As Boolean = _wasModified
        ' With Nothing, a local list collects the errors, so the return value still reflects them.
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        If Not _licenses Is Nothing Then
            _licenses.Validate(validationErrors)
        End If

        If Not _additionalLicenses Is Nothing Then
            _additionalLicenses.Validate(validationErrors)
        End If

        If Not _customerContact Is Nothing Then
            _customerContact.Validate(validationErrors)
        End If

        If Not _dealerContact Is Nothing Then
            _dealerContact.Validate(validationErrors)
        End If
        ' Restores the flag so that any notifications raised while validating don't mark the data
        ' as modified.
        _wasModified = changeOccured
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' A stricter form of Validate used before registering. It checks license registration rules,
    ''' optionally checks for unlock codes, and checks that Enterprise lockout licenses cover every
    ''' panel.
    ''' </summary>
    Public Shared Function ValidateForRegistration(ByVal validationErrors As List(Of ValvivioValidationError), checkforUnlocks As Boolean) As Boolean
        Dim changeOccured As Boolean = _wasModified
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        If Not _licenses Is Nothing Then
            _licenses.ValidateForRegistration(validationErrors)
        End If

        If Not _additionalLicenses Is Nothing Then
            _additionalLicenses.ValidateForRegistration(validationErrors)
        End If


        ' A license needs attention if it is unregistered or carries an unlock code. For example,
        ' two unregistered licenses, neither with a code, add a NoLicenseUnlocksProvided error.
        ' Give one of them a code and the error goes away.
        If checkforUnlocks Then
            Dim requiresUnlock As List(Of License) = Nothing
            If Not _additionalLicenses Is Nothing Then
                requiresUnlock = New List(Of License)(From l In _additionalLicenses
                                               Where (l.IsRegistered = False) Or
                                                      (Not String.IsNullOrEmpty(l.UnlockCode)))
            Else
                requiresUnlock = New List(Of License)
            End If
            If Not _licenses Is Nothing Then
                requiresUnlock.AddRange(From l In _licenses Where (l.IsRegistered = False) Or (Not String.IsNullOrEmpty(l.UnlockCode)))
            End If

            If requiresUnlock.Count > 0 Then
                ' The error is added only when none of those licenses has an unlock code.
                If (From l In requiresUnlock Where Not String.IsNullOrEmpty(l.UnlockCode)).Count = 0 Then
                    validationErrors.Add(New ValvivioValidationError(Licenses, {"Items"},
                                                        Utils.GetDataValidationResource("NoLicenseUnlocksProvided")))
                End If
            End If
        End If

        If Not _customerContact Is Nothing Then
            _customerContact.Validate(validationErrors)
        End If

        If Not _dealerContact Is Nothing Then
            _dealerContact.Validate(validationErrors)
        End If

        Dim additionallicToRegister As IEnumerable(Of License)
        Dim numberOfPanels As Integer
        Dim numberOfLicenses As Integer
        If Not _additionalLicenses Is Nothing Then
            ' Candidates are Enterprise client packs that have a license body and are either
            ' registered or carry an unlock code.
            additionallicToRegister = From adl In _additionalLicenses
                                        Where (adl.Type = LicenseType.EnterpriseSingleClient Or adl.Type = LicenseType.EnterpriseFivePackClient Or adl.Type = LicenseType.EnterpriseTenPackClient) _
                                        And Not String.IsNullOrEmpty(adl.LicenseBody) And (Not String.IsNullOrEmpty(adl.UnlockCode) Or adl.IsRegistered)
                                        Select adl

            If additionallicToRegister.Count > 0 Then
                ' The panel count is checked only when none of the candidates is registered yet.
                If (From l In additionallicToRegister Where l.IsRegistered).FirstOrDefault Is Nothing Then
                    'check to see if there is enough licenses for the number of panels in the system
                    numberOfPanels = DAL.Panel.NumberOfExistingValvivioPanels()
                    ' A negative count means the panel number could not be read. This throws
                    ' instead of adding a validation error.
                    If numberOfPanels < 0 Then
                        Throw New IndexOutOfRangeException("Unable to retrieve the number of panels in the system")
                    End If
                    numberOfLicenses = 0
                    ' Adds 1, 5 or 10 per pack. For example, one five-pack plus one single gives
                    ' 6, which against 7 panels adds NotEnoughLockoutLicenses, while 6 panels
                    ' passes.
                    For Each item In additionallicToRegister
                        Select Case item.Type
                            Case LicenseType.EnterpriseSingleClient
                                numberOfLicenses += 1
                            Case LicenseType.EnterpriseFivePackClient
                                numberOfLicenses += 5
                            Case LicenseType.EnterpriseTenPackClient
                                numberOfLicenses += 10
                        End Select
                    Next
                    If numberOfLicenses < numberOfPanels Then
                        validationErrors.Add(New ValvivioValidationError(AdditionalLicenses, {"Items"},
                                                        Utils.GetDataValidationResource("NotEnoughLockoutLicenses")))
                    End If
                End If
            End If
        End If

        ' Restores the modified flag for the same reason as in Validate.
        _wasModified = changeOccured
        Return validationErrors.Count = 0
    End Function
    Public Shared Function ExportRegistration() As String
        Dim validationErrors As New List(Of ValvivioValidationError)
        ' Validates without the unlock check, because an exported request has no unlock codes yet.
        ' A Basic license without a body adds its own error before the exception is thrown.
        If Not ValidateForRegistration(validationErrors, False) OrElse String.IsNullOrEmpty(BasicLicense.LicenseBody) Then

            If String.IsNullOrEmpty(BasicLicense.LicenseBody) Then
                validationErrors.Add(New ValvivioValidationError(BasicLicense, New List(Of String), Utils.GetDataValidationResource("BasicLicenseRequiredForRegistration")))
            End If

            Throw New ValvivioValidationException(validationErrors)
        End If

        ' Builds the payload with the current MachineKey and returns it as JSON for offline
        ' submission.
        Dim extendedRegistrationData As Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration = GetExtendedRegistration(MachineKey)
        Return extendedRegistrationData.ToJSON

    End Function

    ''' <summary>
    ''' Declared without a return type, so callers receive the ExtendedRegistration as Object. It
    ''' starts from the stored registration data, or from a new object when none is stored, and
    ''' fills in fresh machine, license and contact details.
    ''' </summary>
    Private Shared Function GetExtendedRegistration(machineKeyValue As String)

        Dim seedOb As New Registration.PublicRegistration.Client.NetFramework.UnlockKeySeedValue With {.SeedName = "MachineKey", .Value = machineKeyValue}

        Dim extendedRegistrationData As Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration = DAL.SoftwareRegistrationMetaData.GetSoftwareExtendedRegistrationData
        If extendedRegistrationData Is Nothing Then
            extendedRegistrationData = New Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration
        End If

        If extendedRegistrationData.Registration Is Nothing Then
            extendedRegistrationData.Registration = New Registration.PublicRegistration.Client.NetFramework.Registration
        End If

        ' Clears any earlier signing response so it is not sent back to the service.
        extendedRegistrationData.CertificateSigningResponse = Nothing

        Dim os As String = RuntimeInformation.OSDescription
        extendedRegistrationData.Registration.OperatingSystemId = Nothing
        ' The first matching substring wins. An OS description that matches none of these leaves
        ' OperatingSystemId as Nothing.
        If os.Contains("Windows 7") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.Windows7Professional
        ElseIf os.Contains("Windows 8") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.Windows8ProfessionalOrEnterprise
        ElseIf os.Contains("Windows 10") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.Windows10ProfessionalOrEnterprise
        ElseIf os.Contains("Windows 11") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.Windows11Professional
        ElseIf os.Contains("2008") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.WindowsServer2008
        ElseIf os.Contains("2012") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.WindowsServer2012R2
        ElseIf os.Contains("2016") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.WindowsServer2016
        ElseIf os.Contains("2019") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.WindowsServer2019
        ElseIf os.Contains("2022") Then
            extendedRegistrationData.Registration.OperatingSystemId = RegistrationOperatingSystem.WindowsServer2022
        End If

        ' Replaces any earlier seeds, so the request carries only the current machine key.
        extendedRegistrationData.Registration.UnlockSeeds = New List(Of Registration.PublicRegistration.Client.NetFramework.UnlockKeySeedValue)
        extendedRegistrationData.Registration.UnlockSeeds.Add(seedOb)

        'Retrieve the serial numbers out of the licenses
        Dim serialNumbers As New List(Of Registration.PublicRegistration.Client.NetFramework.SerialNumberRegistration)
        If Not _licenses Is Nothing Then
            ' Every main license that has a body is sent, whether or not it is already registered.
            For Each lic In From l In _licenses Where Not String.IsNullOrEmpty(l.LicenseBody)
                serialNumbers.Add(lic.ToSerialNumberRegistration())
            Next
        End If

        If Not _additionalLicenses Is Nothing Then
            ' Additional licenses with a body are sent only while unregistered, unless the
            ' registration has no Id yet (null or Guid.Empty). In that case every one with a body
            ' is sent.
            Dim allToReg = From adl In _additionalLicenses
                           Where Not String.IsNullOrEmpty(adl.LicenseBody) AndAlso
                            (Not adl.IsRegistered OrElse
                            extendedRegistrationData.Registration.Id.GetValueOrDefault() = Guid.Empty)

            For Each al In allToReg
                serialNumbers.Add(al.ToSerialNumberRegistration())
            Next
        End If


        extendedRegistrationData.Registration.SerialNumbers = serialNumbers

        'Load the customer contact info
        Dim customerRegistrantId As Guid? = extendedRegistrationData.Registrant?.Id
        ' The service Ids of the earlier registrant are read before the registrant is replaced, so
        ' they can be copied onto the new one below.
        Dim customerRegistrantContactID As Guid? = extendedRegistrationData.Registrant?.ContactID
        Dim customerRegistrantAddressID As Guid? = extendedRegistrationData.Registrant?.AddressID


        ' Rebuilds the registrant from the customer contact, which drops the previous Ids until
        ' they are restored below.
        extendedRegistrationData.Registrant = CustomerContact.ToOnlineRegistrationServiceRegistrant

        'Load the dealer contact info
        'NB: the dealer contact info is only added to the reg form no storing of the info for reuse is done by the service
        Dim dealerInfo As Registration.PublicRegistration.Client.NetFramework.Contact = DealerContact.ToOnlineRegistrationServiceContact
        If Not extendedRegistrationData.Registration Is Nothing AndAlso Not dealerInfo Is Nothing Then
            extendedRegistrationData.Registrant.DealerName = dealerInfo.Name
        End If

        'Set the contact Ids
        If Not extendedRegistrationData.Registrant Is Nothing Then
            ' A missing Id becomes Guid.Empty, so the Id fields are always set to a value.
            customerRegistrantId = If(customerRegistrantId, Guid.Empty)
            extendedRegistrationData.Registrant.Id = customerRegistrantId
        End If

        If Not extendedRegistrationData.Registrant Is Nothing Then
            customerRegistrantContactID = If(customerRegistrantContactID, Guid.Empty)
            extendedRegistrationData.Registrant.ContactID = customerRegistrantContactID
            If Not extendedRegistrationData.Registrant.Contact Is Nothing Then
                extendedRegistrationData.Registrant.Contact.Id = customerRegistrantContactID
            End If
        End If

        If Not extendedRegistrationData.Registrant Is Nothing Then
            customerRegistrantAddressID = If(customerRegistrantAddressID, Guid.Empty)
            extendedRegistrationData.Registrant.AddressID = customerRegistrantAddressID
            If Not extendedRegistrationData.Registrant.Address Is Nothing Then
                extendedRegistrationData.Registrant.Address.Id = customerRegistrantAddressID
            End If
        End If

        Return extendedRegistrationData
    End Function

    ''' <summary>
    ''' Applies a service response, either from a completion file or from the online call. It checks
    ''' the response against the local licenses, updates them from the returned serials, and
    ''' finishes with Register without saving first.
    ''' </summary>
    Private Shared Function CompleteExtendedRegistration(result As Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration, validationErrors As List(Of ValvivioValidationError)) As SoftwareTypeRegistered
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not (Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Or Threading.Thread.CurrentPrincipal.IsInRole("Master")) Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        Dim retVal As SoftwareTypeRegistered = SoftwareTypeRegistered.NoLicenseRegistered

        Dim errText As New System.Text.StringBuilder

        ' Proceeds only when there is a response with a Registration and an empty or missing
        ' Errors collection. Otherwise only the error-text block below runs.
        If Not result Is Nothing AndAlso
            Not result.Registration Is Nothing AndAlso
            (result.Registration.Errors Is Nothing OrElse Not result.Registration.Errors.Any) Then

            If String.IsNullOrEmpty(result.Registration.Error) Then

                Dim frValid As Boolean = False
                'check that there is a lic that matches the machine key
                Dim toUnlock As List(Of License) = (From aurL In Licenses Where Not String.IsNullOrEmpty(aurL.LicenseBody)).ToList
                ' With no local license bodies, the response must carry a non-null but empty
                ' serial list to count as valid.
                If toUnlock.Any = False AndAlso Not result.Registration.SerialNumbers Is Nothing AndAlso Not result.Registration.SerialNumbers.Any Then
                    frValid = True
                End If
                ' Every local license with a body must match a returned serial exactly. For
                ' example, local A and B against returned A, B and C is valid, while returned A
                ' alone is not.
                If toUnlock.Any AndAlso Not result.Registration.SerialNumbers Is Nothing AndAlso toUnlock.All(Function(aurL) result.Registration.SerialNumbers.Any(Function(rsn) rsn.SerialNumber = aurL.LicenseValue)) Then
                    frValid = True
                End If
                ' CompleteRegistration catches this ArgumentException and turns it into a
                ' RegistrationImportFailed error.
                If Not frValid Then
                    Throw New ArgumentException(Utils.GetDataValidationResource("RegistrationFileNotValidForSystem"))
                End If

                'update the meta data to refect that it has been submitted
                DAL.SoftwareRegistrationMetaData.Update(result)

                ' A response without serials leaves the licenses as they are and reports
                ' LicensesReregistered.
                If result.Registration.SerialNumbers IsNot Nothing AndAlso result.Registration.SerialNumbers.Any Then
                    'check if basicLic is registered
                    If BasicLicense.IsRegistered = False Then
                        ' update Basic License according to serial no 1

                        Dim rigesSn As Registration.PublicRegistration.Client.NetFramework.SerialNumberRegistration = result.Registration.SerialNumbers.FirstOrDefault(Function(rsn) rsn.SerialNumber = BasicLicense.LicenseValue)

                        ' The matching serial is taken from the returned list; when none matches,
                        ' the FirstOrDefault result is passed on unchanged.
                        BasicLicense.SetFromSerialNumberRegistration(rigesSn, validationErrors)
                    End If

                    ' Errors from the per-serial updates are held apart so that Register's own
                    ' count check sees only the earlier errors. They are appended after Register
                    ' returns.
                    Dim validationErrorsTemp As New List(Of ValvivioValidationError)
                    'reg the rest
                    For Each rsn In result.Registration.SerialNumbers
                        ' Looks in the main list first and then in the additional list, matching
                        ' case-insensitively. Serials that match nothing are skipped.
                        Dim l As License = _licenses.FirstOrDefault(Function(x) String.Compare(x.LicenseValue, rsn.SerialNumber, True) = 0)
                        If l Is Nothing Then
                            l = _additionalLicenses.FirstOrDefault(Function(x) String.Compare(x.LicenseValue, rsn.SerialNumber, True) = 0)
                        End If

                        If Not l Is Nothing Then
                            l.SetFromSerialNumberRegistration(rsn, validationErrorsTemp)
                        End If
                    Next

                    'set contact params...
                    _customerContact.FromOnlineRegistrationServiceRegistrant(result.Registrant)

                    'register basic
                    'rturn the response
                    retVal = Register(validationErrors, False)

                    ' Adds the deferred per-serial errors to the caller's list.
                    For Each err As ValvivioValidationError In validationErrorsTemp
                        validationErrors.Add(err)
                    Next
                Else
                    retVal = SoftwareTypeRegistered.LicensesReregistered
                End If

            End If
        End If
        ' Each message in the response's Errors collection goes on its own line. Together they
        ' form a single validation error against Licenses.
        If Not result Is Nothing AndAlso Not result.Registration Is Nothing AndAlso Not result.Registration.Errors Is Nothing AndAlso result.Registration.Errors.Any Then
            'fetch the error messages

            For Each err As String In result.Registration.Errors.Values
                errText.AppendLine(err)
            Next


        End If

        If errText.Length > 0 Then
            validationErrors.Add(New ValvivioValidationError(Licenses, {}, errText.ToString))
        End If

        Return retVal
    End Function


    ''' <summary>
    ''' Parses a registration completion file and applies it. Any failure is logged, becomes a
    ''' RegistrationImportFailed error, and returns NoLicenseRegistered.
    ''' </summary>
    Public Shared Function CompleteRegistration(fileContent As Byte(), validationErrors As List(Of ValvivioValidationError)) As SoftwareTypeRegistered
        Dim retVal As SoftwareTypeRegistered = SoftwareTypeRegistered.NoLicenseRegistered
        Try
            Dim result As Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration = Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration.GetExtendedRegistration(fileContent)
            ' A file that parses to Nothing returns NoLicenseRegistered without adding any error.
            If Not result Is Nothing Then
                If validationErrors Is Nothing Then
                    validationErrors = New List(Of ValvivioValidationError)
                End If

                Try
                    retVal = CompleteExtendedRegistration(result, validationErrors)
                Catch ex As ArgumentException
                    ErrorManagement.LogException("Unable to to complete the registration using the registration completion file. ", ex)
                    validationErrors.Add(New ValvivioValidationError(Licenses, Nothing, Utils.GetDataValidationResource("RegistrationImportFailed")))
                End Try

            End If
        Catch ex As Exception
            ErrorManagement.LogException("Unable to to complete the registration using the registration completion file. ", ex)
            validationErrors.Add(New ValvivioValidationError(Licenses, Nothing, Utils.GetDataValidationResource("RegistrationImportFailed")))
            retVal = SoftwareTypeRegistered.NoLicenseRegistered
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Reads a license file and hands it to CompleteLicensesImport. Any exception here becomes a
    ''' LicenseImportErrorFile error and returns False.
    ''' </summary>
    Public Shared Function ImportLicenses(fileContent As Byte(), validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim retVal As Boolean = False
        Try
            Dim result As LicenseFile = LicenseFile.GetLicenseFile(fileContent)
            ' A missing expiration date defaults to DateTime.MinValue, so the file is rejected. An
            ' expiration date earlier than the current UTC time is rejected too.
            If Not result Is Nothing AndAlso result.ExpirationDate.GetValueOrDefault() >= DateTime.UtcNow Then

                If validationErrors Is Nothing Then
                    validationErrors = New List(Of ValvivioValidationError)
                End If

                retVal = CBool(CompleteLicensesImport(result, validationErrors))
            Else
                validationErrors.Add(New ValvivioValidationError(Licenses, Nothing, Utils.GetDataValidationResource("LicenseImportErrorFile")))
            End If
        Catch ex As ArgumentException
            ErrorManagement.LogException("Unable to import registration completion file. ", ex)
            validationErrors.Add(New ValvivioValidationError(Licenses, Nothing, Utils.GetDataValidationResource("LicenseImportErrorFile")))
            retVal = False
        Catch ex As Exception
            ErrorManagement.LogException("Unable to import registration completion file. ", ex)
            validationErrors.Add(New ValvivioValidationError(Licenses, Nothing, Utils.GetDataValidationResource("LicenseImportErrorFile")))
            retVal = False
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns the Boolean as Object, which ImportLicenses
    ''' converts with CBool. The Basic and Enterprise licenses are imported first, then every entry
    ''' in the file is processed.
    ''' </summary>
    Public Shared Function CompleteLicensesImport(licenseFile As LicenseFile, validationErrors As List(Of ValvivioValidationError))
        Dim retVal As Boolean = False
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' A file with a null or empty license list adds LicenseImportErrorFileEmpty and returns
        ' False.
        If Not licenseFile.Licenses Is Nothing AndAlso licenseFile.Licenses.Any Then
            Dim BasicLicID = License.GetLicenseID(LicenseType.Basic)
            Dim EnterpriseLicID = License.GetLicenseID(LicenseType.Enterprise)
            Dim retbasic = licenseFile.Licenses.Where(Function(l) l.LicenseID = BasicLicID).FirstOrDefault()
            Dim retEnterPrise = licenseFile.Licenses.Where(Function(l) l.LicenseID = EnterpriseLicID).FirstOrDefault()
            ' Any ArgumentException while importing Basic or Enterprise stops the import at once
            ' and returns False.
            If Not retbasic Is Nothing Then
                Try
                    retVal = ImportBasicType(LicenseType.Basic, retbasic, validationErrors)
                Catch ex As ArgumentException
                    validationErrors.Add(New ValvivioValidationError(retbasic, {"LicenseBody"}, ex.Message))
                    Return False
                End Try
            End If

            If Not retEnterPrise Is Nothing Then
                Try
                    retVal = ImportBasicType(LicenseType.Enterprise, retEnterPrise, validationErrors)
                Catch ex As ArgumentException
                    validationErrors.Add(New ValvivioValidationError(retEnterPrise, {"LicenseBody"}, ex.Message))
                    Return False
                End Try
            End If

            ' Basic and Enterprise entries come up again in this loop and pass through
            ' ImportBasicType a second time.
            For Each lic As Registration.PublicRegistration.Client.NetFramework.ImportLicense In licenseFile.Licenses
                'if its a basic type we maybe need to add it
                If License.CheckLicenseSupport(lic.LicenseID) Then
                    ' Only IDs that pass the support check reach this point. Their type decides
                    ' whether they update an existing license or add a new one.
                    Dim licType As LicenseType? = License.GetLicenseType(lic.LicenseID)
                    Select Case licType
                        Case LicenseType.Basic, LicenseType.Enterprise, LicenseType.Activation, LicenseType.ActiveDirectory, LicenseType.CardScanning, LicenseType.EnhancedLockdown, LicenseType.FullSQL, LicenseType.Intrusion, LicenseType.ReverseNetwork, LicenseType.Video, LicenseType.Web
                            Try
                                Dim importedBasic As Boolean = ImportBasicType(licType.Value, lic, validationErrors)
                                ' Works as retVal AndAlso importedBasic, so once retVal is False
                                ' it stays False.
                                retVal = If(retVal = False, False, importedBasic)
                            Catch ex As ArgumentException
                                validationErrors.Add(New ValvivioValidationError(lic, {"LicenseBody"}, ex.Message))
                                ' An ArgumentException ends the loop, and later entries in the
                                ' file are not processed.
                                Exit For
                            End Try
                        ' Pack and module types are added to the additional list. Their errors are
                        ' recorded without stopping the loop.
                        Case LicenseType.EnterpriseSingleClient, LicenseType.EnterpriseFivePackClient, LicenseType.EnterpriseTenPackClient, LicenseType.ReverseNetworkSingleClient, LicenseType.ReverseNetworkFivePackClient, LicenseType.ReverseNetworkTenPackClient, LicenseType.ActivationPlus, LicenseType.ValvivioWebsiteModule, LicenseType.VideoModule
                            Dim importedAdditional As Boolean = ImportAdditionalType(licType.Value, lic, validationErrors)
                            retVal = If(retVal = False, False, importedAdditional)
                        ' A type that is recognized but not in either group adds a not-supported
                        ' error and the loop continues.
                        Case Else
                            validationErrors.Add(New ValvivioValidationError(lic, {"LicenseBody"}, String.Format(Utils.GetDataValidationResource("LicenseImportErrorTypeNotSupproted"), lic.SerialNumber)))
                    End Select
                Else
                    validationErrors.Add(New ValvivioValidationError(lic, {"LicenseBody"}, String.Format(Utils.GetDataValidationResource("LicenseImportErrorTypeNotSupproted"), lic.SerialNumber)))
                End If
            Next
        Else
            ' The error is attached to the main license list itself.
            validationErrors.Add(New ValvivioValidationError(_licenses, Nothing, Utils.GetDataValidationResource("LicenseImportErrorFileEmpty")))
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Updates the single main license of the given type with the imported serial. A type with no
    ''' existing license adds a missing-type error and returns False.
    ''' </summary>
    Private Shared Function ImportBasicType(lTypeE As LicenseType, l As Registration.PublicRegistration.Client.NetFramework.ImportLicense, validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim result As Boolean = False
        Dim existingL As License = Nothing

        existingL = (From el In _licenses Where el.Type = lTypeE).FirstOrDefault()

        If Not existingL Is Nothing Then
            ' The comparison ignores case. When the serial is already present, nothing changes and
            ' the method returns False.
            If Not String.Equals(existingL.LicenseValue, l.SerialNumber, StringComparison.CurrentCultureIgnoreCase) Then
                ' Only an unregistered license can take a new serial. The LicenseBody setter may
                ' reject it with a ValidationException, which is recorded and returns False.
                If existingL.IsRegistered = False Then
                    Try
                        existingL.LicenseBody = l.SerialNumber
                        result = True

                    Catch ex As ComponentModel.DataAnnotations.ValidationException
                        validationErrors.Add(New ValvivioValidationError(l, {"LicenseBody"}, ex.Message))
                    End Try
                Else
                    ' A registered license with a different serial aborts the import.
                    ' CompleteLicensesImport catches this and reports it against the entry.
                    Throw New ArgumentException(String.Format(Utils.GetDataValidationResource("LicenseImportErrorBasicLicense")))
                End If
            End If
        Else
            validationErrors.Add(New ValvivioValidationError(l, {"LicenseBody"}, String.Format(Utils.GetDataValidationResource("LicenseImprtErrorBasicTypeMissing"), l.SerialNumber)))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds a new additional license unless one of the same type already has this exact serial (a
    ''' case-sensitive match). A duplicate returns False without any error.
    ''' </summary>
    Private Shared Function ImportAdditionalType(lTypeE As LicenseType, l As Registration.PublicRegistration.Client.NetFramework.ImportLicense, validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim result As Boolean = False
        Dim newAL As License = Nothing
        If (New List(Of License)(From al In _additionalLicenses Select al Where al.Type = lTypeE)).FirstOrDefault(Function(al) al.LicenseValue = l.SerialNumber) Is Nothing Then

            Try
                ' Create adds the license to the list before its body is set, so a body rejected
                ' below still leaves the new entry in the list.
                newAL = _additionalLicenses.Create(lTypeE)
                newAL.LicenseBody = l.SerialNumber
                result = True

            Catch ex As ComponentModel.DataAnnotations.ValidationException
                validationErrors.Add(New ValvivioValidationError(l, {"LicenseBody"}, ex.Message))
            End Try
        End If
        Return result
    End Function
    ''' <summary>
    ''' Public entry point. It saves pending changes before registering.
    ''' </summary>
    Public Shared Function Register(validationErrors As List(Of ValvivioValidationError)) As SoftwareTypeRegistered
        Return Register(validationErrors, True)
    End Function

    ''' <summary>
    ''' Registers the licenses and contacts in one transaction against MachineKey. The return value
    ''' says whether main licenses, additional licenses, or both became registered.
    ''' </summary>
    Private Shared Function Register(validationErrors As List(Of ValvivioValidationError), saveChanges As Boolean) As SoftwareTypeRegistered
        Dim regResult As SoftwareTypeRegistered = SoftwareTypeRegistered.NoLicenseRegistered

        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not (Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Or Threading.Thread.CurrentPrincipal.IsInRole("Master")) Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If

        Dim sucsess As Boolean = False


        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' Save requires the Master role, so this step throws SecurityException for an
        ' Administrator whenever saveChanges is set and no errors are pending.
        If saveChanges AndAlso validationErrors.Count = 0 Then
            Save()
        End If

        ' Checks with unlock codes required. Any error, including ones passed in by the caller,
        ' blocks the database step below.
        ValidateForRegistration(validationErrors, True)

        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso validationErrors.Count = 0 Then

            Try
                'Get connection from the DAL Common Connect method which will set
                'the user and password if required
                Using conn As DbConnection = DAL.Common.GetNewConnectionNoSQLServerCheck()
                    conn.Open()
                    Using trn As DbTransaction = conn.BeginTransaction()
                        Try

                            If Not _licenses Is Nothing Then
                                ' Counts registered licenses without a pending unlock code, to
                                ' tell afterwards whether anything new was registered.
                                Dim licRegCount = (From l In _licenses Where l.IsRegistered = True And String.IsNullOrEmpty(l.UnlockCode)).Count()
                                _licenses.Register(MachineKey, validationErrors, Nothing, trn)
                                Dim numRegistered = (From l In _licenses Where l.IsRegistered = True).Count()

                                ' True whenever any main license is registered after the call,
                                ' even if none is new. For example, 1 before and 3 after gives
                                ' ModuleLicense.
                                sucsess = numRegistered > 0
                                If numRegistered > licRegCount Then
                                    regResult = SoftwareTypeRegistered.ModuleLicense
                                End If
                            End If

                            ' Additional licenses are registered only once Basic is registered.
                            ' The Enterprise lockout licenses can then claim the panel IDs that
                            ' are still unclaimed.
                            If Not _additionalLicenses Is Nothing AndAlso BasicLicense.IsRegistered Then

                                Dim licRegCount = (From l In _additionalLicenses Where l.IsRegistered = True And String.IsNullOrEmpty(l.UnlockCode)).Count()
                                Dim toRegister = From adl In _additionalLicenses
                                                 Where (adl.Type = LicenseType.EnterpriseSingleClient Or adl.Type = LicenseType.EnterpriseFivePackClient Or adl.Type = LicenseType.EnterpriseTenPackClient) _
                                                And Not String.IsNullOrEmpty(adl.LicenseBody) And Not String.IsNullOrEmpty(adl.UnlockCode)
                                                Select adl

                                _additionalLicenses.Register(MachineKey, validationErrors, DAL.Panel.UnclaimedEnterpriseLockoutPanelIDs(trn), trn)

                                Dim numRegistered = (From l In _additionalLicenses Where l.IsRegistered = True).Count()
                                ' Any increase in registered additional licenses counts as
                                ' success. If main licenses also rose, both kinds are reported
                                ' together.
                                If numRegistered > licRegCount Then
                                    sucsess = True
                                    If regResult = SoftwareTypeRegistered.ModuleLicense Then
                                        regResult = SoftwareTypeRegistered.ModuleAndAdditionalLicense
                                    Else
                                        regResult = SoftwareTypeRegistered.AdditionalLicense
                                    End If
                                End If
                            End If

                            ' Contacts are written only when some license is registered, and
                            ' inside the same transaction.
                            If sucsess Then
                                If Not _customerContact Is Nothing Then
                                    _customerContact.Register(trn)
                                End If

                                If Not _dealerContact Is Nothing Then
                                    _dealerContact.Register(trn)
                                End If
                            End If

                            ' Errors added by either list's Register roll back everything and
                            ' report NoLicenseRegistered.
                            If validationErrors.Count = 0 Then
                                trn.Commit()
                                If regResult <> SoftwareTypeRegistered.NoLicenseRegistered Then
                                    ' After a committed registration, the key is cleared both in
                                    ' memory and in the database, so MachineKey generates a new
                                    ' one next time. A failure to clear the database copy is only
                                    ' logged.
                                    _mkey = String.Empty
                                    Try
                                        DAL.SoftwareRegistrationMetaData.ClearRegistrationMachineCode()
                                    Catch ex As Exception
                                        ErrorManagement.LogError($"Aurora: machine key failed to clear {ex.ToString()}")
                                    End Try
                                End If
                            Else
                                trn.Rollback()
                                regResult = SoftwareTypeRegistered.NoLicenseRegistered
                            End If
                        Catch ex As DBConcurrencyException
                            ' Rolls back, then discards every in-memory change so the objects
                            ' match the database again, and throws ValvivioConcurrencyException.
                            trn.Rollback()
                            'Refrsh the licenses since we cannot assume that the object whose concurrecy check failed has the re-reg flag set 
                            If Not _additionalLicenses Is Nothing Then
                                _additionalLicenses.RejectChanges()
                            End If
                            If Not _licenses Is Nothing Then
                                _licenses.RejectChanges()
                            End If

                            If Not _customerContact Is Nothing Then
                                _customerContact.RejectChanges()
                            End If
                            If Not _dealerContact Is Nothing Then
                                _dealerContact.RejectChanges()
                            End If
                            regResult = SoftwareTypeRegistered.NoLicenseRegistered
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            trn.Rollback()
                            regResult = SoftwareTypeRegistered.NoLicenseRegistered
                            Throw ex
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ' Same handling as in Save: the database is marked unreachable and
                ' NoLicenseRegistered is returned without throwing.
                ErrorManagement.LogError(ex.ToString())
                DAL.DbExtensions.DatabaseState.CanConnect = False
                regResult = SoftwareTypeRegistered.NoLicenseRegistered
                Return regResult
            End Try

        End If

        If sucsess Then
            ' A newly registered FullSQL license can change the database-type result, so both
            ' caches are cleared.
            _dbTypeCheckRetrieved = False
            DAL.Common._dbTypeCheckRetrieved = False

            Dim licReged As IEnumerable(Of License) = Nothing
            Dim additionalLicRegd As IEnumerable(Of License) = Nothing

            If Not _licenses Is Nothing Then
                _licenses.AcceptRegisterChanges()

                ' This query is deferred. It is evaluated by the Count below, after Refresh, so it
                ' sees WasModified as it stands after the reload.
                licReged = From l In _licenses
                           Where l.WasModified
                           Select l
            End If

            If Not _additionalLicenses Is Nothing Then
                _additionalLicenses.AcceptRegisterChanges()

                additionalLicRegd = From l In _additionalLicenses
                                     Where l.WasModified
                                     Select l

            End If
            If Not _customerContact Is Nothing Then
                _customerContact.AcceptChanges()
            End If

            If Not _dealerContact Is Nothing Then
                _dealerContact.AcceptChanges()
            End If

            ' Reloads all parts. Refresh keeps _wasModified, so the flag is settled by the check
            ' below.
            Refresh()

            ' The flag is cleared only when both lists exist and neither has a modified license
            ' left. Otherwise it is left as it was.
            If Not additionalLicRegd Is Nothing AndAlso additionalLicRegd.Count = 0 Then
                If Not licReged Is Nothing AndAlso licReged.Count = 0 Then
                    _wasModified = False
                End If
            End If

        End If
        Return regResult
    End Function


    ''' <summary>
    ''' Maps a feature name to a license type and checks for a registered license of that type.
    ''' Unknown names return False.
    ''' </summary>
    Public Shared Function IsLicensedFor(licenseName As String) As Boolean
        Dim requestedType As LicenseType
        Dim result As Boolean = False

        Select Case licenseName
            Case "Basic"
                requestedType = LicenseType.Basic
            Case "Enterprise"
                requestedType = LicenseType.Enterprise
            Case "Web"
                requestedType = LicenseType.Web
            Case "Video"
                requestedType = LicenseType.Video
            Case "ActiveDirectory"
                requestedType = LicenseType.ActiveDirectory
            Case "Intrusion"
                requestedType = LicenseType.Intrusion
            Case "Scanning"
                ' The name "Scanning" maps to the CardScanning type.
                requestedType = LicenseType.CardScanning
            Case "FullSQL"
                requestedType = LicenseType.FullSQL
            Case "EnhancedLockdown"
                requestedType = LicenseType.EnhancedLockdown
            Case Else
                Return False
        End Select

        If Not Licenses Is Nothing Then
            ' Reads through Licenses, so the first call can load the list from the database.
            Dim licensed = From l In Licenses Where l.Type = requestedType And l.IsRegistered = True Select l
            If licensed.Count > 0 Then
                result = True
            End If
        End If

        Return result
    End Function

    Public Shared Function IsLicensedFor(licenseType As LicenseType) As Boolean
        Return IsLicensedFor(licenseType, False)
    End Function

    Public Shared Function IsLicensedFor(licenseType As LicenseType, refreshLicensesOnFail As Boolean) As Boolean
        Dim result As Boolean
        ' A value outside the defined LicenseType members returns False without touching the
        ' lists.
        If Not [Enum].IsDefined(GetType(LicenseType), licenseType) Then
            result = False
        Else

            If Not Licenses Is Nothing Then
                Dim licensed = From l In Licenses Where l.Type = licenseType And l.IsRegistered = True Select l
                result = (licensed.Count > 0)

                'if we do not show a license being registered we will refresh for good measure and recheck (1.01.18)
                If refreshLicensesOnFail AndAlso Not result Then
                    'Refresh licenses only and perform check again...
                    Try
                        ' Only the main list is reloaded. Any exception is swallowed, and the
                        ' result then stays False.
                        Licenses.Refresh()
                        licensed = From l In Licenses Where l.Type = licenseType AndAlso l.IsRegistered = True Select l
                        result = (licensed.Count > 0)
                    Catch ex As Exception
                        'Eat any exeptions
                        ' If they happened its probable that a reg lic does not exist and thus counts of zero will remain and false will be returned
                    End Try
                End If

            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Fixed identifiers used by GetExtendedRegistration for the registration's operating system
    ''' field.
    ''' </summary>
    Private Class RegistrationOperatingSystem
        Public Shared ReadOnly Property WindowsServer2022 As Guid = Guid.Parse("0988d9fa-1ac5-4114-9f23-498e2825dd6a")
        Public Shared ReadOnly Property WindowsServer2019 As Guid = Guid.Parse("9ab71dfe-f42c-4335-bb1c-af35f55b075f")
        Public Shared ReadOnly Property WindowsServer2016 As Guid = Guid.Parse("cf7d994e-90a6-438e-9853-fa02600fa056")
        Public Shared ReadOnly Property WindowsServer2012R2 As Guid = Guid.Parse("483718a1-2890-4e26-bcd5-7833c10a3429")
        Public Shared ReadOnly Property WindowsServer2008 As Guid = Guid.Parse("0988d9fa-1ac5-4114-9f23-498e2825dd6a")
        Public Shared ReadOnly Property Windows11Enterprise As Guid = Guid.Parse("eadc4fa1-5f7c-42c2-aded-386c4d7f068f")
        Public Shared ReadOnly Property Windows11Professional As Guid = Guid.Parse("4edbdab9-5cbb-46ac-812f-de1becf29352")
        Public Shared ReadOnly Property Windows10ProfessionalOrEnterprise As Guid = Guid.Parse("f9b99356-a71a-4294-bd64-86327cf241b7")
        Public Shared ReadOnly Property Windows8ProfessionalOrEnterprise As Guid = Guid.Parse("0af00457-8be8-4dea-9b70-157f3779c15e")
        Public Shared ReadOnly Property Windows7Professional As Guid = Guid.Parse("cc011088-9a78-4816-965f-79265de07a9a")
    End Class

    ''' <summary>
    ''' Sends the registration payload to the registration service and returns the service's reply.
    ''' Any failure is logged as a warning and returns Nothing.
    ''' </summary>
    Private Shared Async Function RegisterAuroraOnline(machineKeyValue As String) As Task(Of Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration)
        Dim regData As Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration = GetExtendedRegistration(machineKeyValue)
        Try
            ' A new HttpClient is created and disposed for each call.
            Using client As HttpClient = New HttpClient()
                Dim regClient As Registration.PublicRegistration.Client.NetFramework.Client = New Registration.PublicRegistration.Client.NetFramework.Client(client)
                ' call the api
                Dim response As Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration = Await regClient.RegisterAsync(regData)

                Return response

            End Using
        Catch apiEx As Registration.PublicRegistration.Client.NetFramework.ApiException
            ' API Error goes here
            ErrorManagement.LogWarning($"Unable to register on-line [API Error]: {apiEx.ToString()}")
            ' CompleteExtendedRegistration treats a Nothing result as having no response,
            ' returning NoLicenseRegistered without adding an error.
            Return Nothing
        Catch ex As Exception
            ' Unexpected error goes here
            ErrorManagement.LogWarning($"Unable to register on-line [unexpected Error]: {ex.ToString()}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Registers online and applies the reply. The steps are: save if there are no errors yet,
    ''' validate without the unlock check, call the service, then complete the registration.
    ''' </summary>
    Private Shared Async Function GetUnlocksOnline(validationErrors As List(Of ValvivioValidationError)) As Task(Of SoftwareTypeRegistered)
        Dim responseCompletion As Registration.PublicRegistration.Client.NetFramework.ExtendedRegistration = Nothing
        Dim response As SoftwareTypeRegistered = SoftwareTypeRegistered.NoLicenseRegistered
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        If validationErrors.Count = 0 Then
            Save()
        End If

        ' Unlock codes are not checked here, because they arrive in the service's reply.
        ValidateForRegistration(validationErrors, False)

        ' The service is called only while the database is reachable and validation is clean.
        ' Otherwise NoLicenseRegistered is returned.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso validationErrors.Count = 0 Then
            responseCompletion = Await RegisterAuroraOnline(MachineKey)

            response = CompleteExtendedRegistration(responseCompletion, validationErrors)
        End If
        Return response
    End Function

    ''' <summary>
    ''' Public online entry point. It requires the Administrator or Master role before anything is
    ''' saved or sent.
    ''' </summary>
    Public Shared Async Function RegisterOnlineAsync(validationErrors As List(Of ValvivioValidationError)) As Task(Of SoftwareTypeRegistered)

        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not (Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Or Threading.Thread.CurrentPrincipal.IsInRole("Master")) Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If

        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' Save runs here and again in GetUnlocksOnline whenever no errors are pending. Each call
        ' needs the Master role.
        If validationErrors.Count = 0 Then
            Save()
        End If

        Return Await GetUnlocksOnline(validationErrors)
    End Function
End Class
