Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Threading

''' <summary>
''' Loads people seen at the current user's sites since a chosen number of days back. It reloads
''' every 5 seconds, until it is disposed, and whenever the filter or day count changes.
''' </summary>
Friend Class PeopleLastSeenStatusViewModel
    Implements INotifyPropertyChanged, IDisposable

    Property Title As Object

    ''' <summary>
    ''' Created on first read; reading it hooks Tick and starts the timer.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshPeopleLastSeen
                _refreshTimer.Interval = New TimeSpan(0, 0, 5)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property
    Private _refreshTimer As DispatcherTimer

    Public ReadOnly Property FilterCriteria As PersonSearchCriteria
        Get
            Return _filterCriteria
        End Get
    End Property
    Private _filterCriteria As New PersonSearchCriteria

    Private _source As DataTable
    Private _lookBackDays As Integer
    Public Property SelectedLookBackDays As Integer
        Get
            Return _lookBackDays
        End Get
        Set(value As Integer)
            ' Reloads at once rather than waiting for the next tick.
            _lookBackDays = value
            RefreshPeopleLastSeen()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedLookBackDays)))
        End Set
    End Property

    Private _lookBackDayOptions As New List(Of Integer) From {1, 2, 3, 4, 5, 6, 7}
    Public ReadOnly Property LookBackDayOptions As List(Of Integer)
        Get
            Return _lookBackDayOptions
        End Get
    End Property

    Public ReadOnly Property Source As DataView
        Get
            ' Nothing until the first successful load.
            Return If(Me._source IsNot Nothing, Me._source.DefaultView, Nothing)
        End Get
    End Property

    Public Sub New()
        RefreshTimer.Start()
        AddHandler _filterCriteria.PropertyChanged, AddressOf FilterPropertyChanged
    End Sub

    Private Sub RefreshPeopleLastSeen()
        ' Without a ValvivioPrincipal on the thread, nothing is loaded and Source keeps its last
        ' table.
        Dim kp As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If kp IsNot Nothing Then
            Dim sites = New List(Of Guid)
            For Each s In kp.Sites
                sites.Add(s.ID)
            Next
            ' With no sites nothing is queried, and the previous table stays.
            If sites.Count = 0 Then Exit Sub
            ' The window starts at midnight N days back. With 3 days on a Wednesday afternoon, it
            ' starts Sunday 00:00. While the day count is still 0, it starts at today's midnight.
            Me._source = CreateReport.PeopleInOutStatus(sites, Now.Date.AddDays(-Me.SelectedLookBackDays), Me.FilterCriteria)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Source)))
        End If
    End Sub

    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RefreshPeopleLastSeen()
    End Sub

    Public Sub Refresh()
        RefreshPeopleLastSeen()
    End Sub

    ''' <summary>
    ''' Stops the 5-second reload. The pane calls this when it is closed, as a closed pane is
    ''' never shown again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RefreshTimer.Stop()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
