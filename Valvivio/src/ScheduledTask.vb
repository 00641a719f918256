' Represents one scheduled task (a database backup, a transaction report or a people-information
' report) as a bindable object over a single DataRow held in the base class, where each property
' reads and writes one row column. Setters validate through DataAnnotations, record the old value
' in _propertyHistory, write the row and raise PropertyChanged, which also marks the object
' modified. Save and Delete send the row through DAL.ScheduledTask inside a database transaction,
' then accept changes and repopulate the table. Validate and the default Item property report rule
' errors for the UI. SystemLogging turns the recorded history into an audit transaction, and
' SystemLoggingAccept or SystemLoggingReject settles it once the outcome is known.
Option Explicit On

Imports System.ComponentModel.DataAnnotations

Public Class ScheduledTask
    Inherits UniqueBase

#Region "Fields"

    ''' <summary>
    ''' Cached creator. The CreatedBy property resolves it lazily from the CreatedBy column and then
    ''' keeps it for the life of the object.
    ''' </summary>
    Private _createdBy As ValvivioPrincipal
    ''' <summary>
    ''' Cached report object behind TransactionReport_ID. The getter fills it on first read, and the
    ''' setter replaces it together with the ID column.
    ''' </summary>
    Private _transactionReport As TransactionReport

    ''' <summary>
    ''' Shared by every ScheduledTask instance, so once any instance loads the last run time, all of
    ''' them reuse it and it is not read again.
    ''' </summary>
    Private Shared _lastBackupFound As String
    ''' <summary>
    ''' OnPropertyChanged sets this for any notification except LastRefreshed, and AcceptChanges
    ''' clears it. Refresh and CheckForChanges save and restore it, so the notifications they raise
    ''' themselves do not count as edits.
    ''' </summary>
    Private _wasModified As Boolean

    ''' <summary>
    ''' Audit transaction that SystemLogging builds from the property history. It is kept until
    ''' SystemLoggingAccept or SystemLoggingReject settles it, and it is rejected first if
    ''' SystemLogging runs again.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' When this is set, SystemLogging saves this record instead of building one from the property
    ''' history.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' The event argument instances are created once and shared, so each notification reuses the
    ''' same object rather than allocating a new one.
    ''' </summary>
    Protected Shared ReadOnly TypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Type")
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly LocationEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Location")
    Protected Shared ReadOnly TransactionReportEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TransactionReport")
    Protected Shared ReadOnly EmailEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly MondayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Monday")
    Protected Shared ReadOnly TuesdayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Tuesday")
    Protected Shared ReadOnly WednesdayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Wednesday")
    Protected Shared ReadOnly ThursdayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Thursday")
    Protected Shared ReadOnly FridayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Friday")
    Protected Shared ReadOnly SaturdayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Saturday")
    Protected Shared ReadOnly SundayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Sunday")
    Protected Shared ReadOnly ActiveEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Active")
    Protected Shared ReadOnly BackupTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("BackupTime")
    Protected Shared ReadOnly DeleteDaysEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DeleteDays")
    Protected Shared ReadOnly PurgeEventsDaysEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PurgeEventsDays")
    Protected Shared ReadOnly PurgeLogsDaysEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PurgeLogsDays")
    Protected Shared ReadOnly PurgeVisitsDaysEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PurgeVisitsDays")
    Protected Shared ReadOnly CompressDatabaseEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CompressDatabase")
    Protected Shared ReadOnly ReportFormatEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ReportFormat")

#End Region

