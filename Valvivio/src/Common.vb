' Defines a family of exception types, a door search criteria object that reruns a room
' availability search when its filters change, and a module that sends callbacks to a UI
' dispatcher. Every DoorSearchCriteria setter goes through OnPropertyChanged. That method raises
' PropertyChanged through MTDispatchHelper.BeginInvoke and, when auto-refresh is on, calls Search.
' Search uses _isSearching and _needsResultsRefresh so that requests arriving during a running
' search collapse into one follow-up search instead of overlapping. Until
' MTDispatchHelper.Initialize is given a Dispatcher, every action runs inline on the calling
' thread.
Imports System.Reflection
Imports Valvivio.CustomFieldData
Imports Valvivio.ReportManagement
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Windows.Threading

''' <summary>
''' Each exception type below adds no data and only forwards to the two System.Exception
''' constructors, so callers tell failures apart by type alone.
''' </summary>
Public Class ValvivioConcurrencyException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class PasswordComplexityException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class ValvivioClientOutOfDateException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class ValvivioDatabaseVersionException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class FailedLoginAttemptsExceededException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class NoLicensesAvailableException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class InvalidLoginException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class ValvivioDatabaseException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ValvivioDatabaseConnectionLostException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ItemAlreadyDeleted
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ValvivioImportingAuditException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ValvivioEPlexProgramException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

