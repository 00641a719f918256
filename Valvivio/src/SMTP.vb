' Wraps one data row of SMTP settings as a bindable object and keeps a live SmtpClient in step
' with it. The constructor copies the row's columns into the client, and the setters write the
' row, record the old value in the property history and push relevant values into the client. The
' indexer builds per-property error text from the data-annotation attributes plus a few extra
' rules, and Validate feeds the From check into Save. Save writes the row and any property history
' as a system transaction inside one database transaction, then accepts changes and refreshes. A
' timer started by the constructor repopulates the data periodically, and SendEmail copies the
' client's settings into a fresh client for each message.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Mail
Imports System.Security
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports System.Timers

Public Class SMTP
    Inherits UniqueBase

#Region "Properties"

#Region "DataColumn properties"
    ''' <summary>
    ''' Holds the current connection settings: setters and the constructor write into it,
    ''' SendTestEmail sends through it directly, and SendEmail only copies settings from it.
    ''' </summary>
    Private _smtpClient As SmtpClient
    ''' <summary>
    ''' Last value read from DAL.SMTP.GetMaxRowVersion by Refresh, then passed to CheckForChanges.
    ''' </summary>
    Private _maxRowVersion As Long
    Private _refreshTimer As Timer
    ''' <summary>
    ''' Created on first access, so the Elapsed handler is attached only once; System.Timers.Timer
    ''' raises Elapsed on a thread-pool thread by default, so AutoRefresh may run on a different
    ''' thread than the one that built this object.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timer
        Get
            If (_refreshTimer Is Nothing) Then
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' For the nine listed names, attribute validation runs first on the property's current value;
    ''' the extra checks below run only when it produced no message, and any other name falls
    ''' through to the base indexer.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                Case "AuthenticationType", "EnableSSL", "Host", "Password", "Port", "From", "TimeOut", "UseNonDefaultCredentials", "User"
                    Dim validationResults As New List(Of ValidationResult)
                    Dim valContext = New ValidationContext(Me, Nothing, Nothing)
                    valContext.MemberName = propertyName
                    Try
                        ' The value is read through TypeDescriptor by name; an ArgumentException
                        ' is swallowed, leaving the list empty so the extra checks still run.
                        Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), valContext, validationResults)
                    Catch ex As ArgumentException
                    End Try
                    If (validationResults.Count > 0) Then
                        Dim err As New System.Text.StringBuilder()
                        ' Return all error messages as a giant string
                        For Each validationResult As ValidationResult In validationResults
                            ' Each message becomes one line, so the result ends with a newline
                            ' after the last message.
                            err.AppendLine(validationResult.ErrorMessage)
                        Next
                        ' Join all the error messages, separated by a newline  
                        result = err.ToString()
                    End If
                    If String.IsNullOrEmpty(result) Then
                        Select Case propertyName
                            Case "Port"
                                ' IsNumeric(Nothing) is False, so an unset port reports
                                ' ProvideNumberValue here even though the Range attribute accepts
                                ' a null value.
                                If Not IsNumeric(Port) Then
                                    Return Utils.GetResource("ProvideNumberValue")
                                End If
                            Case "TimeOut"
                                ' Only a timeout that has a value is checked; an unset timeout
                                ' gives no message.
                                If TimeOut.HasValue AndAlso (Not String.IsNullOrEmpty(TimeOut) Or Not String.IsNullOrWhiteSpace(TimeOut)) = True AndAlso Not IsNumeric(TimeOut) Then
                                    Return Utils.GetResource("ProvideNumberValue")
                                End If
                            Case "From"
                                ' A sender address is required only when a host has been entered.
                                If (Not String.IsNullOrWhiteSpace(Host)) Then
                                    If (String.IsNullOrWhiteSpace(From)) Then
                                        Return Utils.GetResource("ProvideFromAddress")
                                    End If
                                End If
                        End Select
                    End If
                Case Else
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property
    ''' <summary>
    ''' One shared args instance per property is reused for every raise, including by
    ''' RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly AuthenticationTypeEventArgs As New PropertyChangedEventArgs("AuthenticationType")
    <Required(ErrorMessageResourceName:="RequiredAuthenticationType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(SMTPAuthenticationType), ErrorMessageResourceName:="RequiredAuthenticationType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property AuthenticationType As SMTPAuthenticationType
        Get
            Return CType(_row("AuthenticationType"), SMTPAuthenticationType)
        End Get
        Set(value As SMTPAuthenticationType)
            ' ValidateProperty throws a ValidationException before the history or row is touched,
            ' so a rejected value leaves the object unchanged; the other validating setters follow
            ' the same order.
            Validator.ValidateProperty(value, AuthenticationTypeValidationContext)
            ' The getter still returns the previous value here, so the history receives the old
            ' value before the row is overwritten.
            _propertyHistory.Add("AuthenticationType", AuthenticationType, Me)
            _row("AuthenticationType") = value
            ' The client's credentials are not touched here; SendEmail and SendTestEmail rebuild
            ' them from this type at send time.
            OnPropertyChanged(AuthenticationTypeEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly EnableSSLEventArgs As New PropertyChangedEventArgs("EnableSSL")
    <Required(ErrorMessageResourceName:="RequiredEnableSSL", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property EnableSSL As Boolean
        Get
            Return CBool(_row("EnableSSL"))
        End Get
        Set(value As Boolean)
            ' No validation call is made; Required can never fail on a non-nullable Boolean.
            _propertyHistory.Add("EnableSSL", EnableSSL, Me)
            _row("EnableSSL") = value
            OnPropertyChanged(EnableSSLEventArgs)
            ' The client is updated after the change event, so handlers run while the client still
            ' holds the previous setting.
            _smtpClient.EnableSsl = value
        End Set
    End Property

    Protected Shared ReadOnly HostEventArgs As New PropertyChangedEventArgs("Host")
    <StringLength(50, ErrorMessageResourceName:="LengthHost", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Host As String
        Get
            ' DBNull in the row is exposed as Nothing.
            Return If(IsDBNull(_row("Host")), Nothing, CStr(_row("Host")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, HostValidationContext)
            _propertyHistory.Add("Host", Me.Host, Me)
            ' Blank or whitespace input is normalised to Nothing and stored as DBNull.
            If (String.IsNullOrWhiteSpace(value)) Then
                value = Nothing
            End If
            If (value Is Nothing) Then
                _row("Host") = DBNull.Value
            Else
                _row("Host") = value
                _smtpClient.Host = value
                ' TargetName is the service name SmtpClient uses for authentication with extended
                ' protection, formed here as SMTPSVC/ plus the host.
                _smtpClient.TargetName = "SMTPSVC/" & value
            End If
            OnPropertyChanged(HostEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly PasswordEventArgs As New PropertyChangedEventArgs("Password")
    <StringLength(50, ErrorMessageResourceName:="LengthPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Password As String
        Get
            Return If(IsDBNull(_row("Password")), Nothing, CStr(_row("Password")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, PasswordValidationContext)
            _propertyHistory.Add("Password", Me.Password, Me)
            ' Unlike Host, an empty string is stored as is; only Nothing becomes DBNull.
            If (value Is Nothing) Then
                _row("Password") = DBNull.Value
            Else
                _row("Password") = value
            End If
            OnPropertyChanged(PasswordEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly PortEventArgs As New PropertyChangedEventArgs("Port")
    ''' <summary>
    ''' Range accepts 1 to ApplicationSettings.MaxPortNumber and lets Nothing through.
    ''' </summary>
    <Range(1, ApplicationSettings.MaxPortNumber, ErrorMessageResourceName:="RequiredPort", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Port As Integer?
        Get
            Return If(IsDBNull(_row("Port")), Nothing, CType(_row("Port"), Integer?))
        End Get
        Set(value As Integer?)
            Validator.ValidateProperty(value, PortValidationContext)
            _propertyHistory.Add("Port", Me.Port, Me)
            ' Nothing or 0 is stored as DBNull, and the client's port is changed only when a real
            ' port is given.
            If (value Is Nothing OrElse value = 0) Then
                _row("Port") = DBNull.Value
            Else
                _row("Port") = value
                _smtpClient.Port = value.Value
            End If
            OnPropertyChanged(PortEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly FromEventArgs As New PropertyChangedEventArgs("From")
    <StringLength(255, ErrorMessageResourceName:="LengthFrom", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataType(DataType.EmailAddress, ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <RegularExpression("\w+([-+.']\w+)*@\w+([-.]\w+)*", ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property From As String
        Get
            ' A null or blank column reads back as the fixed default sender, so callers never see
            ' an empty From.
            If (IsDBNull(_row("From")) OrElse String.IsNullOrWhiteSpace(_row("From"))) Then
                Return "noreply@mailer.example"
            Else
                Return _row("From").ToString()
            End If
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, FromValidationContext)
            _propertyHistory.Add("From", Me.From, Me)
            If (String.IsNullOrWhiteSpace(value)) Then
                ' Blank input stores that same default sender, so after this setter the column is
                ' never blank.
                _row("From") = "noreply@mailer.example"
            Else
                _row("From") = value
            End If
            OnPropertyChanged(FromEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly TimeOutEventArgs As New PropertyChangedEventArgs("TimeOut")
    ''' <summary>
    ''' SmtpClient.Timeout is in milliseconds; negative values are rejected here and Nothing passes.
    ''' </summary>
    <Range(0, Int32.MaxValue, ErrorMessageResourceName:="RangeTimeOut", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TimeOut As Integer?
        Get
            Return If(IsDBNull(_row("TimeOut")), Nothing, CType(_row("TimeOut"), Integer?))
        End Get
        Set(value As Integer?)
            Validator.ValidateProperty(value, TimeOutValidationContext)
            _propertyHistory.Add("TimeOut", Me.TimeOut, Me)
            If (value Is Nothing) Then
                _row("TimeOut") = DBNull.Value
            Else
                _row("TimeOut") = value
                ' Runs only when value is not Nothing, so narrowing to Integer cannot fail on a
                ' missing value.
                _smtpClient.Timeout = value
            End If
            OnPropertyChanged(TimeOutEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly UseNonDefaultCredentialsEventArgs As New PropertyChangedEventArgs("UseNonDefaultCredentials")
    <Required(ErrorMessageResourceName:="RequiredUseNonDefault", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property UseNonDefaultCredentials As Boolean
        Get
            Return CBool(_row("UseNonDefaultCredentials"))
        End Get
        Set(value As Boolean)
            _propertyHistory.Add("UseNonDefaultCredentials", UseNonDefaultCredentials, Me)
            _row("UseNonDefaultCredentials") = value
            OnPropertyChanged(UseNonDefaultCredentialsEventArgs)
            ' The flag is inverted for the client: True here means the client must not use default
            ' credentials.
            _smtpClient.UseDefaultCredentials = Not value
        End Set
    End Property

    Protected Shared ReadOnly UserEventArgs As New PropertyChangedEventArgs("User")
    <StringLength(50, ErrorMessageResourceName:="LengthUser", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property User As String
        Get
            ' Backed by the MailUser column; DBNull.ToString gives an empty string, so an unset
            ' user reads as "".
            Return _row("MailUser").ToString
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, UserValidationContext)
            _propertyHistory.Add("User", Me.User, Me)
            _row("MailUser") = value
            OnPropertyChanged(UserEventArgs)
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' System transaction built by the last Save(transaction); kept until AcceptChanges or
    ''' RejectChanges settles it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Each context is built once per instance, and its MemberName selects which property's
    ''' attributes ValidateProperty applies.
    ''' </summary>
    Private AuthenticationTypeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AuthenticationType"}
    Private HostValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Host"}
    Private PasswordValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Password"}
    Private PortValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Port"}
    Private FromValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "From"}
    Private TimeOutValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimeOut"}
    Private UserValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "User"}

    ''' <summary>
    ''' Any row state other than Unchanged counts, including Added, Detached and Deleted.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return (Not _row.RowState = DataRowState.Unchanged)
        End Get
    End Property

    ''' <summary>
    ''' Each column is copied into the client only when it is not DBNull, so missing values keep the
    ''' SmtpClient defaults.
    ''' </summary>
    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)

        _smtpClient = New SmtpClient
        If Not IsDBNull(_row("EnableSSL")) Then
            _smtpClient.EnableSsl = CBool(_row("EnableSSL"))
        End If
        If Not IsDBNull(_row("UseNonDefaultCredentials")) Then
            _smtpClient.UseDefaultCredentials = Not CBool(_row("UseNonDefaultCredentials"))
        End If
        If Not IsDBNull(_row("TimeOut")) Then
            _smtpClient.Timeout = CType(_row("TimeOut"), Integer)
        End If
        If Not IsDBNull(_row("Host")) Then
            _smtpClient.Host = CType(_row("Host"), String)
            _smtpClient.TargetName = "SMTPSVC/" & _row("Host")
        End If
        If Not IsDBNull(_row("Port")) Then
            _smtpClient.Port = CType(_row("Port"), Integer)
        End If
        ' Unless default credentials are in use, credentials are cleared first, so an anonymous
        ' type or a missing user or password sends without credentials.
        If Not _smtpClient.UseDefaultCredentials Then _smtpClient.Credentials = Nothing
        ' Credentials are attached only when default credentials are off, an authentication type
        ' is stored and is not Anonymous, and both user and password are present; the password is
        ' copied character by character into a SecureString.
        If Not _smtpClient.UseDefaultCredentials AndAlso Not IsDBNull(_row("AuthenticationType")) AndAlso Not _row("AuthenticationType") = SMTPAuthenticationType.Anonymous Then
            If Not IsDBNull(_row("MailUser")) AndAlso Not IsDBNull(_row("Password")) Then
                Dim pwd As New SecureString
                For Each c As Char In _row("Password")
                    pwd.AppendChar(c)
                Next
                _smtpClient.Credentials = New NetworkCredential(CType(_row("MailUser"), String), pwd)
            End If
        End If
        ' Every instance starts its own timer once construction has finished.
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Sends synchronously through the shared client; any send or address error propagates to the
    ''' caller.
    ''' </summary>
    Public Sub SendTestEmail(toAddress As String)
        If String.IsNullOrWhiteSpace(toAddress) Then
            Throw New ArgumentNullException(Nothing, Utils.GetResource("ProvideEmailTo"))
        End If
        ' MailAddress throws a FormatException for a malformed address before anything is sent.
        Dim fromAddress As New MailAddress(From)
        Dim toAddresscc As New MailAddress(toAddress)
        Dim message As New MailMessage(fromAddress, toAddresscc)
        message.Subject = Utils.GetResource("ValvivioAuroraTestEmail")
        message.Body = Utils.GetResource("MessageSentAt") & " " & Date.Now.ToString
        ' Credentials are replaced with a plain NetworkCredential built from the current User and
        ' Password.
        If UseNonDefaultCredentials AndAlso AuthenticationType <> SMTPAuthenticationType.Anonymous Then
            _smtpClient.Credentials = New NetworkCredential(User, Password)
        End If
        _smtpClient.Send(message)
    End Sub

    Public Function SendEmail(toAddresses As String(), subject As String, body As String) As Boolean
        ' Same as the attachment overload with no attachment.
        Return SendEmail(toAddresses, subject, body, Nothing)
    End Function

    Public Function SendEmail(toAddresses As String(), subject As String, body As String, attachment As Attachment) As Boolean
        ' Sends asynchronously by default.
        Return SendEmail(toAddresses, subject, body, attachment, True)
    End Function

    ''' <summary>
    ''' Returns True when a synchronous send succeeded or an asynchronous send was started;
    ''' asynchronous failures are only logged in SendCompletedCallback, so the caller still gets
    ''' True.
    ''' </summary>
    Public Function SendEmail(toAddresses As String(), subject As String, body As String, attachment As Attachment, async As Boolean) As Boolean
        ' Credentials are rebuilt from the current User and Password before each send.
        If UseNonDefaultCredentials AndAlso AuthenticationType <> SMTPAuthenticationType.Anonymous Then
            _smtpClient.Credentials = New NetworkCredential(User, Password)
        End If
        Dim message As New MailMessage
        message.From = New MailAddress(From)
        ' Addresses are parsed before the Try, so a malformed address throws to the caller instead
        ' of returning False.
        For Each address As String In toAddresses
            message.To.Add(New MailAddress(address))
        Next
        message.Subject = subject
        message.Body = body
        If attachment IsNot Nothing Then
            message.Attachments.Add(attachment)
        End If
        ' A fresh client per message lets several asynchronous sends run at once, since one
        ' SmtpClient throws InvalidOperationException if SendAsync is called while another send is
        ' in progress.
        Dim client As New SmtpClient(_smtpClient.Host, _smtpClient.Port)
        client.EnableSsl = _smtpClient.EnableSsl
        client.TargetName = _smtpClient.TargetName
        client.Timeout = _smtpClient.Timeout
        client.UseDefaultCredentials = _smtpClient.UseDefaultCredentials
        client.Credentials = _smtpClient.Credentials
        Try
            If async Then
                AddHandler client.SendCompleted, AddressOf SendCompletedCallback
                ' The message doubles as the user state so the callback can read its subject and
                ' dispose it.
                client.SendAsync(message, message)
            Else
                client.[Send](message)
                client.Dispose()
                message.Dispose()
            End If
        Catch ex As Exception
            ' Only failures while sending or starting the send land here; they are logged,
            ' recorded as an error system transaction, and reported as False.
            client.Dispose()
            message.Dispose()
            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
            SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.SMTP, Nothing, Nothing, Nothing, Nothing, Nothing, ex.Message, Nothing)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs when an asynchronous send finishes and disposes the client and message whether or not
    ''' an error occurred.
    ''' </summary>
    Private Sub SendCompletedCallback(sender As SmtpClient, e As AsyncCompletedEventArgs)
        Dim client As SmtpClient = sender
        ' The userState is the original MailMessage
        Dim message As MailMessage = TryCast(e.UserState, MailMessage)
        If e.Error IsNot Nothing Then
            ErrorManagement.LogError($"Error {e.Error.ToString()} occurred when sending mail {message.Subject}")
        End If
        client.Dispose()
        message.Dispose()
    End Sub

#Region "Save method"

    ''' <summary>
    ''' Validation errors throw ValvivioValidationException before any database work, and when the
    ''' database is marked unreachable the method returns without saving.
    ''' </summary>
    Public Overloads Sub Save()
        Dim success As Boolean = False
        PreSave()
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If
        If DbExtensions.DatabaseState.CanConnect Then
            Try
                ' A concurrency conflict rolls back and becomes ValvivioConcurrencyException; any
                ' other error is logged, rolled back and wrapped with the ErrorEncounteredSaving
                ' message.
                Using conn As DbConnection = DAL.Common.GetNewConnection
                    conn.Open()
                    Using trans As DbTransaction = conn.BeginTransaction
                        Try
                            Save(trans)
                            trans.Commit()
                            success = True
                        Catch ex As DBConcurrencyException
                            trans.Rollback()
                            Throw New ValvivioConcurrencyException()
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            trans.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch err As SqlException
                ' A SqlException outside the inner handler, such as a failed Open, marks the
                ' database unreachable and returns silently.
                ErrorManagement.LogError(err.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try
            ' In-memory state is accepted and reloaded only after the commit succeeded, so a
            ' rolled-back save keeps the pending edits.
            If success Then
                AcceptChanges()
                Refresh()
            End If
        End If
    End Sub

    Friend Overloads Sub Save(transaction As DbTransaction)
        ' The row state picks the record type: Detached becomes Created, Deleted becomes Deleted,
        ' and anything else becomes Updated.
        Dim transactionType As SystemTransactionType = Nothing
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If
        PreSave()
        DAL.SMTP.Add(_row)
        DAL.SMTP.Save(_row, transaction)
        ' A system transaction left from an earlier attempt is reverted with RejectChanges before
        ' a new one is built.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        ' A history record is written only when at least one property changed.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Called after a successful commit: marks the row unchanged, empties the history and settles
    ''' the saved system transaction.
    ''' </summary>
    Public Sub AcceptChanges()
        DAL.SMTP.AcceptChanges(_row)
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

#End Region

#Region "Delete methods"

    ''' <summary>
    ''' Does not remove the row; it resets every setting through its setter, so each reset is
    ''' validated, recorded in the history and pushed to the client.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Host = Nothing
        From = Nothing
        [User] = Nothing
        [Password] = Nothing
        TimeOut = Nothing
        AuthenticationType = SMTPAuthenticationType.Anonymous
        Port = Nothing
        EnableSSL = False
        ' True here leaves the client with UseDefaultCredentials set to False.
        UseNonDefaultCredentials = True
    End Sub

    Public Overloads Sub Delete(notUsedParameter As Boolean)
        ' Only callers whose principal is in the Master role may clear the settings; the Boolean
        ' argument is ignored and only selects this overload.
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New SecurityException()
        End If
        Delete()
    End Sub

#End Region

    ''' <summary>
    ''' After the base reverts the row, the history and any saved system transaction are discarded,
    ''' and every change event is raised so bindings reread the restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        RaisePropertyChangedEvents()
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        ' The version is read before repopulating, then compared by CheckForChanges to decide
        ' whether to raise change events.
        _maxRowVersion = DAL.SMTP.GetMaxRowVersion()
        DAL.SMTP.Populate(keepChanges)
        CheckForChanges(_maxRowVersion)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        Try
            ' Events are raised only for a row that is not new and whose OriginalRowVersion
            ' exceeds the given maximum; a VersionNotFoundException leaves them unraised.
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If
        Catch ex As VersionNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' Raises a change event for each exposed property after the base events, so bound views reread
    ''' everything.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(AuthenticationTypeEventArgs)
        OnPropertyChanged(EnableSSLEventArgs)
        OnPropertyChanged(HostEventArgs)
        OnPropertyChanged(PasswordEventArgs)
        OnPropertyChanged(PortEventArgs)
        OnPropertyChanged(FromEventArgs)
        OnPropertyChanged(TimeOutEventArgs)
        OnPropertyChanged(EnableSSLEventArgs)
        OnPropertyChanged(UseNonDefaultCredentialsEventArgs)
        OnPropertyChanged(UserEventArgs)
    End Sub

    ''' <summary>
    ''' The base checks run first, then the From rule from the indexer is added; the result is True
    ''' only when the list is empty, including entries the caller passed in.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)
        Dim returnedError = Me.Item("From")
        If Not String.IsNullOrEmpty(returnedError) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"From"}, returnedError))
        End If
        Return validationErrors.Count = 0
    End Function

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        ' keepChanges is True so unsaved local edits survive the periodic reload, and the interval
        ' is re-read so a changed RefreshTime takes effect on the next tick.
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

End Class
