Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' A saved transaction report: what it includes, its period, and its filters by site, transaction,
''' person, credential, device, schedule and optional field.
''' </summary>
Public Class TransactionReport
    Inherits UniqueBase

    Private _siteFilters As TransactionReportFilterList
    Private _transactionFilters As TransactionReportFilterList
    Private _peopleFilters As TransactionReportFilterList
    Private _credentialFilters As TransactionReportFilterList
    Private _deviceFilters As TransactionReportFilterList
    Private _scheduleFilters As TransactionReportFilterList
    Private _optionalFieldFilters As TransactionReportFilterList
    Private _reportPeople As ObservableCollection(Of Person)
    Private _savedSystemTransaction As SystemTransaction

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#Region " Settings "
    Private Function Value(column As String) As Object
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), Nothing, v)
    End Function

    Private Function Flag(column As String) As Boolean
        Return CBool(If(Value(column), False))
    End Function

    Private Sub SetValue(column As String, oldValue As Object, newValue As Object)
        _propertyHistory.Add(column, oldValue, Me)
        _row(column) = If(newValue, DBNull.Value)
        OnPropertyChanged(New PropertyChangedEventArgs(column))
    End Sub

    Public Property Name As String
        Get
            Return CStr(If(Value("Name"), String.Empty))
        End Get
        Set(value As String)
            SetValue("Name", Name, value)
        End Set
    End Property

    Public Property IncludeSite As Boolean
        Get
            Return Flag("IncludeSite")
        End Get
        Set(value As Boolean)
            SetValue("IncludeSite", IncludeSite, value)
        End Set
    End Property

    Public Property IncludePanel As Boolean
        Get
            Return Flag("IncludePanel")
        End Get
        Set(value As Boolean)
            SetValue("IncludePanel", IncludePanel, value)
        End Set
    End Property

    Public Property IncludePerson As Boolean
        Get
            Return Flag("IncludePerson")
        End Get
        Set(value As Boolean)
            SetValue("IncludePerson", IncludePerson, value)
        End Set
    End Property

    Public Property IncludeCredential As Boolean
        Get
            Return Flag("IncludeCredential")
        End Get
        Set(value As Boolean)
            SetValue("IncludeCredential", IncludeCredential, value)
        End Set
    End Property

    Public Property IncludePersonType As Boolean
        Get
            Return Flag("IncludePersonType")
        End Get
        Set(value As Boolean)
            SetValue("IncludePersonType", IncludePersonType, value)
        End Set
    End Property

    Public Property IncludeGraph As Boolean
        Get
            Return Flag("IncludeGraph")
        End Get
        Set(value As Boolean)
            SetValue("IncludeGraph", IncludeGraph, value)
        End Set
    End Property

    Public Property IncludeDeletedPeople As Boolean
        Get
            Return Flag("IncludeDeletedPeople")
        End Get
        Set(value As Boolean)
            SetValue("IncludeDeletedPeople", IncludeDeletedPeople, value)
        End Set
    End Property

    Public Property IncludeDeletedCredentials As Boolean
        Get
            Return Flag("IncludeDeletedCredentials")
        End Get
        Set(value As Boolean)
            SetValue("IncludeDeletedCredentials", IncludeDeletedCredentials, value)
        End Set
    End Property

    Public Property IncludeReportSettings As Boolean
        Get
            Return Flag("IncludeReportSettings")
        End Get
        Set(value As Boolean)
            SetValue("IncludeReportSettings", IncludeReportSettings, value)
        End Set
    End Property

    Public Property DateSettings As Enums.DateSettings
        Get
            Return CType(CInt(If(Value("DateSettings"), 0)), Enums.DateSettings)
        End Get
        Set(value As Enums.DateSettings)
            SetValue("DateSettings", DateSettings, CInt(value))
        End Set
    End Property

    Public Property NumberOfDays As Integer
        Get
            Return CInt(If(Value("NumberOfDays"), 0))
        End Get
        Set(value As Integer)
            SetValue("NumberOfDays", NumberOfDays, value)
        End Set
    End Property

    Public Property FromDate As Date?
        Get
            Return CType(Value("FromDate"), Date?)
        End Get
        Set(value As Date?)
            SetValue("FromDate", FromDate, value)
        End Set
    End Property

    Public Property ToDate As Date?
        Get
            Return CType(Value("ToDate"), Date?)
        End Get
        Set(value As Date?)
            SetValue("ToDate", ToDate, value)
        End Set
    End Property

    Public Property SelectedTimeOnly As Boolean
        Get
            Return Flag("SelectedTimeOnly")
        End Get
        Set(value As Boolean)
            SetValue("SelectedTimeOnly", SelectedTimeOnly, value)
        End Set
    End Property

    Public Property AllPeople As Boolean
        Get
            Return Flag("AllPeople")
        End Get
        Set(value As Boolean)
            SetValue("AllPeople", AllPeople, value)
        End Set
    End Property

    Public Property AllCredentials As Boolean
        Get
            Return Flag("AllCredentials")
        End Get
        Set(value As Boolean)
            SetValue("AllCredentials", AllCredentials, value)
        End Set
    End Property

    Public Property AllTransactions As Boolean
        Get
            Return Flag("AllTransactions")
        End Get
        Set(value As Boolean)
            SetValue("AllTransactions", AllTransactions, value)
        End Set
    End Property

    Public Property AllDevices As Boolean
        Get
            Return Flag("AllDevices")
        End Get
        Set(value As Boolean)
            SetValue("AllDevices", AllDevices, value)
        End Set
    End Property

    Public Property AllSchedules As Boolean
        Get
            Return Flag("AllSchedules")
        End Get
        Set(value As Boolean)
            SetValue("AllSchedules", AllSchedules, value)
        End Set
    End Property

    Public Property RegionalTimeZone As String
        Get
            Return CStr(Value("RegionalTimeZone"))
        End Get
        Set(value As String)
            SetValue("RegionalTimeZone", RegionalTimeZone, value)
        End Set
    End Property