#Region "Searchable Controls"
Public Class DoorSearchCriteria
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' When true, a change to any property other than the two results properties starts a search;
    ''' it is set by the constructor and cleared only for the duration of Clear.
    ''' </summary>
    Private _refreshResultsOnPropertyChange As Boolean
    ''' <summary>
    ''' Marks that a search is running, so re-entrant requests are deferred instead of starting a
    ''' second DAL call.
    ''' </summary>
    Private _isSearching As Boolean
    ''' <summary>
    ''' Set when a search is requested while one is running; Search consumes it after finishing and
    ''' searches once more.
    ''' </summary>
    Private _needsResultsRefresh As Boolean
    ''' <summary>
    ''' Starts as an empty table so bindings have something before the first search; each Search
    ''' replaces the reference rather than filling it.
    ''' </summary>
    Private _searchResults As New DataTable

    Public Property DoorGroupName As String
        Get
            Return _doorGroupName
        End Get
        Set(value As String)
            _doorGroupName = value
            OnPropertyChanged(New PropertyChangedEventArgs("DoorGroupName"))
        End Set
    End Property
    Private _doorGroupName As String

    Public Property DoorName As String
        Get
            Return _doorName
        End Get
        Set(value As String)
            _doorName = value
            OnPropertyChanged(New PropertyChangedEventArgs("DoorName"))
        End Set
    End Property
    Private _doorName As String

    Public Property DoorNotes As String
        Get
            Return _doorNotes
        End Get
        Set(value As String)
            _doorNotes = value
            OnPropertyChanged(New PropertyChangedEventArgs("DoorNotes"))
        End Set
    End Property
    Private _doorNotes As String

    Public Property OccupationState As Enums.RoomOccupationState
        Get
            Return _occupationState
        End Get
        Set(value As Enums.RoomOccupationState)
            _occupationState = value
            OnPropertyChanged(New PropertyChangedEventArgs("OccupationState"))
        End Set
    End Property
    Private _occupationState As Enums.RoomOccupationState

    Public Property CardNumber As String
        Get
            Return _cardNumber
        End Get
        Set(value As String)
            _cardNumber = value
            OnPropertyChanged(New PropertyChangedEventArgs("CardNumber"))
        End Set
    End Property
    Private _cardNumber As String

    Public Property BESTCardNumber As Integer
        Get
            Return _bestCardNumber
        End Get
        Set(value As Integer)
            _bestCardNumber = value
            OnPropertyChanged(New PropertyChangedEventArgs("BESTCardNumber"))
        End Set
    End Property
    Private _bestCardNumber As Integer

    Public Property PersonName As String
        Get
            Return _personName
        End Get
        Set(value As String)
            _personName = value
            OnPropertyChanged(New PropertyChangedEventArgs("PersonName"))
        End Set
    End Property
    Private _personName As String

    Public Property SiteID As Guid
        Get
            Return _siteID
        End Get
        Set(value As Guid)
            _siteID = value
            OnPropertyChanged(New PropertyChangedEventArgs("SiteID"))
        End Set
    End Property
    Private _siteID As Guid

    Public Property SortOn As String
        Get
            ' An unset value reads as "DoorName", and the getter stores that default.
            If String.IsNullOrEmpty(_sortOn) Then
                _sortOn = "DoorName"
            End If
            Return _sortOn
        End Get
        Set(value As String)
            ' Only "DoorName" is accepted: any other value, including Nothing, is replaced, so
            ' SortOn is always "DoorName".
            If value <> "DoorName" Then
                value = "DoorName"
            End If
            _sortOn = value
            OnPropertyChanged(New PropertyChangedEventArgs("SortOn"))
        End Set
    End Property
    Private _sortOn As String

    Public Property SortDirection As String
        Get
            If String.IsNullOrEmpty(_sortDirection) Then
                _sortDirection = "ASC"
            End If
            Return _sortDirection
        End Get
        Set(value As String)
            ' Input is case-insensitive, so "desc" is stored as "DESC" and anything else, such as
            ' "up", becomes "ASC"; setting Nothing throws because ToUpper is called on it.
            value = value.ToUpper
            If Not (value = "ASC" Or value = "DESC") Then
                value = "ASC"
            End If
            _sortDirection = value
            OnPropertyChanged(New PropertyChangedEventArgs("SortDirection"))
        End Set
    End Property
    Private _sortDirection As String

    ''' <summary>
    ''' Both results properties return the same table; only the "SearchResultsTable" name is ever
    ''' raised as changed.
    ''' </summary>
    Public ReadOnly Property SearchResultsTable As DataTable
        Get
            Return _searchResults
        End Get
    End Property
    Public ReadOnly Property SearchResults As DataTable
        Get
            Return _searchResults
        End Get
    End Property

    ''' <summary>
    ''' The parameterless form leaves auto-refresh off, so setters only raise notifications.
    ''' </summary>
    Public Sub New()
        Me.New(False)
    End Sub

    Public Sub New(ByVal refreshResultsOnPropertyChange As Boolean)
        _refreshResultsOnPropertyChange = refreshResultsOnPropertyChange
    End Sub

    ''' <summary>
    ''' Auto-refresh is suspended while the filters reset, so seven setter calls cause one search
    ''' instead of seven; SiteID and BESTCardNumber keep their current values.
    ''' </summary>
    Public Sub Clear()
        Dim currentRefreshValue As Boolean = _refreshResultsOnPropertyChange
        _refreshResultsOnPropertyChange = False
        Me.OccupationState = Enums.RoomOccupationState.Vacant
        Me.DoorGroupName = Nothing
        Me.DoorName = Nothing
        Me.DoorNotes = Nothing
        Me.CardNumber = Nothing
        Me.PersonName = Nothing
        Me.SortDirection = "ASC"
        Me.SortOn = "DoorName"
        _refreshResultsOnPropertyChange = currentRefreshValue
        Search()
        RaiseResultsChangeNotification()
    End Sub

    ''' <summary>
    ''' If a search is already running, this only flags a refresh and returns the current, possibly
    ''' stale, table.
    ''' </summary>
    Public Function Search() As DataTable
        ' Records whether this call set _isSearching, so Finally clears only a flag this call
        ' owns.
        Dim startedSearch As Boolean = False
        Try
            If Not _isSearching Then
                _isSearching = True
                startedSearch = True
                ' TryCast yields Nothing instead of throwing when the thread principal is not
                ' a ValvivioPrincipal.
                _searchResults = DAL.BestDoor.SearchRoomAvailability(TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal), Me)
                ' Cleared before the follow-up call, otherwise the nested Search would see a
                ' search in progress and only set the flag again.
                _isSearching = False
                If _needsResultsRefresh Then
                    _needsResultsRefresh = False
                    Search()
                End If
            Else
                _needsResultsRefresh = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Ensures the guard is released even when the DAL call throws, so later searches are
            ' not blocked forever.
            If startedSearch Then _isSearching = False
        End Try
        Return _searchResults
    End Function

    ''' <summary>
    ''' Search never raises this notification, so callers run it after searching to make bound views
    ''' reread the table.
    ''' </summary>
    Public Sub RaiseResultsChangeNotification()
        OnPropertyChanged(New PropertyChangedEventArgs("SearchResultsTable"))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The event may be raised asynchronously on the dispatcher thread, after this method returns,
    ''' while any triggered search runs synchronously on the calling thread.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(
            Sub()
                RaiseEvent PropertyChanged(Me, e)
            End Sub
        )
        ' The results properties are excluded so that announcing new results does not start yet
        ' another search.
        If String.Compare(e.PropertyName, "SearchResults") <> 0 AndAlso String.Compare(e.PropertyName, "SearchResultsTable") <> 0 AndAlso _refreshResultsOnPropertyChange Then
            If Not _isSearching Then
                Me.Search()
            Else
                _needsResultsRefresh = True
            End If
        End If
    End Sub
End Class
#End Region

#Region "Environment"

#End Region

#Region "Custom Fields"

#End Region

#Region "Dispatching Helper"
''' <summary>
''' Holds one dispatcher for the whole process; Initialize replaces it on each call.
''' </summary>
Public Module MTDispatchHelper
    Private _dispatcherInstance As Dispatcher

    Public Sub Initialize(d As Dispatcher)
        _dispatcherInstance = d
    End Sub

    ''' <summary>
    ''' With no dispatcher set, every thread counts as having access.
    ''' </summary>
    Public Function CheckAccess() As Boolean
        If _dispatcherInstance Is Nothing Then
            Return True
        Else
            Return _dispatcherInstance.CheckAccess()
        End If
    End Function

    ''' <summary>
    ''' Runs the action immediately when there is no dispatcher or the caller is already on its
    ''' thread; otherwise it queues the action and returns without waiting.
    ''' </summary>
    Public Sub BeginInvoke(a As System.Action)
        If _dispatcherInstance Is Nothing Then
            a()
        ElseIf CheckAccess() Then
            a()
        Else
            _dispatcherInstance.BeginInvoke(a)
        End If
    End Sub
End Module
#End Region