#Region "Constructors/Destructor"

    ''' <summary>
    ''' Builds a new unsaved task on a fresh row from DAL.ScheduledTask.Create and fills in
    ''' defaults: active, today's date, no weekdays, no compression, PDF reports, and the current
    ''' principal as creator. CType on the thread principal throws InvalidCastException if that
    ''' principal is not a ValvivioPrincipal.
    ''' </summary>
    Public Sub New(ByVal type As Enums.ScheduleType)
        MyBase.New(DAL.ScheduledTask.Create)

        If type = Enums.ScheduleType.DatabaseBackup Then
            _row.Item("Name") = Utils.GetResource("ScheduledDatabaseBackup")
        Else
            ' Non-backup tasks are numbered from the current task count. With three tasks in
            ' ApplicationSettings.ScheduledTasks, the new name ends in "# 4". Because the number
            ' comes from the count and not from existing names, it can match an existing name
            ' after tasks are removed.
            _row.Item("Name") = String.Format("{0} # {1}", Utils.GetResource("ScheduledTask"), ApplicationSettings.ScheduledTasks.Count + 1)
        End If
        _row.Item("Type") = type
        _row.Item("Active") = True
        ' Stores today's date formatted as yyyy-MM-dd, so the default carries no time of day.
        _row.Item("BackupTime") = Format(Now(), "yyyy-MM-dd")
        ' All seven days start unchecked, so Validate rejects the task until at least one day is
        ' chosen.
        _row.Item("Monday") = False
        _row.Item("Tuesday") = False
        _row.Item("Wednesday") = False
        _row.Item("Thursday") = False
        _row.Item("Friday") = False
        _row.Item("Saturday") = False
        _row.Item("Sunday") = False
        _row.Item("CompressDatabase") = False

        If type = Enums.ScheduleType.DatabaseBackup Then
            ' Only backups get a default retention of 7 days, which lies inside the 2 to 90 range
            ' declared on DeleteDays.
            _row("DeleteDays") = 7
        End If

        'store the creator
        _row.Item("CreatedBy") = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
        _row.Item("ReportFormat") = Enums.ReportFormat.pdf

        'set handler for ModifiedRowDeletedEvent in the DAL entry point class
        AddHandler DAL.ScheduledTask.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Wraps an existing row without setting any column here. Like the other constructor, it
    ''' subscribes to ModifiedRowDeletedEvent so the row can be swapped later.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)

        'set handler for ModifiedRowDeletedEvent in the DAL entry point class
        AddHandler DAL.ScheduledTask.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' RejectChanges raises this when rejecting leaves the row detached, as happens to a newly
    ''' added row, so owners can drop the item from their collections.
    ''' </summary>
    Friend Event ScheduledRejectedEvent(ByVal item As ScheduledTask)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Each setter in this region follows the same order: validate the new value, record the
    ''' current value in _propertyHistory, write the row column, then raise PropertyChanged.
    ''' Swapping the history and write steps would log the new value as the old one.
    ''' </summary>
    Public Property Type As Enums.ScheduleType
        Get
            Return CType(_row.Item("Type"), Global.Valvivio.Enums.ScheduleType)
        End Get
        Set(ByVal value As Enums.ScheduleType)
            Validator.ValidateProperty(value, TypeValidationContext)

            _propertyHistory.Add("Type", Me.Type, Me, False, "", True, Nothing)
            _row.Item("Type") = value
            OnPropertyChanged(Me.TypeEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Validation context bound to this instance and member name. It is created once per object and
    ''' passed to Validator.ValidateProperty so the attributes on Type are checked. The other
    ''' ValidationContext fields do the same for their own properties.
    ''' </summary>
    Private TypeValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Type"}

    ''' <summary>
    ''' Name is required and limited to 50 characters. A failing value makes the setter throw
    ''' ValidationException before anything is recorded or written.
    ''' </summary>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name As String
        Get
            Return _row.Item("Name").ToString
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)

            _propertyHistory.Add("Name", Me.Name, Me, False, "", True, Nothing)
            _row.Item("Name") = value
            OnPropertyChanged(Me.NameEventArgs)
        End Set
    End Property
    Private NameValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}


    ''' <summary>
    ''' Location may be empty. For backup tasks, Save passes it to UpdateDatabaseLocation and
    ''' substitutes the literal "L" when it is empty.
    ''' </summary>
    <ComponentModel.DataAnnotations.StringLength(255, ErrorMessageResourceName:="LengthLocation", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Location As String
        Get
            Return _row.Item("Location").ToString
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, LocationValidationContext)

            _propertyHistory.Add("Location", Me.Location, Me, False, "", True, Nothing)
            _row.Item("Location") = value
            OnPropertyChanged(Me.LocationEventArgs)
        End Set
    End Property
    Private LocationValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Location"}

    Public Property TransactionReport As TransactionReport
        Get
            ' Looks up the report by ID on first read. If no entry in
            ' ApplicationSettings.TransactionReports matches, the field stays Nothing and the
            ' lookup runs again on the next read.
            If _transactionReport Is Nothing AndAlso Not IsDBNull(_row("TransactionReport_ID")) Then
                _transactionReport = ApplicationSettings.TransactionReports.FirstOrDefault(Function(x) Equals(x.ID, _row("TransactionReport_ID")))
            End If
            Return _transactionReport
        End Get
        Set(value As TransactionReport)
            ' No validation happens here. Validate checks later that transaction-report tasks have
            ' a report.
            _propertyHistory.Add("TransactionReport", Me.TransactionReport, Me, False, "", True, Nothing)
            _transactionReport = value

            ' Keeps TransactionReport_ID in step with the object, with Nothing stored as DBNull.
            If _transactionReport Is Nothing Then
                _row("TransactionReport_ID") = DBNull.Value
            Else
                _row("TransactionReport_ID") = _transactionReport.ID
            End If
            OnPropertyChanged(TransactionReportEventArgs)
        End Set
    End Property

    Public Property Email As String
        Get
            ' A DBNull column comes back as Nothing rather than as an empty string.
            Return If(TypeOf _row("Email") Is DBNull, Nothing, CType(_row("Email"), String))
        End Get
        Set(value As String)
            ' Captured before the row is written, because the history entry is added only after
            ' the assignment below.
            Dim oldEmail As String = Me.Email
            Validator.ValidateProperty(value, EmailValidationContext)
            ' Transaction and people-information reports must have an address, so a blank value
            ' throws and leaves the row unchanged. For other types, a blank value clears the
            ' column to DBNull.
            If (Type = Enums.ScheduleType.TransactionReport AndAlso (String.IsNullOrWhiteSpace(value) Or value Is Nothing)) OrElse (Type = Enums.ScheduleType.PeopleInformationReport AndAlso (String.IsNullOrWhiteSpace(value) Or value Is Nothing)) Then
                Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("ProvideValidEmails"))
            Else
                If String.IsNullOrWhiteSpace(value) OrElse value Is Nothing Then
                    _row("Email") = DBNull.Value
                Else
                    ' Non-blank input must pass Utils.ValidateEmailAddresses. Otherwise a
                    ' ValidationException is thrown and nothing is written.
                    If Not Utils.ValidateEmailAddresses(value) Then
                        Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("ProvideValidEmails"))
                    End If
                    _row("Email") = value
                End If
            End If

            ' Reached only when the value was accepted, so rejected addresses leave no history
            ' entry.
            _propertyHistory.Add("Email", oldEmail, Me, False, "", True, Nothing)
            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property
    Private EmailValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}

    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceName:="RequiredBackupTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <ComponentModel.DataAnnotations.DataTypeAttribute(ComponentModel.DataAnnotations.DataType.Date, ErrorMessageResourceName:="DataTypeDate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property BackupTime As DateTime
        Get
            ' The cast to DateTime would throw on a DBNull column. The constructor fills this
            ' column, so new tasks always have a value.
            Return CType(_row("BackupTime"), DateTime)
        End Get
        Set(ByVal value As DateTime)
            Validator.ValidateProperty(value, BackupTimeValidationContext)

            _propertyHistory.Add("BackupTime", Me.BackupTime, Me, False, "", True, Nothing)
            _row.Item("BackupTime") = value
            OnPropertyChanged(Me.BackupTimeEventArgs)
        End Set
    End Property
    Private BackupTimeValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BackupTime"}

    Public Property Monday As Boolean
        Get
            ' The day flags are read back with a cast to Boolean, so a DBNull column would throw.
            ' The constructor sets all seven to False, so new tasks never hit that.
            Return CType(_row("Monday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, MondayValidationContext)

            _propertyHistory.Add("Monday", Me.Monday, Me, False, "", True, Nothing)
            _row.Item("Monday") = value
            OnPropertyChanged(Me.MondayEventArgs)
        End Set
    End Property
    Private MondayValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Monday"}

    Public Property Tuesday As Boolean
        Get
            Return CType(_row("Tuesday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, TuesdayValidationContext)

            _propertyHistory.Add("Tuesday", Me.Tuesday, Me, False, "", True, Nothing)
            _row.Item("Tuesday") = value
            OnPropertyChanged(TuesdayEventArgs)
        End Set
    End Property
    Private TuesdayValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Tuesday"}

    Public Property Wednesday As Boolean
        Get
            Return CType(_row("Wednesday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, WednesdayValidationContext)

            _propertyHistory.Add("Wednesday", Me.Wednesday, Me, False, "", True, Nothing)
            _row.Item("Wednesday") = value
            OnPropertyChanged(WednesdayEventArgs)
        End Set
    End Property
    Private WednesdayValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Wednesday"}

    Public Property Thursday As Boolean
        Get
            Return CType(_row("Thursday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, ThursdayValidationContext)

            _propertyHistory.Add("Thursday", Me.Thursday, Me, False, "", True, Nothing)
            _row.Item("Thursday") = value
            OnPropertyChanged(Me.ThursdayEventArgs)
        End Set
    End Property
    Private ThursdayValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Thursday"}

    Public Property Friday As Boolean
        Get
            Return CType(_row("Friday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, FridayValidationContext)

            _propertyHistory.Add("Friday", Me.Friday, Me, False, "", True, Nothing)
            _row.Item("Friday") = value
            OnPropertyChanged(Me.FridayEventArgs)
        End Set
    End Property
    Private FridayValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Friday"}

    Public Property Saturday As Boolean
        Get
            Return CType(_row("Saturday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, SaturdayValidationContext)

            _propertyHistory.Add("Saturday", Me.Saturday, Me, False, "", True, Nothing)
            _row.Item("Saturday") = value
            OnPropertyChanged(Me.SaturdayEventArgs)
        End Set
    End Property
    Private SaturdayValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Saturday"}

    Public Property Sunday As Boolean
        Get
            Return CType(_row("Sunday"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, SundayValidationContext)

            _propertyHistory.Add("Sunday", Me.Sunday, Me, False, "", True, Nothing)
            _row.Item("Sunday") = value
            OnPropertyChanged(Me.SundayEventArgs)
        End Set
    End Property
    Private SundayValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Sunday"}

    ''' <summary>
    ''' When a value is given it must lie between 2 and 90. Nothing passes the Range check and is
    ''' stored as DBNull.
    ''' </summary>
    <ComponentModel.DataAnnotations.Range(2, 90, ErrorMessageResourceName:="RangeDeleteDays", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property DeleteDays As Integer?
        Get
            ' A DBNull column reads back as Nothing. Otherwise the stored number is converted to
            ' Integer?.
            Return CType(If(IsDBNull(_row("DeleteDays")), Nothing, _row("DeleteDays")), Integer?)
        End Get
        Set(ByVal value As Integer?)
            Validator.ValidateProperty(value, DeleteDaysValidationContext)

            _propertyHistory.Add("DeleteDays", Me.DeleteDays, Me, False, "", True, Nothing)
            ' Both Nothing and 0 are stored as DBNull, so the getter returns Nothing for either.
            If value.HasValue AndAlso Not value = 0 Then _row("DeleteDays") = value Else _row("DeleteDays") = DBNull.Value
            OnPropertyChanged(Me.DeleteDaysEventArgs)
        End Set
    End Property
    Private DeleteDaysValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DeleteDays"}

    Public Property PurgeEventsDays As Enums.DateRange?
        Get
            ' A DBNull column reads back as DateRange value 0, not Nothing, so this getter never
            ' returns null even though the type is nullable. Setting Nothing still stores DBNull.
            Return CType(If(IsDBNull(_row("PurgeEventsDays")), 0, CType(_row("PurgeEventsDays"), Integer)), Enums.DateRange?)
        End Get
        Set(ByVal value As Enums.DateRange?)
            Validator.ValidateProperty(value, PurgeEventsDaysValidationContext)

            _propertyHistory.Add("PurgeEventsDays", Me.PurgeEventsDays, Me, False, "", True, Nothing)
            If Not value.HasValue Then _row("PurgeEventsDays") = DBNull.Value Else _row("PurgeEventsDays") = value
            OnPropertyChanged(Me.PurgeEventsDaysEventArgs)
        End Set
    End Property
    Private PurgeEventsDaysValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PurgeEventsDays"}

    Public Property PurgeLogsDays As Enums.DateRange?
        Get
            ' Same mapping as PurgeEventsDays: DBNull reads back as DateRange 0, and Nothing is
            ' written as DBNull.
            Return CType(If(IsDBNull(_row("PurgeLogsDays")), 0, CType(_row("PurgeLogsDays"), Integer)), Enums.DateRange?)
        End Get
        Set(ByVal value As Enums.DateRange?)
            Validator.ValidateProperty(value, PurgeLogsDaysValidationContext)

            _propertyHistory.Add("PurgeLogsDays", Me.PurgeLogsDays, Me, False, "", True, Nothing)
            If Not value.HasValue Then _row("PurgeLogsDays") = DBNull.Value Else _row("PurgeLogsDays") = value
            OnPropertyChanged(Me.PurgeLogsDaysEventArgs)
        End Set
    End Property
    Private PurgeLogsDaysValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PurgeLogsDays"}

    Public Property PurgeVisitsDays As Enums.DateRange?
        Get
            ' Same mapping again: DBNull reads back as DateRange 0, and Nothing is written as
            ' DBNull.
            Return CType(If(IsDBNull(_row("PurgeVisitsDays")), 0, CType(_row("PurgeVisitsDays"), Integer)), Enums.DateRange?)
        End Get
        Set(ByVal value As Enums.DateRange?)
            Validator.ValidateProperty(value, PurgeVisitsDaysValidationContext)

            _propertyHistory.Add("PurgeVisitsDays", Me.PurgeVisitsDays, Me, False, "", True, Nothing)
            If Not value.HasValue Then _row("PurgeVisitsDays") = DBNull.Value Else _row("PurgeVisitsDays") = value
            OnPropertyChanged(Me.PurgeVisitsDaysEventArgs)
        End Set
    End Property
    Private PurgeVisitsDaysValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PurgeVisitsDays"}

    Public Property CompressDatabase As Boolean
        Get
            Return CType(_row("CompressDatabase"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, CompressDatabaseValidationContext)

            _propertyHistory.Add("CompressDatabase", Me.CompressDatabase, Me, False, "", True, Nothing)
            _row.Item("CompressDatabase") = value
            OnPropertyChanged(Me.CompressDatabaseEventArgs)
        End Set
    End Property
    Private CompressDatabaseValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CompressDatabase"}

    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceName:="RequiredActive", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Active As Boolean
        Get
            Return CType(_row("Active"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, ActiveValidationContext)

            _propertyHistory.Add("Active", Me.Active, Me, False, "", True, Nothing)
            _row.Item("Active") = value
            OnPropertyChanged(Me.ActiveEventArgs)
        End Set
    End Property
    Private ActiveValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Active"}

    Public ReadOnly Property CreatedBy As ValvivioPrincipal
        Get
            ' Resolved once from the CreatedBy Guid through DAL.ValvivioPrincipal.GetPrincipal. A
            ' DBNull column leaves it Nothing, and the lookup is tried again on the next read.
            If _createdBy Is Nothing AndAlso Not IsDBNull(_row("CreatedBy")) Then
                _createdBy = DAL.ValvivioPrincipal.GetPrincipal(CType(_row("CreatedBy"), Guid))
            End If

            Return _createdBy
        End Get
    End Property

    Public ReadOnly Property LastBackupFound As String
        Get
            ' Only backup tasks load the value. Because the cache is shared, a non-backup task
            ' returns whatever a backup task loaded earlier, or Nothing if none has.
            If Type = Enums.ScheduleType.DatabaseBackup AndAlso _lastBackupFound Is Nothing Then
                _lastBackupFound = DAL.ScheduledTaskLastRun.GetLastRunTime()
            End If
            Return _lastBackupFound
        End Get
    End Property

    Public ReadOnly Property SavedTransactionReports As String
        Get
            ' Reads the same shared cache as LastBackupFound, but loads it for any task type when
            ' it is empty.
            If _lastBackupFound Is Nothing Then
                _lastBackupFound = DAL.ScheduledTaskLastRun.GetLastRunTime()
            End If
            Return _lastBackupFound
        End Get
    End Property
    ''' <summary>
    ''' EnumDataType rejects values that are not defined members of Enums.ReportFormat.
    ''' </summary>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceName:="RequiredReportFormat", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <ComponentModel.DataAnnotations.EnumDataType(GetType(Enums.ReportFormat), ErrorMessageResourceName:="RequiredReportFormat", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ReportFormat As Enums.ReportFormat
        Get
            Return CType(Me._row.Item("ReportFormat"), Global.Valvivio.Enums.ReportFormat)
        End Get
        Set(ByVal value As Enums.ReportFormat)
            Validator.ValidateProperty(value, ReportFormatValidationContext)

            _propertyHistory.Add("ReportFormat", Me.ReportFormat, Me, False, "", True, Nothing)
            _row.Item("ReportFormat") = value
            OnPropertyChanged(Me.ReportFormatEventArgs)
        End Set
    End Property
    Private ReportFormatValidationContext As Object = New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ReportFormat"}
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns per-property error text for data binding, where an empty string means no error. The
    ''' base class's error takes precedence, and this class's rules are checked only when that error
    ''' is empty.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim err As String = MyBase.Item(propertyName)

            If String.IsNullOrEmpty(err) Then
                Select Case propertyName
                    ' These properties are checked against their DataAnnotations attributes
                    ' through reflection, and each failing attribute adds one line to the message.
                    Case "Name", "Location", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday", "Active"
                        ' An ArgumentException from the reflection-based check is swallowed, which
                        ' leaves err empty for that property.
                        Try
                            Dim validationResults As New List(Of ComponentModel.DataAnnotations.ValidationResult)

                            Dim ctx As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing)
                            ctx.MemberName = propertyName

                            ' GetProperty finds the property by name and its current value is
                            ' validated. TryValidateProperty collects failures in the list instead
                            ' of throwing.
                            ComponentModel.DataAnnotations.Validator.TryValidateProperty(Me.GetType().GetProperty(propertyName).GetValue(Me, Nothing), ctx, validationResults)

                            If validationResults.Count > 0 Then
                                Dim stringBuilder As New Text.StringBuilder

                                For Each result In validationResults
                                    stringBuilder.AppendLine(result.ErrorMessage)
                                Next

                                err = stringBuilder.ToString()
                            End If
                        Catch ex As ArgumentException
                            'Ignore the fact that the property cannot be validated
                        End Try
                    ' The format check runs first and the report-type required check second. Both
                    ' produce the same message, so either one alone yields it.
                    Case "Email"
                        If Not String.IsNullOrWhiteSpace(Me.Email) AndAlso Not Utils.ValidateEmailAddresses(Me.Email) Then
                            err = Utils.GetResource("ProvideValidEmails")
                        End If
                        If (Type = Enums.ScheduleType.TransactionReport OrElse Type = Enums.ScheduleType.PeopleInformationReport) And String.IsNullOrWhiteSpace(Me.Email) Then
                            err = Utils.GetResource("ProvideValidEmails")
                        End If

                    Case "DeleteDays"
                        ' For backups, a DeleteDays of Nothing makes the comparison Nothing, which
                        ' If treats as false, so no error is reported. Only stored values below 2
                        ' are flagged.
                        If (Type = Enums.ScheduleType.DatabaseBackup) AndAlso Me.DeleteDays < 2 Then
                            err = Utils.GetResource("PleaseEnterNumberGreaterThan1")
                        End If

                    Case Else 'simply avoid "Method may be static" warning
                        err = MyBase.Item(propertyName)
                End Select
            End If

            Return err
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Based on the row state rather than _wasModified, so Added, Modified, Deleted and
            ' Detached rows all count as modified.
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property
    ''' <summary>
    ''' Adds one ValvivioValidationError per failed rule to the caller's list, and returns False if
    ''' the base check or any rule failed. Rules do not stop at the first failure: a
    ''' transaction-report task with no report, a blank email and no days adds three entries.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of Valvivio.ValvivioValidationError)) As Boolean
        Dim result As Boolean = MyBase.Validate(validationErrors)

        If Me.Type = Enums.ScheduleType.TransactionReport Then
            If Me.TransactionReport Is Nothing Then
                validationErrors.Add(New ValvivioValidationError(Me, {Utils.GetResource("TransactionReport")}, Utils.GetResource("PleaseSelectReport")))
                result = False
            End If

            If String.IsNullOrWhiteSpace(Me.Email) Then
                validationErrors.Add(New ValvivioValidationError(Me, {Utils.GetResource("Email")}, Utils.GetResource("ProvideValidEmails")))
                result = False
            End If
        End If

        If Me.Type = Enums.ScheduleType.PeopleInformationReport Then
            If String.IsNullOrWhiteSpace(Me.Email) Then
                validationErrors.Add(New ValvivioValidationError(Me, {Utils.GetResource("Email")}, Utils.GetResource("ProvideValidEmails")))
                result = False
            End If
        End If

        ' This rule applies to every type: a non-blank address list must be valid. A blank one was
        ' already handled above for the report types.
        If Not String.IsNullOrWhiteSpace(Me.Email) AndAlso Not Utils.ValidateEmailAddresses(Me.Email) Then
            validationErrors.Add(New ValvivioValidationError(Me, {Utils.GetResource("Email")}, Utils.GetResource("ProvideValidEmails")))
            result = False
        End If

        ' Not and And are applied to Booleans here, so the condition is true only when all seven
        ' day flags are False.
        If (Not Me.Monday And Not Me.Tuesday And Not Me.Wednesday And Not Me.Thursday And Not Me.Friday And Not Me.Saturday And Not Me.Sunday) Then
            validationErrors.Add(New ValvivioValidationError(Me, {Utils.GetResource("ScheduleDay")}, Utils.GetResource("PleaseSelectDayForScheduledTask")))
            result = False
        End If

        ' As in Item, a DeleteDays of Nothing compares as Nothing and is not flagged.
        If (Type = Enums.ScheduleType.DatabaseBackup) AndAlso Me.DeleteDays < 2 Then
            validationErrors.Add(New ValvivioValidationError(Me, {Utils.GetResource("DeleteDays")}, Utils.GetResource("PleaseEnterNumberGreaterThan1")))
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the base pre-save step, then hands the row to DAL.ScheduledTask.Add.
    ''' </summary>
    Public Sub PreSave(ByVal row As DataRow)
        MyBase.PreSave()

        DAL.ScheduledTask.Add(row)
    End Sub

    ''' <summary>
    ''' Writes the row, and for backups the backup location, in one transaction so both commit or
    ''' roll back together. After a commit, the row is accepted and the table is reloaded.
    ''' </summary>
    Public Sub Save()
        Dim result As Boolean = False

        ' Runs before the connectivity check, so the row reaches DAL.ScheduledTask.Add even when
        ' nothing is written to the database.
        PreSave(_row)

        ' When the database is flagged unreachable, the method returns without saving and without
        ' raising an error.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using connection = DAL.Common.GetNewConnection
                    connection.Open()

                    Using transaction = connection.BeginTransaction
                        Try
                            DAL.ScheduledTask.Save(_row, transaction)

                            ' An empty Location is replaced by the literal "L" before it is passed
                            ' on.
                            If Type = Enums.ScheduleType.DatabaseBackup Then
                                If String.IsNullOrEmpty(Me.Location) Then
                                    DAL.ScheduledTask.UpdateDatabaseLocation("L", transaction)
                                Else
                                    DAL.ScheduledTask.UpdateDatabaseLocation(Me.Location, transaction)
                                End If
                            End If


                            transaction.Commit()

                            result = True
                        Catch ex As DBConcurrencyException
                            ' Concurrency conflicts are rolled back and rethrown as
                            ' ValvivioConcurrencyException without logging, so callers can tell
                            ' them apart from other failures.
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ' Any other failure is logged with its stack trace, rolled back, and
                            ' rethrown wrapped in a localized message, so the caller sees a plain
                            ' Exception rather than the original type.
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                            transaction.Rollback()

                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' Reached for SqlExceptions raised while opening the connection or starting the
                ' transaction, because ones inside the transaction were already wrapped above. The
                ' database is marked unreachable and the method returns quietly, so later saves
                ' skip the database until CanConnect is set again.
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False

                Exit Sub
            End Try


            ' Accepting and reloading happen after the connection is disposed, and only after a
            ' commit, so a failed save keeps the row's pending changes.
            If result Then
                Me.AcceptChanges()
                Me.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks the row deleted through DAL.ScheduledTask.Delete, then writes that deletion through
    ''' Save inside a transaction. There is no separate concurrency branch, so every failure inside
    ''' the transaction is logged, rolled back and rethrown wrapped.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Dim result As Boolean = False

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using connection = DAL.Common.GetNewConnection
                    connection.Open()

                    Using transaction = connection.BeginTransaction
                        Try
                            DAL.ScheduledTask.Delete(_row)

                            DAL.ScheduledTask.Save(_row, transaction)
                            transaction.Commit()

                            result = True
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                            transaction.Rollback()
                            Throw New Exception("Could not delete scheduled task", ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                ' Same offline handling as Save: the error is logged, the database is marked
                ' unreachable, and the method returns without an error.
                DAL.DbExtensions.DatabaseState.CanConnect = False

                Exit Sub
            End Try


            If result Then
                Me.AcceptChanges()
                Me.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing for an unchanged row. Otherwise the base class restores the original values
    ''' before the outcome is announced.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            'Raise an appropriate event so that the system can remove the item from collections or show the item is no longer in collections.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent ScheduledRejectedEvent(Me)
            Else
                'If RejectChanges is not setting row.State = Unchanged, then we have to fall back on
                'raising the properties changed events.
                RaisePropertyChangedEvents()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes an audit record inside the caller's transaction. SystemLoggingAccept or
    ''' SystemLoggingReject must follow once that transaction commits or rolls back.
    ''' </summary>
    Friend Sub SystemLogging(transaction As Data.Common.DbTransaction)
        ' A record left over from an earlier attempt is rejected first, so a retry does not carry
        ' a stale audit entry.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' With no recorded property changes and no deletion record, nothing is logged.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            Dim transactionType As Enums.SystemTransactionType
            ' The row state picks the audit type: Detached gives Created, Deleted gives Deleted,
            ' and anything else gives Updated.
            If _row.RowState = DataRowState.Detached Then
                'Type will be created here

                transactionType = Enums.SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                'Type will be deleted here.

                transactionType = Enums.SystemTransactionType.Deleted
            Else
                transactionType = Enums.SystemTransactionType.Updated
            End If

            ' The record lists this task as the affected object and uses its Name as the
            ' description.
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, Nothing, String.Empty, Me.Name)
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Clears the history and accepts the pending audit objects in memory after the database
    ''' transaction commits.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        Me._propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Counterpart for a rolled-back transaction: the history is still cleared, and any pending
    ''' audit objects are rejected.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        Me._propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Accepts the row's pending changes through the DAL and clears the local modified flag.
    ''' </summary>
    Private Sub AcceptChanges()
        DAL.ScheduledTask.AcceptChanges(_row)
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Reloads the table through DAL.ScheduledTask.Populate, passing keepChanges through, and
    ''' raises notifications only if this row came back newer. The modified flag is restored
    ''' afterwards because those notifications would otherwise set it.
    ''' </summary>
    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim wasModified As Boolean = _wasModified
        ' The highest row version before reloading, which CheckForChanges uses as its threshold.
        Dim previousMaxRowVersion As Long = DAL.ScheduledTask.GetMaxRowVersion

        DAL.ScheduledTask.Populate(keepChanges, Nothing)

        CheckForChanges(previousMaxRowVersion)

        _wasModified = wasModified
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        ' For example, if the highest version before the reload was 120 and this row now has 125,
        ' every property is announced again. At 118, nothing is raised.
        If Me.OriginalRowVersion > previousMaxRowVersion Then
            Dim wasModified As Boolean = _wasModified

            RaisePropertyChangedEvents()

            _wasModified = wasModified
        End If
    End Sub

    ''' <summary>
    ''' When the DAL reports a replacement row with this task's ID, the current row is removed from
    ''' its table before the new row is adopted. Swapping first would lose the reference to the old
    ''' row.
    ''' </summary>
    Private Sub ModifiedRowDeletedEventHandler(ByVal row As DataRow)
        If Equals(row.Item("ID"), Me.ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub

    ''' <summary>
    ''' Announces again every property of this class except Type, after the base class's own
    ''' notifications, so bindings reread all values.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(LocationEventArgs)
        OnPropertyChanged(TransactionReportEventArgs)
        OnPropertyChanged(EmailEventArgs)
        OnPropertyChanged(MondayEventArgs)
        OnPropertyChanged(TuesdayEventArgs)
        OnPropertyChanged(WednesdayEventArgs)
        OnPropertyChanged(ThursdayEventArgs)
        OnPropertyChanged(FridayEventArgs)
        OnPropertyChanged(SaturdayEventArgs)
        OnPropertyChanged(SundayEventArgs)
        OnPropertyChanged(ActiveEventArgs)
        OnPropertyChanged(BackupTimeEventArgs)
        OnPropertyChanged(DeleteDaysEventArgs)
        OnPropertyChanged(PurgeEventsDaysEventArgs)
        OnPropertyChanged(PurgeLogsDaysEventArgs)
        OnPropertyChanged(PurgeVisitsDaysEventArgs)
        OnPropertyChanged(CompressDatabaseEventArgs)
        OnPropertyChanged(ReportFormatEventArgs)
    End Sub

    ''' <summary>
    ''' Every notification except LastRefreshed marks the task modified before the base class
    ''' publishes it.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        'In some cases for items created by the review process, items get updated with the time they were last refreshed,
        'so that they do not get flagged on the screens as no longer having current data.
        'These instances can be ignored because it has already been checked for update status and will not effect whether 
        'updates are needed.
        If e.PropertyName <> "LastRefreshed" Then _wasModified = True

        MyBase.OnPropertyChanged(e)
    End Sub

#End Region

End Class
