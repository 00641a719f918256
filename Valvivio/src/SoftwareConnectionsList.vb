' Keeps an observable list of software connections in step with the data layer. It starts from the
' supplied or loaded connections and adds or removes entries as the data layer reports row
' changes. Every 500 ms it repopulates the data and has each entry re-raise its property
' notifications. Construction attaches the handler and starts the timer; Dispose detaches and
' releases both.
Imports System.Timers

Public Class SoftwareConnectionsList
    Inherits HelperClasses.MTObservableCollection(Of SoftwareConnection)
    Implements IDisposable


#Region "Constructors"
    Public Sub New()
        Me.New(DAL.SoftwareConnections.GetAllLogIns)
    End Sub

    Public Sub New(ByVal list As List(Of SoftwareConnection))
        MyBase.New(list)
        ' The handler stays attached until Dispose runs, so an undisposed list keeps receiving row
        ' changes.
        AddHandler DAL.SoftwareConnections.SoftwareConnectionChanged, AddressOf OnSoftwareConnectionChanged
        RefreshTimer.Start()
    End Sub
    Public Sub New(ByVal collection As IEnumerable(Of SoftwareConnection))
        MyBase.New(collection)
        AddHandler DAL.SoftwareConnections.SoftwareConnectionChanged, AddressOf OnSoftwareConnectionChanged
        RefreshTimer.Start()
    End Sub

#End Region

#Region "Private Members"
    Private _refreshTimer As Timer
    Private _stillRefreshing As Boolean = False
    Private ReadOnly _refreshLock As New Object
#End Region

#Region "Properties"

    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                ' Elapsed arrives on thread-pool threads at this 500 ms interval, so ticks can
                ' overlap when a refresh runs longer.
                _refreshTimer = New Timer(500)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

#End Region

#Region "Public Methods"
    Public Sub Refresh()
        DAL.SoftwareConnections.Populate()
        For Each connection In Items
            connection.CheckForChanges()
        Next
    End Sub
#End Region

#Region "Private Methods"
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        SyncLock _refreshLock
            ' A tick that finds a refresh still running is skipped rather than queued, so at most
            ' one timer-driven Refresh runs at a time; Finally clears the flag even if Refresh
            ' throws.
            If _stillRefreshing = True Then Exit Sub
            _stillRefreshing = True
        End SyncLock
        Try
            Refresh()
        Finally
            _stillRefreshing = False
        End Try
    End Sub
    Private Sub OnSoftwareConnectionChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Dim removedLogin = Me.FirstOrDefault(Function(x) x.Equals(e.Row))
        ' A delete removes the match if one was found; an add wraps the row in a new
        ' SoftwareConnection only when no match was found; any other action is ignored.
        Select Case e.Action
            Case DataRowAction.Delete
                If removedLogin IsNot Nothing Then Remove(removedLogin)
            Case DataRowAction.Add
                If removedLogin Is Nothing Then Add(New SoftwareConnection(e.Row))
        End Select
    End Sub
#End Region

#Region "IDisposable"

    Private disposedValue As Boolean

    ''' <summary>
    ''' The refresh timer is released and the row event handler is detached here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call detaches the handler and disposes the timer; later calls just set
        ' the flag again.
        If Not disposedValue Then
            RemoveHandler DAL.SoftwareConnections.SoftwareConnectionChanged, AddressOf OnSoftwareConnectionChanged
            If _refreshTimer IsNot Nothing Then
                _refreshTimer.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
