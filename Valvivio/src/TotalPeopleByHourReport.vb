' Represents a site's total-people-by-hour report setting, backed by a DataRow holding an e-mail
' address and an active flag, plus a lazily built list of readers. Property setters validate,
' record the old value in the property history and raise PropertyChanged, which marks the object
' modified unless a refresh is running. Save validates, then writes the readers, the row and a
' system transaction built from the history inside one database transaction. On commit it accepts
' the changes and reloads from the database. MakeReport turns the reader selection into a report
' data source for the parent site.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Collections.Specialized
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Security
''' <summary>
''' Wraps one report row for its parent site; _row, _propertyHistory, _validationErrors and the
''' row-version members come from Base.
''' </summary>
Public Class TotalPeopleByHourReport
    Inherits Base
    Implements INotifyPropertyChanged

#Region " Field Declarations "
    ''' <summary>
    ''' Created on first read of Readers and hooked to ChildCollectionChangedHandler; until then it
    ''' is Nothing, which Save, AcceptChanges, Refresh and RejectChanges each check.
    ''' </summary>
    Private _readers As ReaderList
    ''' <summary>
    ''' System transaction written by the last Save(transaction) and not yet accepted; it is
    ''' rejected before a new one is built and dropped by AcceptChanges or RejectChanges.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Dirty flag set by property and reader-list changes, cleared after a successful save, accept
    ''' or reject.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' True only while Refresh reloads data, so events caused by the reload do not mark the object
    ''' modified.
    ''' </summary>
    Private _inRefreshMode As Boolean
#End Region
#Region " Constructor "
    Protected Friend Sub New(ByVal row As DataRow, ByVal site As Site)
        MyBase.New(row, site)
        Parent = site
    End Sub
    Protected Friend Sub New(ByVal site As Site)
        ' The DAL creates a fresh row for the site; Active is forced to 0 so a new report starts
        ' inactive, which lets Email stay empty.
        MyBase.New(Valvivio.DAL.TotalPeopleByHourReport.Create(site.ID))
        Parent = site
        _row.Item("Active") = 0
    End Sub
