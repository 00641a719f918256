Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Data
Imports Valvivio.Enums

Friend Class ApplicationSettingsViewModel
    Inherits ViewModelBase

    Public Sub New()

    End Sub

    Private _masterHolidays As ObservableCollection(Of MasterHoliday)
    ''' <summary>
    ''' Returns the MasterHolidays from the ApplicationSettings. Caches the MasterHolidays locally so that
    ''' only one list exists per application instance. Master Holidays can be added and removed by the user
    ''' and saved or discarded before closing the application.
    ''' </summary>
    Public ReadOnly Property MasterHolidays As ObservableCollection(Of MasterHoliday)
        Get
            If _masterHolidays Is Nothing Then
                ' The copy is a new collection, so adding or removing items here leaves the
                ' membership of ApplicationSettings.MasterHolidays unchanged.
                _masterHolidays = New ObservableCollection(Of MasterHoliday)(ApplicationSettings.MasterHolidays)
            End If
            Return _masterHolidays
        End Get
    End Property

    Private _commonOptFields As ObservableCollection(Of OptionalField)
    ''' <summary>
    ''' Returns the CommonOptionalFields from the ApplicationSettings. Caches the CommonOptionalFields locally so that
    ''' only one list exists per application instance. Common Optional Fields can be added and removed by the user
    ''' and saved or discarded before closing the application.
    ''' </summary>
    Public ReadOnly Property CommonOptionalFields As ObservableCollection(Of OptionalField)
        Get
            If _commonOptFields Is Nothing Then
                _commonOptFields = New ObservableCollection(Of OptionalField)(ApplicationSettings.CommonOptionalFields)
                ' The sort is applied to the default view of this collection.
                ' CommonOptionalFieldsList returns that same default view, so it shows fields
                ' ordered by Name.
                Dim view As ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(_commonOptFields)
                view.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            End If
            Return _commonOptFields
        End Get
    End Property

    Public ReadOnly Property CommonOptionalFieldsList() As ICollectionView
        Get
            ' Reading CommonOptionalFields first ensures the cached copy and its Name sort exist
            ' before the view is returned.
            Return CollectionViewSource.GetDefaultView(Me.CommonOptionalFields)
        End Get
    End Property

    Private _customTransactionNames As ObservableCollection(Of CustomTransactionName)
    ''' <summary>
    ''' Returns the CustomTransactionNames from the ApplicationSettings. Caches the CustomTransactionNames locally so that
    ''' only one list exists per application instance. Custom Transaction Names can be added and removed by the user
    ''' and saved or discarded before closing the application.
    ''' </summary>
    Public ReadOnly Property CustomTransactionNames As ObservableCollection(Of CustomTransactionName)
        Get
            If _customTransactionNames Is Nothing Then
                _customTransactionNames = New ObservableCollection(Of CustomTransactionName)(ApplicationSettings.CustomTransactionNames)
            End If
            Return _customTransactionNames
        End Get
    End Property

    Private _personTypes As ObservableCollection(Of PersonType)
    ''' <summary>
    ''' Returns the PersonTypes from the ApplicationSettings. Caches the PersonTypes locally so that
    ''' modifications are recorded with change notification. Person Types can be added and removed by the user
    ''' and saved or discarded before closing the application.
    ''' </summary>
    Public ReadOnly Property PersonTypes As ObservableCollection(Of PersonType)
        Get
            If _personTypes Is Nothing Then
                _personTypes = New ObservableCollection(Of PersonType)(ApplicationSettings.PersonTypes)
            End If
            Return _personTypes
        End Get
    End Property

    ''' <summary>
    ''' Returns the DeviceStatusImages from the ApplicationSettings.
    ''' </summary>
    Public ReadOnly Property DeviceStatusImages As ICollectionView
        Get
            ' There is no local copy. The view wraps the settings collection itself.
            Return CollectionViewSource.GetDefaultView(ApplicationSettings.DeviceStatusImages)
        End Get
    End Property

    ''' <summary>
    ''' Returns the Default Device Images from the ApplicationSettings.
    ''' </summary>
    Public ReadOnly Property DefaultDeviceImages As ICollectionView
        Get
            Return CollectionViewSource.GetDefaultView(ApplicationSettings.DefaultDeviceImages)
        End Get
    End Property

    Private _siteOptFields As ObservableCollection(Of OptionalField)

    ''' <summary>
    ''' Returns the Site Optional Fields from the ApplicationSettings. Caches the Site Optional Fields locally so that
    ''' only one list exists per application instance. Site Optional Fields can be added and removed by the user
    ''' and saved or discarded before closing the application.
    ''' </summary>
    Public ReadOnly Property SiteOptionalFields As ObservableCollection(Of OptionalField)
        Get
            If _siteOptFields Is Nothing Then
                ' The copy is a new collection, so adding or removing items here leaves the
                ' membership of ApplicationSettings.SiteOptionalFields unchanged.
                _siteOptFields = New ObservableCollection(Of OptionalField)(ApplicationSettings.SiteOptionalFields)
                ' SiteOptionalFieldsList returns this same default view, so it shows fields
                ' ordered by Name.
                Dim view As ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(_siteOptFields)
                view.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            End If
            Return _siteOptFields
        End Get
    End Property

    Public ReadOnly Property SiteOptionalFieldsList() As ICollectionView
        Get
            Return CollectionViewSource.GetDefaultView(Me.SiteOptionalFields)
        End Get
    End Property


    Private _scheduledTasks As ObservableCollection(Of ScheduledTask)
    Public ReadOnly Property ScheduledTasks As ObservableCollection(Of ScheduledTask)
        Get
            ' Only the copy is cached. The restore and site filtering below run on every read and
            ' remove tasks from the cached copy, so a removed task does not return for the life of
            ' this instance.
            If _scheduledTasks Is Nothing Then _scheduledTasks = New ObservableCollection(Of ScheduledTask)(ApplicationSettings.ScheduledTasks)
            ' If there is no restore task, Remove(Nothing) removes nothing.
            Dim restoreTask As ScheduledTask = _scheduledTasks.FirstOrDefault(Function(x) x.Type = ScheduleType.RestoreDatabase)
            _scheduledTasks.Remove(restoreTask)
            ' Removals are collected first because removing from _scheduledTasks inside its own
            ' For Each would invalidate the enumerator.
            Dim removeList As New List(Of ScheduledTask)
            For Each task As ScheduledTask In _scheduledTasks
                Dim report As TransactionReport = task.TransactionReport
                If report IsNot Nothing Then
                    ' A task with a report is hidden when any of its site filters names a site
                    ' that is not in the principal's Sites. Tasks without a report, or without
                    ' site filters, stay.
                    If report.SiteFilters IsNot Nothing And TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites IsNot Nothing Then
                        For Each filter As TransactionReportFilter In report.SiteFilters
                            Dim filterID As Guid = filter.Filter_ID.Value
                            If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, filterID)) Is Nothing Then
                                ' A task is added once per unmatched filter, so later Remove calls
                                ' for the same task find nothing.
                                removeList.Add(task)
                            End If
                        Next
                    End If
                End If
            Next
            For Each task As ScheduledTask In removeList
                _scheduledTasks.Remove(task)
            Next
            Return _scheduledTasks
        End Get
    End Property

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

End Class