#End Region

#Region " Filters "
    Private Function Filters(ByRef list As TransactionReportFilterList, type As Enums.ReportFilterType) As TransactionReportFilterList
        If list Is Nothing Then list = New TransactionReportFilterList(Me, type)
        Return list
    End Function

    Public ReadOnly Property SiteFilters As TransactionReportFilterList
        Get
            Return Filters(_siteFilters, Enums.ReportFilterType.Site)
        End Get
    End Property

    Public ReadOnly Property TransactionFilters As TransactionReportFilterList
        Get
            Return Filters(_transactionFilters, Enums.ReportFilterType.Transaction)
        End Get
    End Property

    Public ReadOnly Property PeopleFilters As TransactionReportFilterList
        Get
            Return Filters(_peopleFilters, Enums.ReportFilterType.Person)
        End Get
    End Property

    Public ReadOnly Property CredentialFilters As TransactionReportFilterList
        Get
            Return Filters(_credentialFilters, Enums.ReportFilterType.Credential)
        End Get
    End Property

    ''' <summary>The filters of every device kind (panels, doors, readers, floors, zones ...).</summary>
    Public ReadOnly Property DeviceFilters As TransactionReportFilterList
        Get
            Return Filters(_deviceFilters, Enums.ReportFilterType.Panel)
        End Get
    End Property

    Public ReadOnly Property ScheduleFilters As TransactionReportFilterList
        Get
            Return Filters(_scheduleFilters, Enums.ReportFilterType.TimeZone)
        End Get
    End Property

    ''' <summary>The common optional fields the report shows (two at most).</summary>
    Public ReadOnly Property IncludedCommonOptionalFields As TransactionReportFilterList
        Get
            Return Filters(_optionalFieldFilters, Enums.ReportFilterType.CommonOptionalField)
        End Get
    End Property

    ''' <summary>The people of the person filters.</summary>
    Public ReadOnly Property ReportPeople As ObservableCollection(Of Person)
        Get
            If _reportPeople Is Nothing Then
                _reportPeople = New ObservableCollection(Of Person)(
                    PeopleFilters.Where(Function(f) f.Filter_ID.HasValue).Select(Function(f) PersonPool.GetPerson(f.Filter_ID.Value)).Where(Function(p) p IsNot Nothing))
            End If
            Return _reportPeople
        End Get
    End Property

    Private Iterator Function LoadedFilters() As IEnumerable(Of TransactionReportFilterList)
        For Each list In {_siteFilters, _transactionFilters, _peopleFilters, _credentialFilters, _deviceFilters, _scheduleFilters, _optionalFieldFilters}
            If list IsNot Nothing Then Yield list
        Next
    End Function

    Public Shared Function GetDevices(ByVal siteIDs As List(Of Guid)) As DataSet
        Return DAL.TransactionReport.GetDevices(siteIDs)
    End Function

    ''' <summary>The credentials that the credential filters name.</summary>
    Public Function GetSavedCredentials() As DataTable
        Return DAL.TransactionReport.GetSavedCredentials(CredentialFilters)
    End Function

    ''' <summary>True when a scheduled task runs this report; their names are added to taskList.</summary>
    Public Function IsScheduled(ByRef taskList As Text.StringBuilder) As Boolean
        Return DAL.TransactionReport.IsScheduled(ID, taskList)
    End Function

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged OrElse LoadedFilters.Any(Function(l) l.addedItems.Count > 0 OrElse l.Any(Function(f) f.WasModified))
        End Get
    End Property
#End Region

#Region " Save "
    Public Sub Save()
        Dim errors As New List(Of ValvivioValidationError)
        If Not Validate(errors) Then Throw New ValvivioValidationException(errors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim type = If(IsNew, Enums.SystemTransactionType.Added, Enums.SystemTransactionType.Updated)
        PreSave()
        Using connection As DbConnection = DAL.Common.GetNewConnection
            connection.Open()
            Using transaction As DbTransaction = connection.BeginTransaction
                Try
                    If _row.RowState = DataRowState.Detached Then DAL.TransactionReport.Add(_row)
                    DAL.TransactionReport.Save(_row, transaction)
                    For Each list In LoadedFilters()
                        list.Save(transaction)
                    Next
                    If _propertyHistory.Count > 0 Then
                        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), _propertyHistory)
                        _savedSystemTransaction.Save(transaction)
                    End If
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    transaction.Rollback()
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using
        AcceptChanges()
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.TransactionReport.AcceptChanges(_row)
        For Each list In LoadedFilters()
            list.AcceptChanges()
        Next
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _propertyHistory.Clear()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        For Each list In LoadedFilters()
            list.RejectChanges()
        Next
        _propertyHistory.Clear()
        RaisePropertyChangedEvents()
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim maxRowVersion = DAL.TransactionReport.GetMaxRowVersion()
        For Each list In LoadedFilters()
            list.Refresh(keepChanges)
        Next
        _reportPeople = Nothing
        CheckForChanges(maxRowVersion)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.TransactionReport.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function
#End Region

#Region " Report "
    ''' <summary>
    ''' Builds the report of the transactions from startDate to endDate (in RegionalTimeZone, or the
    ''' local zone when none is set) that pass this report's filters. An "All" setting drops its
    ''' filter.
    ''' </summary>
    Public Function MakeReport(startDate As Date, endDate As Date) As TransactionReportGenerator
        Dim settings As String = String.Empty
        Dim data As DataSet = ReportData(Enums.ReportFormat.pdf, startDate, endDate, settings)

        Dim report As New TransactionReportGenerator
        report.DataSource = data.Tables("Transactions")
        ' The graph counts come only when a graph was asked for and transactions were found.
        report.Graph1.Visible = data.Tables.Contains("TransactionCounter")
        If report.Graph1.Visible Then report.Graph1.DataSource = data.Tables("TransactionCounter")
        report.ReportSettingsHeader.Visible = IncludeReportSettings
        report.ReportSettings.Visible = IncludeReportSettings
        report.ReportSettings.Value = settings
        Return report
    End Function

    ''' <summary>
    ''' The same transactions as MakeReport, in the form the CSV export writes (bare optional field
    ''' values).
    ''' </summary>
    Public Function MakeExport(startDate As Date, endDate As Date) As DataTable
        Dim settings As String = String.Empty
        Return ReportData(Enums.ReportFormat.csv, startDate, endDate, settings).Tables("Transactions")
    End Function

    Private Function ReportData(format As Enums.ReportFormat, startDate As Date, endDate As Date, ByRef settings As String) As DataSet
        If Not Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports") Then Throw New Security.SecurityException

        Dim siteIDs = FilterIDs(SiteFilters)
        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))
        If startDate > endDate Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))

        Dim none As New List(Of TransactionReportFilter)
        Dim devices = If(AllDevices, none, DeviceFilters.ToList)
        Dim transactionTypes = If(AllTransactions, none, TransactionFilters.ToList).Select(Function(f) f.TransactionType).ToList
        Dim zone = If(String.IsNullOrEmpty(RegionalTimeZone), TimeZoneInfo.Local, TimeZoneInfo.FindSystemTimeZoneById(RegionalTimeZone))

        Dim data As DataSet = DAL.CreateReport.Transactions(format, siteIDs, startDate, endDate, transactionTypes,
            FilterIDs(If(AllSchedules, none, ScheduleFilters.ToList)), FilterIDs(If(AllPeople, none, PeopleFilters.ToList)),
            FilterIDs(If(AllCredentials, none, CredentialFilters.ToList)),
            FilterIDs(devices, Enums.ReportFilterType.Door, Enums.ReportFilterType.EPlexDoor, Enums.ReportFilterType.BestDoor, Enums.ReportFilterType.Reader,
                      Enums.ReportFilterType.AuxiliaryOutput, Enums.ReportFilterType.Input, Enums.ReportFilterType.IOCB, Enums.ReportFilterType.Floor,
                      Enums.ReportFilterType.Partition, Enums.ReportFilterType.Zone, Enums.ReportFilterType.Area),
            FilterIDs(devices, Enums.ReportFilterType.Panel), FilterIDs(devices, Enums.ReportFilterType.Door),
            FilterIDs(devices, Enums.ReportFilterType.EPlexDoor), FilterIDs(devices, Enums.ReportFilterType.BestDoor),
            FilterIDs(devices, Enums.ReportFilterType.AuxiliaryOutput), FilterIDs(devices, Enums.ReportFilterType.Input),
            FilterIDs(devices, Enums.ReportFilterType.IOCB), FilterIDs(devices, Enums.ReportFilterType.Floor),
            FilterIDs(devices, Enums.ReportFilterType.Reader), FilterIDs(devices, Enums.ReportFilterType.Partition),
            FilterIDs(devices, Enums.ReportFilterType.Zone), FilterIDs(devices, Enums.ReportFilterType.Area),
            FilterIDs(IncludedCommonOptionalFields),
            IncludeGraph, IncludeReportSettings, ApplicationSettings.AppSettings.MiddleNameEnabled, settings,
            False, SelectedTimeOnly, IncludePersonType, zone)
        If data Is Nothing Then Throw New ValvivioDatabaseConnectionLostException
        Return data
    End Function

    ''' <summary>The objects the filters name, only those of the given kinds when kinds are given.</summary>
    Private Shared Function FilterIDs(filters As IEnumerable(Of TransactionReportFilter), ParamArray types() As Enums.ReportFilterType) As List(Of Guid)
        Return filters.Where(Function(f) f.Filter_ID.HasValue AndAlso (types.Length = 0 OrElse types.Contains(f.FilterType))).Select(Function(f) f.Filter_ID.Value).ToList
    End Function
#End Region

End Class
