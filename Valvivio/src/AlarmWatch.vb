' Represents one alarm-watch configuration of a site and builds its report, keeping its data in a
' single DataRow that the scalar properties read and write directly. Setters validate the new
' value with DataAnnotations, record the old value in the property history, write the column and
' raise PropertyChanged. Panel, Input and the optional fields cache objects found through their ID
' columns. The public Save validates, opens a connection and transaction, and calls the
' transactional Save, which writes the readers, the row and an audit record. Only after a commit
' does it accept changes and refresh. _wasModified is set when the reader collection changes
' outside a refresh, and cleared by save, accept and reject.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Text
Imports Valvivio.Enums

Public Class AlarmWatch
    Inherits UniqueBase

    ''' <summary>
    ''' Created on first access to Readers for the parent site; its CollectionChanged event marks
    ''' this watch modified.
    ''' </summary>
    Private _readers As ReaderList
    ''' <summary>
    ''' Cached objects resolved from the Panel_ID, Input_ID and OptionalField ID columns; the
    ''' getters reset them to Nothing whenever the column holds DBNull.
    ''' </summary>
    Private _panel As ACU
    Private _input As Input
    Private _optionalField1 As OptionalField
    Private _optionalField2 As OptionalField
    ''' <summary>
    ''' Owning site: supplies the panel list, the scope of the reader list and the site ID used for
    ''' refresh and reports.
    ''' </summary>
    Private Parent As Site

    ''' <summary>
    ''' Audit record written by the last transactional Save; held until AcceptChanges or
    ''' RejectChanges so it is committed or discarded together with the row.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Backs WasModified; cleared after a successful save, accept or reject.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' True only while Refresh repopulates, so collection changes caused by reloading do not count
    ''' as user edits.
    ''' </summary>
    Private _inRefreshMode As Boolean


#Region "validation"
    ''' <summary>
    ''' One context per validated property, each naming its member so Validator.ValidateProperty
    ''' applies only that property's attributes, such as the Range on Delay.
    ''' </summary>
    Private ReadOnly DirectionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Direction"}
    Private ReadOnly EmailValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}
    Private ReadOnly DelayValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Delay"}
    Private ReadOnly ActiveOnlyValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ActiveOnly"}
    Private ReadOnly PanelValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Panel"}
    Private ReadOnly InputValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Input"}
    Private ReadOnly NotUsedReaderValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "NotUsedReader"}
    Private ReadOnly IncludeReportSettingsValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IncludeReportSettings"}
    Private ReadOnly SeparatePagesBySurnameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SeparatePagesBySurname"}
    Private ReadOnly IncludePersonTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IncludePersonType"}
    Private ReadOnly OptionalField1ValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OptionalField1"}
    Private ReadOnly OptionalField2ValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OptionalField2"}

#Region "PropertyChangedEventsArgs"
    ''' <summary>
    ''' Shared across all instances so each change notification reuses one event-args object instead
    ''' of allocating a new one.
    ''' </summary>
    Protected Shared ReadOnly DelayEventArgs As New PropertyChangedEventArgs("Delay")
    Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly DirectionEventArgs As New PropertyChangedEventArgs("Direction")
    Protected Shared ReadOnly ActiveOnlyEventArgs As New PropertyChangedEventArgs("ActiveOnly")
    Protected Shared ReadOnly PanelEventArgs As New PropertyChangedEventArgs("Panel")
    Protected Shared ReadOnly InputEventArgs As New PropertyChangedEventArgs("Input")
    Protected Shared ReadOnly NotUsedReaderEventArgs As New PropertyChangedEventArgs("NotUsedReader")
    Protected Shared ReadOnly IncludeReportSettingsEventArgs As New PropertyChangedEventArgs("IncludeReportSettings")
    Protected Shared ReadOnly SeparatePagesBySurnameEventArgs As New PropertyChangedEventArgs("SeparatePagesBySurname")

    Protected Shared ReadOnly IncludePersonTypeEventArgs As New PropertyChangedEventArgs("IncludePersonType")
    Protected Shared ReadOnly OptionalField1EventArgs As New PropertyChangedEventArgs("OptionalField1")
    Protected Shared ReadOnly OptionalField2EventArgs As New PropertyChangedEventArgs("OptionalField2")

#End Region
#End Region

#Region "properties"
    ''' <summary>
    ''' Delay must lie in 0 to 10 inclusive; setting 11 makes ValidateProperty throw before the row
    ''' is touched, so the column keeps its old value.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredDelay", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     Range(0, 10, ErrorMessageResourceName:="SelectValidDelay", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Delay() As Integer
        Get
            ' Reading current values of a deleted DataRow throws, so a deleted watch reports 0
            ' instead.
            Return If(_row.RowState <> DataRowState.Deleted, _row("Delay"), 0)
        End Get
        Set(value As Integer)
            Validator.ValidateProperty(value, DelayValidationContext)
            ' The old value is captured before the column is overwritten, so the history holds the
            ' before value used for the audit record.
            _propertyHistory.Add("Delay", Delay, Me, False, "Delay")
            _row("Delay") = value
            OnPropertyChanged(DelayEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Empty addresses are allowed only while no panel is chosen; once a panel is set, an empty or
    ''' malformed value throws ValidationException and the column keeps its prior value.
    ''' </summary>
    Public Property [Email]() As String
        Get
            ' DBNull in the column is returned to callers as Nothing.
            Return If(TypeOf _row("Email") Is DBNull, Nothing, _row("Email"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, EmailValidationContext)
            _propertyHistory.Add("Email", Email, Me)
            If String.IsNullOrWhiteSpace(value) OrElse value Is Nothing Then
                If Panel Is Nothing Then
                    _row("Email") = DBNull.Value
                Else
                    Throw New ValidationException(Utils.GetResource("ProvideValidEmails"))
                End If
            Else
                ' Utils.ValidateEmailAddresses decides the accepted format; a False result rejects
                ' the whole value.
                If Not Utils.ValidateEmailAddresses(value) Then
                    Throw New ValidationException(Utils.GetResource("ProvideValidEmails"))
                End If
                _row("Email") = value
            End If

            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredDirection", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Direction() As AlarmWatchDirection
        Get
            ' Deleted rows report AlarmWatchDirection.All, the same kind of fallback used by
            ' Delay.
            Return If(_row.RowState <> DataRowState.Deleted AndAlso _row IsNot Nothing, CType(_row("Direction"), AlarmWatchDirection), AlarmWatchDirection.All)
        End Get
        Set(value As AlarmWatchDirection)
            Validator.ValidateProperty(value, DirectionValidationContext)
            _propertyHistory.Add("Direction", Direction, Me)
            _row("Direction") = value
            OnPropertyChanged(DirectionEventArgs)
        End Set
    End Property

    Public Property ActiveOnly As Boolean
        Get
            ' Flag columns are returned straight from the row and rely on implicit conversion of
            ' the stored value to Boolean, which is why the constructor can store 1 and 0.
            Return _row("ActiveOnly")
        End Get
        Set(value As Boolean)
            Validator.ValidateProperty(value, ActiveOnlyValidationContext)
            _propertyHistory.Add("ActiveOnly", ActiveOnly, Me, False, "Active People Only")
            _row("ActiveOnly") = value
            OnPropertyChanged(ActiveOnlyEventArgs)
        End Set
    End Property

    Public Property NotUsedReader As Boolean
        Get
            Return _row("NotUsedReader")
        End Get
        Set(value As Boolean)
            Validator.ValidateProperty(value, NotUsedReaderValidationContext)
            _propertyHistory.Add("NotUsedReader", NotUsedReader, Me, False, "Have Not Used Readers")
            _row("NotUsedReader") = value
            OnPropertyChanged(NotUsedReaderEventArgs)
        End Set
    End Property

    Public Property IncludeReportSettings As Boolean
        Get
            Return _row("IncludeReportSettings")
        End Get
        Set(value As Boolean)
            Validator.ValidateProperty(value, IncludeReportSettingsValidationContext)
            _propertyHistory.Add("IncludeReportSettings", IncludeReportSettings, Me, False, "Include Report Settings")
            _row("IncludeReportSettings") = value
            OnPropertyChanged(IncludeReportSettingsEventArgs)
        End Set
    End Property

    Public Property SeparatePagesBySurname As Boolean
        Get
            Return _row("SeparatePagesBySurname")
        End Get
        Set(value As Boolean)
            Validator.ValidateProperty(value, SeparatePagesBySurnameValidationContext)
            _propertyHistory.Add("SeparatePagesBySurname", SeparatePagesBySurname, Me, False, "Separate Pages by Surname")
            _row("SeparatePagesBySurname") = value
            OnPropertyChanged(SeparatePagesBySurnameEventArgs)
        End Set
    End Property

    Public Property [Panel]() As ACU
        Get
            ' Resolves lazily from the site's panel list by Panel_ID and caches the match; if no
            ' panel has that ID the cache stays Nothing and the search repeats on the next read.
            If _panel Is Nothing AndAlso Not IsDBNull(_row("Panel_ID")) AndAlso Parent.Panels IsNot Nothing Then
                _panel = Parent.Panels.ToList.Find(Function(ByVal a) a.ID.Equals(_row("Panel_ID")))
            End If
            If IsDBNull(_row("Panel_ID")) Then    'This means the Panel has been removed from this Site
                _panel = Nothing
            End If
            Return _panel
        End Get
        Set(value As ACU)
            ' Only a non-null panel goes through attribute validation; Nothing is always accepted.
            If value IsNot Nothing Then
                Validator.ValidateProperty(value, PanelValidationContext)
                _propertyHistory.Add("Panel", Panel, Me)
                _row("Panel_ID") = value.ID
                _panel = value
            Else
                _propertyHistory.Add("Panel", Panel, Me)
                ' The cached _panel is not reset here; the getter drops it on the next read
                ' because Panel_ID is now DBNull.
                _row("Panel_ID") = DBNull.Value
                ' Clearing the panel also clears the input through its setter, which records Input
                ' history and raises its change event.
                Input = Nothing
            End If
            OnPropertyChanged(PanelEventArgs)
        End Set
    End Property

    Public Property Input() As Input
        Get
            ' The input is searched in the resolved panel's inputs, so the panel must resolve
            ' first; with no panel the cache stays Nothing even when Input_ID has a value.
            If _input Is Nothing AndAlso Not IsDBNull(_row("Input_ID")) AndAlso Panel IsNot Nothing AndAlso Panel.Inputs IsNot Nothing Then
                _input = Panel.Inputs.ToList.Find(Function(ByVal i) i.ID.Equals(_row("Input_ID")))
            End If
            If IsDBNull(_row("Input_ID")) Then    'This means the Input has been removed from this ACU
                _input = Nothing
            End If
            Return _input
        End Get
        Set(value As Input)
            If value IsNot Nothing Then
                Validator.ValidateProperty(value, InputValidationContext)
                _propertyHistory.Add("Input", Input, Me)
                _row("Input_ID") = value.ID
                _input = value
            Else
                _propertyHistory.Add("Input", Input, Me)
                _row("Input_ID") = DBNull.Value
                _input = Nothing
            End If
            OnPropertyChanged(InputEventArgs)
        End Set
    End Property
    Public ReadOnly Property Readers As ReaderList
        Get
            ' Built once per instance and subscribed so every collection change marks the watch
            ' modified; on a deleted row with no list yet it returns Nothing.
            If _row.RowState <> DataRowState.Deleted AndAlso
                _readers Is Nothing Then
                _readers = New ReaderList(Parent)
                AddHandler _readers.CollectionChanged, AddressOf ChildCollectionChangedHandler
            End If
            Return _readers
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets the IncludePersonType.
    ''' </summary>
    ''' <value>
    ''' The IncludePersonType.
    ''' </value>
    Public Property IncludePersonType() As Boolean
        Get
            Return _row("IncludePersonType")
        End Get
        Set(ByVal value As Boolean)
            ' Unlike the other flag setters, no history entry is added here, so changes to this
            ' flag are not part of the audit record.
            Validator.ValidateProperty(value, IncludePersonTypeValidationContext)
            _row("IncludePersonType") = value
            OnPropertyChanged(IncludePersonTypeEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the optional field 1.
    ''' </summary>
    ''' <value>
    ''' The optional field 1.
    ''' </value>
    Public Property OptionalField1 As OptionalField
        Get
            If _optionalField1 Is Nothing AndAlso Not IsDBNull(_row("OptionalField1_ID")) Then
                ' Optional fields are looked up in the application-wide CommonOptionalFields list,
                ' not in the site.
                _optionalField1 = ApplicationSettings.CommonOptionalFields.ToList.Find(Function(ByVal a) a.ID.Equals(_row("OptionalField1_ID")))
            End If
            If IsDBNull(_row("OptionalField1_ID")) Then _optionalField1 = Nothing
            Return _optionalField1
        End Get
        Set(value As OptionalField)
            If value IsNot Nothing Then
                Validator.ValidateProperty(value, OptionalField1ValidationContext)
                _row("OptionalField1_ID") = value.ID
                _optionalField1 = value
            Else
                ' The cache is left as is; the getter discards it on the next read because the
                ' column is DBNull. No history entry is recorded for either optional field.
                _row("OptionalField1_ID") = DBNull.Value
            End If
            OnPropertyChanged(OptionalField1EventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Gets or Sets the Optional Field 2
    ''' </summary>
    Public Property OptionalField2 As OptionalField
        Get
            If _optionalField2 Is Nothing AndAlso Not IsDBNull(_row("OptionalField2_ID")) Then
                _optionalField2 = ApplicationSettings.CommonOptionalFields.ToList.Find(Function(ByVal a) a.ID.Equals(_row("OptionalField2_ID")))
            End If
            If IsDBNull(_row("OptionalField2_ID")) Then _optionalField2 = Nothing
            Return _optionalField2
        End Get
        Set(value As OptionalField)
            If value IsNot Nothing Then
                Validator.ValidateProperty(value, OptionalField2ValidationContext)
                _row("OptionalField2_ID") = value.ID
                _optionalField2 = value
            Else
                _row("OptionalField2_ID") = DBNull.Value
            End If
            OnPropertyChanged(OptionalField2EventArgs)
        End Set
    End Property

#End Region

#Region "constructors"

    ''' <summary>
    ''' Wraps an existing row already loaded for the site; no defaults are written.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal site As Site)
        MyBase.New(row, site)
        Parent = site
    End Sub

    Protected Friend Sub New(site As Site)
        ' Creates a new row for the site through the data layer. The defaults below are written
        ' straight to the row, bypassing the setters, so they add no history and raise no events.
        MyBase.New(DAL.AlarmWatch.Create(site.ID))
        Parent = site

        _row("Delay") = 0
        _row("Direction") = 0
        ' ActiveOnly starts on (1); Delay, Direction and the other flags start at zero or False.
        _row("ActiveOnly") = 1
        _row("NotUsedReader") = 0
        _row("IncludeReportSettings") = 0
        _row("SeparatePagesBySurname") = 0
        _row("IncludePersonType") = False
    End Sub
#End Region

#Region "overriden validation handler"

    ''' <summary>
    ''' Per-property error text for binding. For the six listed names it runs the DataAnnotations
    ''' rules through reflection and puts each message on its own line, then adds cross-field rules
    ''' if those pass. Other names go to the base class, and an empty string means no error.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                Case "Delay", "Email", "Direction", "ActiveOnly", "Panel", "Input"

                    Try
                        Dim errors As New List(Of ValidationResult)
                        Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        ' GetProperty finds the public property by name and reads its current
                        ' value; an ArgumentException raised here is swallowed and leaves result
                        ' empty.
                        Validator.TryValidateProperty(Me.GetType().GetProperty(propertyName).GetValue(Me, Nothing), context, errors)
                        If errors.Count > 0 Then
                            Dim sb As New StringBuilder
                            For Each vr In errors
                                sb.AppendLine(vr.ErrorMessage)
                            Next
                            result = sb.ToString
                        End If
                    Catch ex As ArgumentException

                    End Try

                    ' Cross-field rules run only when the attribute checks found nothing: a chosen
                    ' panel requires both an input and an email.
                    If String.IsNullOrEmpty(result) Then
                        Select Case propertyName
                            Case "Input"
                                ' Reads the cached fields, so a panel or input not yet loaded or
                                ' set through its property counts as absent here.
                                If _panel IsNot Nothing And _input Is Nothing Then
                                    result = Utils.GetResource("RequiredInput")
                                End If
                            Case "Email"
                                If Panel IsNot Nothing And Email = Nothing Then
                                    result = Utils.GetResource("ProvideValidEmails")
                                End If
                        End Select
                    End If
                Case Else
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Reflects only the _wasModified flag, which reader collection changes outside Refresh
            ' set.
            Return _wasModified
        End Get
    End Property
#End Region

#Region "public methods"
    Public Overloads Sub Save()
        Dim saved As Boolean = False

        ' Validates into _validationErrors, reusing the list when present, and throws
        ' ValvivioValidationException with it before any database work. When the database is
        ' marked unreachable, the method returns without saving or raising.
        If _validationErrors IsNot Nothing Then
            _validationErrors.Clear()
        Else
            _validationErrors = New List(Of ValvivioValidationError)
        End If

        If Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        If Valvivio.DAL.DatabaseState.CanConnect Then
            Try
                Using connection As DbConnection = Valvivio.DAL.Common.GetNewConnection()
                    connection.Open()
                    ' All writes, including the readers and the audit record, share this
                    ' transaction so they commit or roll back together.
                    Using transaction As DbTransaction = connection.BeginTransaction()

                        Try
                            Save(transaction)

                            transaction.Commit()
                            saved = True
                        Catch dbx As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException()
                        Catch licEx As NoLicensesAvailableException
                            transaction.Rollback()
                            Throw licEx
                        Catch sqlX As SqlClient.SqlException
                            transaction.Rollback()
                            ' SQL Server errors 2627 and 2601 are duplicate-key violations and 547
                            ' is a constraint conflict; all three are reported as a concurrency
                            ' conflict.
                            If sqlX.Number = 2627 Or sqlX.Number = 2601 Or sqlX.Number = 547 Then
                                'This is a unique constraint violated exception, which is the same as a concurrency exception.
                                Throw New ValvivioConcurrencyException()
                            End If

                            ' Other SQL errors are logged and wrapped in a localized message, with
                            ' the original error kept as the inner exception.
                            ErrorManagement.LogError(sqlX.ToString)
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), sqlX)
                        Catch x As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", System.Environment.NewLine, x.ToString, x.StackTrace))
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), x)
                        End Try

                    End Using
                End Using

            Catch sqlX As SqlClient.SqlException
                ' A SqlException reaching here came from outside the inner handler, for example
                ' while opening the connection or beginning the transaction. The database is
                ' marked unreachable and the method returns without raising, so the changes stay
                ' pending.
                ErrorManagement.LogError(sqlX.ToString)
                Valvivio.DAL.DatabaseState.CanConnect = False
                Return
            End Try

            ' Runs only after a commit: accepts the row, readers and audit record, then reloads
            ' from the database so the stored state and row version are current.
            If saved Then
                AcceptChanges()
                Refresh()
                _wasModified = False
            End If
        End If
    End Sub

    Friend Overloads Sub Save(transaction As DbTransaction)
        ' Writes this watch inside the caller's transaction without committing; the caller must
        ' afterwards call AcceptChanges on success or RejectChanges on failure.
        MyBase.PreSave()

        Dim transactionType As SystemTransactionType
        transactionType = Nothing
        ' The audit type is read from the row state before the data layer is called: Detached
        ' means the row was never added (Created), Deleted stays Deleted, and anything else is an
        ' update.
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        ' Readers are written before the watch row itself.
        If _readers IsNot Nothing Then _readers.Save(transaction)

        DAL.AlarmWatch.Add(_row)

        DAL.AlarmWatch.Save(_row, transaction)
        ' An audit record from an earlier attempt that was never accepted is rejected before a new
        ' one is built from the current history.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' An audit record is created only when the property history has entries, and it lists this
        ' watch as the affected object.
        If _propertyHistory.Count > 0 Then
            ' Write the audit record
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Parent, "", "")
            _savedSystemTransaction.Save(transaction)
        End If

    End Sub

    ''' <summary>
    ''' Called after a successful commit: marks the row and readers unchanged, empties the history,
    ''' and accepts and releases the pending audit record.
    ''' </summary>
    Friend Sub AcceptChanges()
        DAL.AlarmWatch.AcceptChanges(_row)
        If _readers IsNot Nothing Then _readers.AcceptChanges()
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal IsNew As Boolean = False)
        ' Reloads alarm-watch data for the parent site ID through the data layer, optionally
        ' keeping local edits, then refreshes the readers. The site ID is passed to the reader
        ' refresh only when this watch was modified.
        If Valvivio.DAL.DatabaseState.CanConnect Then
            _inRefreshMode = True
            ' The row version from before the reload is kept so CheckForChanges can tell whether
            ' the stored row is newer.
            Dim previousVersion As Long = OriginalRowVersion
            DAL.AlarmWatch.Populate(Parent.ID, keepChanges, Nothing)
            If _readers IsNot Nothing Then
                _readers.Refresh(keepChanges, If(WasModified, New List(Of Guid)(New Guid() {Parent.ID}), Nothing))
            End If

            CheckForChanges(previousVersion)
            _inRefreshMode = False
            ' When IsNew is set, the modified flag is cleared after the reload.
            If IsNew Then
                _wasModified = False
            End If
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' The base RejectChanges runs only for Added, Modified or Deleted rows; a Detached new row
        ' or an Unchanged row is left alone. Readers, history and any pending audit record are
        ' reset in every case.
        If (_row.RowState <> DataRowState.Detached And _row.RowState <> DataRowState.Unchanged) Then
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

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' Clears the given list and fills it with the base-class errors plus the Input and Email
        ' cross-field errors from Item. When Nothing is passed, a local list is used, so only the
        ' return value reports the outcome.
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError) Else validationErrors.Clear()
        MyBase.Validate(validationErrors)
        Dim errorString As String = Item("Input")
        If Not String.IsNullOrEmpty(errorString) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Input"}, errorString, Utils.GetResource("Input")))
        End If

        errorString = Item("Email")
        If Not String.IsNullOrEmpty(errorString) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Email"}, errorString, Utils.GetResource("Email")))
        End If

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Creates the AlarmWatch report.
    ''' </summary>
    Public Function MakeReport() As AlarmWatchReportGenerator
        ' check role access
        If Not ValvivioPrincipal.IsInAllRoles(New String() {"CanRunReports", "View-AlarmWatch"}) Then Throw New Security.SecurityException()

        ' validate the selected readers
        Dim pOrder As List(Of Guid) = (From r In Readers Select r.ID).ToList()
        ' Reader IDs are taken in list order; at least one reader is required, otherwise an
        ' ArgumentNullException carries the localized message.
        If pOrder.Count = 0 Then
            Throw New ArgumentNullException(paramName:=Nothing, message:=Utils.GetResource("PleaseSelectReaders"))
        End If

        Dim school As String = String.Empty

        Dim startDate, endDate As DateTime
        Dim data As New DataSet
        ' Guid.Empty is passed to the report query when no panel, input or optional field is
        ' chosen.
        Dim panelID As Guid = Guid.Empty
        If Panel IsNot Nothing Then
            panelID = Panel.ID
        End If
        Dim inputID As Guid = Guid.Empty
        If Input IsNot Nothing Then
            inputID = Input.ID
        End If
        Dim alarmWatchReport As New AlarmWatchReportGenerator
        ' SELECTED OPTIONAL FIELD
        Dim optionalFieldNumber1 As Guid = Guid.Empty
        If OptionalField1 Is Nothing Then
            alarmWatchReport.OptionalField1TextBox.Value = ""
            ' An unused column is hidden by blanking its value and collapsing its height to zero
            ' centimetres.
            alarmWatchReport.OptionalField1TextBox.Height = Telerik.Reporting.Drawing.Unit.Cm(0)

        Else
            optionalFieldNumber1 = OptionalField1.ID
        End If
        ' SELECTED OPTIONAL FIELD
        Dim optionalFieldNumber2 As Guid = Guid.Empty
        If OptionalField2 Is Nothing Then
            alarmWatchReport.OptionalField2TextBox.Value = ""
            alarmWatchReport.OptionalField2TextBox.Height = Telerik.Reporting.Drawing.Unit.Cm(0)

        Else
            optionalFieldNumber2 = OptionalField2.ID
        End If

        ' The query receives this watch's filter settings together with the application's
        ' middle-name option.
        alarmWatchReport.DataSource = DAL.CreateReport.AlarmWatch(Parent.ID, panelID, inputID, pOrder, NotUsedReader, startDate, endDate, Direction, ActiveOnly, ApplicationSettings.AppSettings.MiddleNameEnabled, IncludePersonType, optionalFieldNumber1, optionalFieldNumber2, IncludeReportSettings, school)

        If Not Me.IncludePersonType Then
            alarmWatchReport.PersonTypeTextBox.Value = ""
            alarmWatchReport.PersonTypeTextBox.Height = Telerik.Reporting.Drawing.Unit.Cm(0)
        End If
        ' With surname pages on, each detail section breaks the page before and after it;
        ' otherwise page breaks are off and the first grouping of the first report group is
        ' removed.
        If Me.SeparatePagesBySurname Then
            CType(alarmWatchReport.Detail, Telerik.Reporting.ReportSection).PageBreak = Telerik.Reporting.PageBreak.BeforeAndAfter
        Else
            CType(alarmWatchReport.Detail, Telerik.Reporting.ReportSection).PageBreak = Telerik.Reporting.PageBreak.None
            CType(alarmWatchReport.Groups.FirstOrDefault, Telerik.Reporting.Group).Groupings.RemoveAt(0)
        End If

        ' The settings block lists the site, date range, direction, each flag, the selected
        ' readers and the optional field names, each labelled with localized text.
        If IncludeReportSettings Then
            Dim sb As New StringBuilder()
            sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Site"), Parent.Name))
            sb.AppendLine(String.Format("{0}: {1} {2} {3}", Utils.GetResource("DateRange"), startDate, Utils.GetResource("To1").ToLower, endDate))
            sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Direction"), Utils.GetEnumResource(Me.Direction)))
            sb.Append(String.Format("{0}: ", Utils.GetResource("ActivePeopleOnly")))
            If ActiveOnly Then
                sb.AppendLine(Utils.GetResource("Selected"))
            Else
                sb.AppendLine(Utils.GetResource("NotSelected"))
            End If
            sb.Append(String.Format("{0}: ", Utils.GetResource("SeparatePagesBySurnameInitial")))
            If SeparatePagesBySurname Then
                sb.AppendLine(Utils.GetResource("Selected"))
            Else
                sb.AppendLine(Utils.GetResource("NotSelected"))
            End If
            sb.Append(String.Format("{0}: ", Utils.GetResource("NotSelectedReader")))
            If NotUsedReader Then
                sb.AppendLine(Utils.GetResource("Selected"))
            Else
                sb.AppendLine(Utils.GetResource("NotSelected"))
            End If
            ' Readers are joined by each reader's ToString text, separated by commas.
            sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedReaders"), String.Join(", ", Readers)))
            If IncludePersonType Then
                sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("IncludePersonType"), Utils.GetResource("Selected")))
            Else
                sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("IncludePersonType"), Utils.GetResource("NotSelected")))
            End If
            ' Field 2's name is appended only when field 1 is set.
            If Not OptionalField1 Is Nothing Then
                sb.Append(String.Format("{0}: {1}", Utils.GetResource("IncludeOptionalFields"), OptionalField1.Name))
                If Not OptionalField2 Is Nothing Then
                    sb.AppendLine(String.Format(", {0}", OptionalField2.Name))
                End If
            End If
            ' The settings header and its text box are shown or hidden together.
            alarmWatchReport.ReportSettingsHeader.Visible = True
            alarmWatchReport.ReportSettings.Visible = True
            alarmWatchReport.ReportSettings.Value = sb.ToString()
        Else
            alarmWatchReport.ReportSettingsHeader.Visible = False
            alarmWatchReport.ReportSettings.Visible = False
        End If
        Return alarmWatchReport
    End Function

