' Represents a stored user account as an IIdentity backed by a DataRow held by Base. It handles
' salted password hashing, login checks, forced password resets, and saving changes together with
' an audit SystemTransaction. The Create factories and the UserName and Password setters check the
' roles of Thread.CurrentPrincipal before touching the row. Setters and Delete raise the
' _wasModified and _passWasReset flags; Save reads them inside a caller's DbTransaction, and
' AcceptChanges or RejectChanges clear them afterwards. ValvivioInvalidIdentity is a separate
' fixed identity that is never authenticated and carries only a name.
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports System.Security

Public Class ValvivioIdentity : Inherits Base : Implements System.Security.Principal.IIdentity

    ''' <summary>
    ''' Targets the UserName property, so Validator.ValidateProperty in its setter applies the
    ''' Required and StringLength(50) attributes declared there.
    ''' </summary>
    Private UserNameValidationContext As ComponentModel.DataAnnotations.ValidationContext = New ComponentModel.DataAnnotations.ValidationContext(Me) With {.MemberName = "UserName"}

    Private _userName As String
    Private _authenticated As Boolean
    ''' <summary>
    ''' Returned by AuthenticationType; Dispose blanks it.
    ''' </summary>
    Private _authenticationType As String = "ValvivioAuthentication"
    ''' <summary>
    ''' Set by the setters, by Delete, and by the constructor for unsaved rows. Save writes the row
    ''' and an audit record only when it is True.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Save calls the DAL password reset only when this is True and the row is Modified. Delete
    ''' clears it so that a deleted user never triggers that call.
    ''' </summary>
    Private _passWasReset As Boolean
    ''' <summary>
    ''' Audit record from the last Save. It is kept so that a repeated Save or a RejectChanges can
    ''' undo it, and so that AcceptChanges can commit it.
    ''' </summary>
    Private _sysTransaction As SystemTransaction

    ''' <summary>
    ''' Raised only by the Password setter, and only when an existing user's password changes.
    ''' </summary>
    Friend Event IdentityWasModified()

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Based on row state, not _wasModified, so an Added, Modified or Deleted row all
            ' report True.
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property
#Region "Identity Properties"
    Public ReadOnly Property IsAuthenticated As Boolean Implements System.Security.Principal.IIdentity.IsAuthenticated
        Get
            ' A Deleted or Detached row reports False even if Login set _authenticated.
            If _row.RowState = DataRowState.Unchanged Or _row.RowState = DataRowState.Modified Or _row.RowState = DataRowState.Added Then
                Return _authenticated
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property AuthenticationType As String Implements System.Security.Principal.IIdentity.AuthenticationType
        Get
            Return _authenticationType
        End Get
    End Property

    Public Property Password As String
        Private Get
            ' Private getter that yields the stored salted hash, not the plain password. DBNull
            ' becomes Nothing.
            Return If(IsDBNull(_row("Password")), Nothing, _row("Password"))
        End Get
        Set(ByVal value As String)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If

            Dim canEditPassword As Boolean = False
            ' Master may always set a password. An Administrator needs Edit-Users to change
            ' another user's password, or Add-Users when the identity is new, so an Administrator
            ' gets no rights over their own password here.
            If Thread.CurrentPrincipal.IsInRole("Master") Then
                canEditPassword = True
            ElseIf Thread.CurrentPrincipal.IsInRole("Administrator") AndAlso (
                (Thread.CurrentPrincipal.IsInRole("Edit-Users") AndAlso Thread.CurrentPrincipal.Identity.Name <> Name) OrElse
                (Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso IsNew)) Then
                canEditPassword = True
            End If

            ' Users with a pending reset, from the stored flag or from expiry, may set their own
            ' password. The three-argument Login depends on this.
            If RequiresPasswordReset AndAlso Thread.CurrentPrincipal.Identity.Name = Name Then
                canEditPassword = True
            End If

            If canEditPassword Then
                If String.IsNullOrWhiteSpace(value) Then
                    Throw New ComponentModel.DataAnnotations.ValidationException(
                    New ComponentModel.DataAnnotations.ValidationResult(
                        Utils.DataValidationResourceManager.GetString("PasswordRequired"),
                        New String() {"Password"}),
                      New RequiredAttribute,
                      value)
                End If

                If value.Length > 255 Then
                    Throw New ComponentModel.DataAnnotations.ValidationException(
                    New ComponentModel.DataAnnotations.ValidationResult(
                        Utils.DataValidationResourceManager.GetString("PasswordLength"),
                        New String() {"Password"}),
                      New StringLengthAttribute(255),
                      value)
                End If

                ' The new hash is compared with the Original row version, so reusing the current
                ' password is rejected. For new users the comparison is against String.Empty.
                ' RejectChanges then discards every pending edit on the row, not just the
                ' password.
                Dim hashedPass As String = Crypto.HashPassword(value.ToString, Salt)
                If hashedPass.Equals(If(IsNew, String.Empty, _row("Password", DataRowVersion.Original))) Then
                    RejectChanges()
                    Throw New ComponentModel.DataAnnotations.ValidationException(
                    New ComponentModel.DataAnnotations.ValidationResult(
                        Utils.DataValidationResourceManager.GetString("PasswordMatchesExisting"),
                        New String() {"Password"}),
                      Nothing,
                      value)
                Else
                    _row("Password") = hashedPass
                    _wasModified = True
                    ' For existing users the change is logged without a value, and the reset flag
                    ' is raised so the user must choose a new password at next login. New users
                    ' only get the hash stored.
                    If Not IsNew Then
                        _propertyHistory.Add("Password", Nothing, Me, True)
                        _passWasReset = True
                        _row("RequiresPasswordReset") = True
                        RaiseEvent IdentityWasModified()
                    End If
                End If
            Else
                Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
        End Set
    End Property

    Public Property RequiresPasswordReset As Boolean
        Get
            ' Returns True when the stored flag is True or the password has expired. For example,
            ' with PasswordExpiration = 90 and a last update 100 days ago, 100 > 90 gives True
            ' even when the flag is False. A setting of 0 or less disables expiry.
            Dim temp As Boolean = CBool(_row("RequiresPasswordReset"))
            If ApplicationSettings.AppSettings.PasswordExpiration > 0 Then
                If PasswordLastUpdated.AddDays(ApplicationSettings.AppSettings.PasswordExpiration) < Now Then
                    temp = True
                End If
            End If
            Return temp
        End Get
        Private Set(ByVal value As Boolean)
            _row("RequiresPasswordReset") = value
        End Set
    End Property

    Private ReadOnly Property Salt As String
        Get
            ' Per-user salt passed to Crypto.HashPassword in the Password setter and in Login.
            Return _row("Salt")
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements System.Security.Principal.IIdentity.Name
        Get
            Return UserName
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredUserName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
        StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property UserName As String
        Get
            ' Returns an empty string when there is no row, when the row is Deleted or Detached,
            ' or when the name is DBNull.
            Return If(_row Is Nothing OrElse
                Not (_row.RowState = DataRowState.Unchanged Or _row.RowState = DataRowState.Modified Or _row.RowState = DataRowState.Added) OrElse
                IsDBNull(_row("Name")),
                String.Empty,
                _row("Name"))
        End Get
        Set(ByVal value As String)
            ' The name can only be set on a new identity, and only by Master or by an
            ' Administrator with Add-Users. These are the same roles Create requires.
            If Not IsNew OrElse ((Not Thread.CurrentPrincipal.IsInRole("Master")) AndAlso (Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse Not Thread.CurrentPrincipal.IsInRole("Add-Users"))) Then
                Throw New SecurityException()
            End If

            ' Uniqueness is checked against the database first, then the attributes. Either
            ' failure throws ValidationException, and the row stays untouched.
            If DAL.ValvivioIdentity.UserNameExists(value) Then
                Throw New ComponentModel.DataAnnotations.ValidationException(Utils.DataValidationResourceManager.GetString("UserNameAlreadyExists"))
            End If
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, UserNameValidationContext)

            _row("Name") = value
            _userName = value
            _wasModified = True
        End Set
    End Property

    Private ReadOnly Property PasswordLastUpdated As DateTime
        Get
            ' The value is stored as UTC and converted for comparison with Now in
            ' RequiresPasswordReset.
            Return Utils.ConvertDateFromUTCDate(_row("PasswordLastUpdate"))
        End Get
    End Property
#End Region

#Region "Constructors"
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        ' Every identity starts unauthenticated; only the Login methods set this to True.
        _authenticated = False
        _userName = If(IsDBNull(row("Name")), String.Empty, CStr(row("Name")))

        'After construction, if there were changes not yet saved
        'mark it as was modified
        If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Added Then
            _wasModified = True
        End If
    End Sub
#End Region

#Region "Factory Methods"
    Public Shared Function Create() As ValvivioIdentity
        If Not Thread.CurrentPrincipal.IsInRole("Master") Then
            If Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then
                Throw New SecurityException
            End If
        End If

        ' Builds the identity from a new DAL row. The constructor marks it modified because that
        ' row is Added or Detached.
        Dim identity As ValvivioIdentity = New ValvivioIdentity(DAL.ValvivioIdentity.Create)
        ' Either the application setting or the current principal's own preferences can waive
        ' the forced reset for new users. When the setting is off, the principal is read as a
        ' ValvivioPrincipal.
        If ApplicationSettings.AppSettings.BypassPasswordResetRequirement OrElse CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.BypassPasswordResetRequirement Then
            identity.RequiresPasswordReset = False
        End If
        Return identity
    End Function

    Public Shared Function Create(ByVal userName As String, ByVal password As String) As ValvivioIdentity
        If Not Thread.CurrentPrincipal.IsInRole("Master") Then
            If Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then
                Throw New SecurityException
            End If
        End If

        If String.IsNullOrWhiteSpace(userName) Then
            ' The parameter name is Nothing, and the text is passed as the message argument.
            Throw New ArgumentNullException(Nothing, "Please provide an user name")
        End If
        If String.IsNullOrWhiteSpace(password) Then
            Throw New ArgumentNullException(Nothing, "Please provide a password")
        End If

        ' Create repeats the role check. The UserName setter then rejects duplicates, and the
        ' Password setter also requires the principal to be a ValvivioPrincipal.
        Dim auditor As ValvivioIdentity = Create()
        auditor.UserName = userName
        auditor.Password = password
        Return auditor
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches or when the hash differs. When the password matches but
    ''' a reset is pending, it returns the identity with IsAuthenticated False, so the caller can
    ''' switch to the three-argument overload.
    ''' </summary>
    Public Shared Function Login(ByVal userName As String, ByVal password As String) As ValvivioIdentity
        Dim identity As ValvivioIdentity = Nothing

        Dim identityRow As DataRow = DAL.ValvivioIdentity.GetUserRow(userName)

        If identityRow IsNot Nothing Then
            identity = New ValvivioIdentity(identityRow)

            If Crypto.HashPassword(password, identity.Salt).Equals(identity.Password) Then
                If Not identity.RequiresPasswordReset Then
                    identity._authenticated = True
                End If
            Else
                Return Nothing
            End If
        End If

        Return identity

    End Function

    ''' <summary>
    ''' Acts only when the old password is valid, a reset is pending, and the new password hashes
    ''' differently. Otherwise it returns the first Login's result unchanged. The Password setter
    ''' runs under the current thread principal, so that principal must be a ValvivioPrincipal with
    ''' this user's name.
    ''' </summary>
    Public Shared Function Login(ByVal userName As String, ByVal oldPassword As String, ByVal newPassword As String) As ValvivioIdentity
        Dim identity As ValvivioIdentity = Login(userName, oldPassword)

        If identity IsNot Nothing AndAlso identity.RequiresPasswordReset AndAlso Not Crypto.HashPassword(newPassword, identity.Salt).Equals(identity.Password) Then
            'everything is basically right, just password needs reset
            identity.Password = newPassword
            identity._authenticated = True
            ' The Password setter has just set this flag to True for existing users, so it must be
            ' cleared afterwards.
            identity._row("RequiresPasswordReset") = False
            Dim st As SystemTransaction = New SystemTransaction(Enums.SystemTransactionType.Updated,
                                                                "Updated password",
                                                                New List(Of Object)({identity}))
            ' Saved without a DbTransaction, separately from the DAL reset that follows.
            st.Save()

            ' identity.Password now returns the new hash, not the plain text.
            DAL.ValvivioIdentity.ResetPassword(userName, identity.Password)
            ' Clears the flags and commits the row so that later saves do not resend the change.
            ' Refresh then reloads it from the database.
            identity.AcceptChanges()
            identity.Refresh()
        End If

        Return identity
    End Function

    ''' <summary>
    ''' Requires Master or Administrator. Nothing is validated for a Deleted row. When CanConnect is
    ''' False, the method returns without doing anything.
    ''' </summary>
    Public Sub ResetPassword()
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso
            Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        If _row.RowState <> DataRowState.Deleted AndAlso Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        Dim success As Boolean = False
        Dim failure As Exception = Nothing
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using connection As DbConnection = DAL.Common.GetNewConnection()
                    connection.Open()
                    Using transaction As DbTransaction = connection.BeginTransaction
                        Try
                            ' A new user is saved with the reset flag set. An existing user is
                            ' flagged through ForceResetPassword. Either way, the audit record is
                            ' written in the same transaction.
                            If IsNew Then
                                'to reset the password of a new user, you just save the user and don't call reset password procedure
                                _row("RequiresPasswordReset") = True
                                _wasModified = True
                                _passWasReset = True
                                Save(transaction)
                            Else
                                DAL.ValvivioIdentity.ForceResetPassword(UserName, transaction)
                            End If

                            Dim systemTransaction As SystemTransaction = New SystemTransaction(Enums.SystemTransactionType.Updated, "User updated to indicate that they must change required upon next login", New List(Of Object)({Me}))
                            systemTransaction.Save(transaction)

                            transaction.Commit()

                            success = True
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            ' Any failure inside the transaction is logged and rolled back, then
                            ' kept in failure so it can be rethrown after the connection is
                            ' disposed.
                            transaction.Rollback()
                            failure = ex
                        End Try
                    End Using
                    ' Changes are accepted only after a commit, so a rollback leaves the row's
                    ' pending edits in place.
                    If success Then
                        AcceptChanges()
                        Refresh()
                    End If
                End Using
            Catch es As SqlException
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, es.ToString, es.StackTrace))
                DAL.DbExtensions.DatabaseState.CanConnect = False
            End Try
            If failure IsNot Nothing Then
                Throw failure
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any audit record from an earlier unsaved attempt is rejected first, so retries do not leave
    ''' duplicates. The audit is built from _propertyHistory and written before the row.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _sysTransaction IsNot Nothing Then
            _sysTransaction.RejectChanges()
        End If

        If _wasModified Then
            _sysTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, New List(Of Object)({Me}), _propertyHistory)
            _sysTransaction.Save(transaction)
            DAL.ValvivioIdentity.Save(_row, transaction)
        End If

        ' This depends on the row still being Modified after the DAL save. It sends the stored
        ' hash, not the plain text.
        If _row.RowState = DataRowState.Modified AndAlso _passWasReset Then
            DAL.ValvivioIdentity.ResetPassword(UserName, Password, transaction)
        End If
    End Sub

    ''' <summary>
    ''' The row is marked deleted through the DAL. Save then writes it because _wasModified is set.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.ValvivioIdentity.Delete(_row)
        _wasModified = True
        _passWasReset = False
    End Sub

#End Region

    Public Overrides Function GetHashCode() As Integer
        ' Equality hashing uses the ID from Base, not the name.
        Return ID.GetHashCode
    End Function

    ''' <summary>
    ''' Commits the row and any audit record, and clears both flags so the next Save writes nothing.
    ''' </summary>
    Friend Sub AcceptChanges()
        _row.AcceptChanges()
        _wasModified = False
        _passWasReset = False
        If _sysTransaction IsNot Nothing Then
            _sysTransaction.AcceptChanges()
            _sysTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' The base rollback runs only for rows with pending changes: Added, Modified or Deleted.
        If _row.RowState <> DataRowState.Detached AndAlso _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
        End If

        If _sysTransaction IsNot Nothing Then
            _sysTransaction.RejectChanges()
            _sysTransaction = Nothing
        End If

        _wasModified = False
        _passWasReset = False
    End Sub

    ''' <summary>
    ''' Reloads this user's data from the database by name. keepChanges is passed through to
    ''' Populate.
    ''' </summary>
    Friend Overloads Sub Refresh(ByVal keepChanges As Boolean)
        If Name IsNot Nothing Then
            DAL.ValvivioIdentity.Populate(Name, keepChanges)
        End If
    End Sub
    Friend Overloads Sub Refresh()
        Refresh(False)
    End Sub

    ''' <summary>
    ''' Both overrides are empty, so this type raises no property-change events and runs no
    ''' version-based change check.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    End Sub

    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' These checks run on the stored hash, not on user input: missing, blank, or longer than
        ' 255 characters.
        If IsDBNull(_row("Password")) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"Password"}, Utils.DataValidationResourceManager.GetString("PasswordRequired")))
        ElseIf String.IsNullOrWhiteSpace(_row("Password")) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"Password"}, Utils.DataValidationResourceManager.GetString("PasswordRequired")))
        ElseIf CStr(_row("Password")).Length > 255 Then
            validationErrors.Add(New ValvivioValidationError(Me, {"Password"}, Utils.DataValidationResourceManager.GetString("PasswordLength")))
        End If
        ' Name uniqueness is checked in the database only for new identities with a name. The
        ' result comes from the base Validate after these errors are appended.
        If IsNew AndAlso Not String.IsNullOrEmpty(UserName) Then
            If DAL.ValvivioIdentity.UserNameExists(UserName) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"UserName"}, Utils.DataValidationResourceManager.GetString("UserNameAlreadyExists")))
            End If
        End If

        Return MyBase.Validate(validationErrors)
    End Function

    Public Overrides Function ToString() As String
        If Not String.IsNullOrEmpty(Me.Name) Then
            Return Me.Name
        End If

        ' Falls back to a resource string when the name is empty.
        Return Utils.GetResource("ValvivioPrincipal")
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ReleasePropertyHistory()
                _authenticated = False
                _authenticationType = String.Empty
                _wasModified = False
                _passWasReset = False
                If _sysTransaction IsNot Nothing Then
                    _sysTransaction.Dispose()
                    _sysTransaction = Nothing
                End If
                ' The shared row is released only when the DAL reports no software connections for
                ' this name. A row not found in its table gets CancelEdit; otherwise it is removed
                ' from the table.
                If DAL.ValvivioPrincipal.PrincipalSoftwareConnectionsCount(Me.Name) = 0 AndAlso _row IsNot Nothing Then
                    If _validationErrors IsNot Nothing Then
                        _validationErrors.Clear()
                        _validationErrors = Nothing
                    End If
                    If _row.Table.Rows.IndexOf(_row) = -1 Then
                        _row.CancelEdit()
                    Else
                        _row.Table.Rows.Remove(_row)
                    End If
                    _row = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so later calls skip all cleanup.
        Me.disposedValue = True
    End Sub

End Class

''' <summary>
''' An identity that is never authenticated, with AuthenticationType "FailedLogin" and a name fixed
''' at construction.
''' </summary>
Public Class ValvivioInvalidIdentity : Implements System.Security.Principal.IIdentity

    Private _name As String
    Private _authenticated As Boolean
    Private _authenticationType As String = "FailedLogin"

    Public ReadOnly Property IsAuthenticated() As Boolean Implements System.Security.Principal.IIdentity.IsAuthenticated
        Get
            Return _authenticated
        End Get
    End Property

    Public ReadOnly Property AuthenticationType() As String Implements System.Security.Principal.IIdentity.AuthenticationType
        Get
            Return _authenticationType
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements System.Security.Principal.IIdentity.Name
        Get
            Return _name
        End Get
    End Property

    Protected Friend Sub New(ByVal name As String)
        _name = name
        _authenticated = False
    End Sub
    ''' <summary>
    ''' The default name is "NoUser".
    ''' </summary>
    Protected Friend Sub New()
        _name = "NoUser"
        _authenticated = False
    End Sub
End Class