#End Region
#Region " Properties "
    Private Parent As Site
    Protected Shared ReadOnly EmailEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly ActiveEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Active")

    Public Property Email() As String
        Get
            Return If(IsDBNull(_row("Email")), Nothing, CType(_row.Item("Email"), String))
        End Get
        Set(ByVal value As String)
            ' Attribute checks run first, then the rules below, which depend on the current Active
            ' value: with Active true an empty string throws, with Active false it is accepted,
            ' but a non-empty bad address throws in both cases.
            Validator.ValidateProperty(value, EmailValidationContext)
            If Active Then
                'if active, value must be populated and have a proper format
                If String.IsNullOrWhiteSpace(value) OrElse value Is Nothing Then
                    Throw New ValidationException(Utils.GetResource("ProvideValidEmails"))
                Else
                    If Not Utils.ValidateEmailAddresses(value) Then Throw New ValidationException(Utils.GetResource("ProvideValidEmails")) 'the standard attribute just checks for the @ sign and a final domain
                End If
            Else 'if inactive, value could be empty, but if populated...
                If Not String.IsNullOrWhiteSpace(value) AndAlso value IsNot Nothing AndAlso Not Utils.ValidateEmailAddresses(value) Then Throw New ValidationException(Utils.GetResource("ProvideValidEmails")) 'validate
            End If
            ' The history entry is taken before the row is written, so it records the previous
            ' Email value.
            _propertyHistory.Add("Email", Email, Me, False, "", True, Nothing)
            _row.Item("Email") = value
            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property
    Private EmailValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}

    Public Property Active() As Boolean
        Get
            ' A DBNull here would fail the cast; rows made by the site-only constructor start at
            ' 0.
            Return CType(_row.Item("Active"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, ActiveValidationContext)
            ' As with Email, history gets the old value because it is read before the row changes.
            _propertyHistory.Add("Active", Active, Me, False, "Active", True, Nothing)
            _row.Item("Active") = value
            OnPropertyChanged(ActiveEventArgs)
        End Set
    End Property
    Private ActiveValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Active"}

    Public ReadOnly Property Readers() As ReaderList
        Get
            ' A deleted row gets no new list, so Readers returns Nothing if it was never read
            ' before deletion; a list built earlier is still returned.
            If Not _row.RowState = DataRowState.Deleted Then
                If _readers Is Nothing Then
                    ' Readers are loaded for the parent site with the report-type parent marker,
                    ' and list changes are routed to ChildCollectionChangedHandler so they mark
                    ' this report modified.
                    _readers = New ReaderList(Parent, Valvivio.Enums.ReadersParentType.TotalPeopleByHourReport)
                    AddHandler _readers.CollectionChanged, AddressOf ChildCollectionChangedHandler
                End If
            End If
            Return _readers
        End Get
    End Property
#End Region
#Region " Base Overrides "
    ''' <summary>
    ''' Error text for a property, empty when valid: Email and Active are checked against their
    ''' validation attributes, Email must also be non-blank while Active is true, and other names go
    ''' to the base indexer.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim message As String = String.Empty
            Select Case propertyName
                Case "Email", "Active"
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim context As New ValidationContext(Me, Nothing, Nothing)
                        context.MemberName = propertyName
                        ' Validates the stored value, not a pending one; an ArgumentException from
                        ' the validator is swallowed and leaves the message empty.
                        Validator.TryValidateProperty(If(propertyName = "Email", CObj(Email), CObj(Active)), context, results)
                        If results.Count > 0 Then
                            Dim builder As New StringBuilder()
                            For Each result As ValidationResult In results
                                builder.AppendLine(result.ErrorMessage)
                            Next
                            message = builder.ToString()
                        End If
                    Catch ex As System.ArgumentException
                    End Try
                    ' The presence rule runs only when the attributes reported nothing, so the
                    ' message never mixes both sources.
                    If String.IsNullOrEmpty(message) Then
                        'check presence when active
                        Select Case propertyName
                            Case "Email"
                                If Active Then
                                    If String.IsNullOrWhiteSpace(Email) OrElse Email Is Nothing Then
                                        message = Utils.GetResource("ProvideValidEmails")
                                    End If
                                End If
                        End Select
                    End If
                Case Else
                    message = MyBase.Item(propertyName)
            End Select
            Return message
        End Get
    End Property

    ''' <summary>
    ''' Returns the local flag instead of the row state, so reader-list changes count as
    ''' modifications too.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property
#End Region
#Region " Methods "
    ''' <summary>
    ''' Validates, then saves in its own connection and transaction; when CanConnect is False it
    ''' returns without saving or throwing.
    ''' </summary>
    Public Overloads Sub Save()
        Dim Success As Boolean = False

        ' The shared error list is reused so a caller holding it sees this run's errors; failed
        ' validation throws with that list.
        If _validationErrors IsNot Nothing Then
            _validationErrors.Clear()
        Else
            _validationErrors = New List(Of ValvivioValidationError)
        End If
        Dim result As Boolean
        result = Validate(_validationErrors)
        If result = False Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using conn As DbConnection = DAL.Common.GetNewConnection
                    conn.Open()
                    Using transaction As DbTransaction = conn.BeginTransaction
                        Try
                            ' Writes readers, the row and the system transaction; any failure in
                            ' the catches below rolls all of them back.
                            Save(transaction)

                            'Everything worked so far, commit the transaction
                            transaction.Commit()
                            ' Set only after commit, so the accept and reload steps run just when
                            ' data reached the database.
                            Success = True
                        Catch dbex As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException()
                        Catch nle As NoLicensesAvailableException
                            'Not really an error to log, just throw it
                            transaction.Rollback()
                            Throw nle
                        Catch sqlex As SqlClient.SqlException
                            'Some error occured while saving. Just wrap the error in new exeception and throw.
                            transaction.Rollback()
                            'check for constraint violation
                            If sqlex.Number = 2627 Or sqlex.Number = 2601 Or sqlex.Number = 547 Then
                                ' SQL Server errors 2627 and 2601 (duplicate key) and 547
                                ' (constraint conflict) are reported as a concurrency conflict and
                                ' not logged.
                                Throw New ValvivioConcurrencyException
                            Else
                                'Log error and throw wrapped exection
                                ErrorManagement.LogError(sqlex.ToString)
                                ' Other SQL errors are logged and wrapped in a localized message,
                                ' keeping the original as the inner exception.
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), sqlex)
                            End If
                        Catch ex As Exception
                            'Some error occured while saving. Just wrap the error in new exeception and throw.
                            Dim errMessage = String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace)
                            ' The logged text is the exception text, a newline, the stack trace
                            ' and another newline.
                            ErrorManagement.LogError(errMessage)
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch sqlex As SqlException
                ' A SqlException escaping to here, for example from conn.Open, is logged, marks
                ' the database unreachable so later Save and Refresh calls skip it, and ends the
                ' method without throwing.
                ErrorManagement.LogError(sqlex.ToString)
                Valvivio.DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            If Success = True Then
                ' Order matters: AcceptChanges clears the history and pending system transaction
                ' before Refresh reloads the site's rows.
                AcceptChanges()
                Refresh()
                _wasModified = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes inside the caller's transaction without committing or accepting; the caller commits
    ''' and then calls AcceptChanges.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        Dim saveType As Enums.SystemTransactionType = Nothing
        saveType = Nothing
        ' Detached gives Created and Deleted gives Deleted; Added, Modified and Unchanged all give
        ' Updated.
        If _row.RowState = DataRowState.Detached Then saveType = Enums.SystemTransactionType.Created
        If _row.RowState = DataRowState.Deleted Then saveType = Enums.SystemTransactionType.Deleted
        If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached Then saveType = Enums.SystemTransactionType.Updated

        ' Reader rows are written before the report row, and only if the list was ever built.
        If _readers IsNot Nothing Then _readers.Save(transaction)

        Valvivio.DAL.TotalPeopleByHourReport.Add(_row)
        Valvivio.DAL.TotalPeopleByHourReport.Save(_row, transaction)
        ' Discards a system transaction left by an earlier save that never reached AcceptChanges,
        ' so only the one built now stays pending.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        If _propertyHistory.Count > 0 Then 'save system transaction
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(saveType, New List(Of Object) From {Me}, _propertyHistory, Parent, "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Run after commit: accepts the row and readers, then drops the history and saved system
    ''' transaction so the next save starts clean.
    ''' </summary>
    Friend Overloads Sub AcceptChanges()
        Valvivio.DAL.TotalPeopleByHourReport.AcceptChanges(_row)
        If _readers IsNot Nothing Then _readers.AcceptChanges()

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal IsNew As Boolean = False)
        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then 'avoid too many errors
            _inRefreshMode = True
            ' The version captured before the reload is compared afterwards by CheckForChanges.
            Dim maxRowVersion As Long = OriginalRowVersion

            Valvivio.DAL.TotalPeopleByHourReport.Populate(Parent.ID, keepChanges)
            ' The parent site's ID goes to the reader refresh only when this report is modified;
            ' otherwise Nothing is passed.
            If _readers IsNot Nothing Then _readers.Refresh(keepChanges, If(WasModified, New List(Of Guid) From {Parent.ID}, Nothing))
            CheckForChanges(maxRowVersion)
            _inRefreshMode = False
            ' IsNew lets a caller clear the dirty flag after refreshing a just-created report.
            If IsNew Then _wasModified = False
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' The base reject runs only for rows with pending changes, while readers, history and the
        ' saved system transaction are reset in every case.
        If _row.RowState <> DataRowState.Detached And _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            RaisePropertyChangedEvents()
        End If
        If _readers IsNot Nothing Then _readers.RejectChanges()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Base rules run first, then the Email rule from the indexer; True means no errors. When
    ''' Nothing is passed, a local list is used and the caller gets only the Boolean.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        Else
            validationErrors.Clear()
        End If

        MyBase.Validate(validationErrors)

        'Email
        Dim message As String = Me.Item("Email")
        If Not String.IsNullOrEmpty(message) Then validationErrors.Add(New ValvivioValidationError(Me, New String() {"Email"}, message, Utils.GetResource("Email")))

        Return validationErrors.Count = 0
    End Function

    Public Function MakeReport() As TotalPeopleByHourReportGenerator

        If Not Thread.CurrentPrincipal.IsInRole("CanRunReports") Then
            Throw New SecurityException
        Else
            ' Reading Readers builds the list if needed; an empty selection throws
            ' ArgumentNullException with a localized prompt.
            Dim readerIDs As List(Of Guid) = Me.Readers.Select(Function(r) r.ID).ToList

            If readerIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectReaders"))

            Dim providerError As String = String.Empty

            Dim report As New TotalPeopleByHourReportGenerator
            Dim StartDate As Date
            Dim EndDate As Date

            report.DataSource = DAL.CreateReport.TotalPeopleByHour(Me.Parent.ID, Me.Parent.Name, readerIDs, StartDate, EndDate, False, providerError)


            ' The period is stamped with the current time, and the settings text lists the readers
            ' by their string form, comma separated.
            report.ReportPeriod.Value = Now
            Dim settingsBuilder As New System.Text.StringBuilder()
            settingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedReaders"), String.Join(", ", Me.Readers)))

            report.ReportSettings.Value = settingsBuilder.ToString

            Return report

        End If

    End Function

    ''' <summary>
    ''' Deletion of the row is left to the DAL; Save chooses the Deleted type only if the row state
    ''' is then Deleted.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Valvivio.DAL.TotalPeopleByHourReport.Delete(_row)
    End Sub

    ''' <summary>
    ''' Events fire only when the row has a stored version that rose during the reload: captured 100
    ''' and now 105 raises them, while 100 and 100, or a version of 0, does not.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If Me.OriginalRowVersion > 0 Then
            If Me.OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
        End If
    End Sub
#End Region
#Region " Event Handling "
    Private Sub ItemWasChanged(ByVal sender As Object)
        If Not _inRefreshMode Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Any add, remove or reset in the reader list marks the report modified, except while
    ''' refreshing.
    ''' </summary>
    Private Sub ChildCollectionChangedHandler(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If Not _inRefreshMode Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Re-announces both bindable properties after a reload or reject so bound views show the
    ''' values changed underneath them.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(EmailEventArgs)
        OnPropertyChanged(ActiveEventArgs)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' LastRefreshed never marks the report modified, other names do unless refreshing; the flag is
    ''' set at call time, while the event is handed to MTDispatchHelper.BeginInvoke rather than
    ''' raised inline.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" Then
            If Not _inRefreshMode Then _wasModified = True
        End If

        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub
#End Region
End Class