#End Region

#Region "internals"
    Protected Friend Overrides Sub Delete()
        ' Hands the row to the data layer for deletion; a later transactional Save that sees the
        ' Deleted row state records a Deleted audit type.
        DAL.AlarmWatch.Delete(_row)
    End Sub
#End Region

#Region "Private Methods"
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Raises change events only when the reloaded row has a positive version greater than the
        ' one from before the reload. For example, 100 before and 105 after raises them, while 100
        ' both times does not.
        If (OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion) Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Private Sub ItemWasChanged(sender)
        ' Marks the watch modified unless a refresh is running.
        If _inRefreshMode = False Then
            _wasModified = True
        End If
    End Sub

    Private Sub ChildCollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Subscribed to the Readers collection; any change to it outside Refresh marks the watch
        ' modified.
        If _inRefreshMode = False Then
            _wasModified = True
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Notifies bound views for nine row-backed properties after a reject or a newer reload;
        ' IncludePersonType and the optional fields are not raised here.
        OnPropertyChanged(DelayEventArgs)
        OnPropertyChanged(EmailEventArgs)
        OnPropertyChanged(DirectionEventArgs)
        OnPropertyChanged(ActiveOnlyEventArgs)
        OnPropertyChanged(PanelEventArgs)
        OnPropertyChanged(InputEventArgs)
        OnPropertyChanged(NotUsedReaderEventArgs)
        OnPropertyChanged(IncludeReportSettingsEventArgs)
        OnPropertyChanged(SeparatePagesBySurnameEventArgs)
    End Sub
#End Region
End Class
