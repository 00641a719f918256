''' <summary>
''' Keeps an observable list of MemoryView rows for one principal in step with the data layer. The
''' constructor loads the principal's rows, starts a one-second timer that asks the data layer to
''' repopulate, and subscribes to the data layer's shared RowAdded and RowDeleted events. Those
''' handlers add or remove items whose Principal_ID matches the owner. Dispose unhooks those events,
''' removes the principal's rows through the data layer and disposes the timer.
''' </summary>
Public Class MemoryViewList
    Inherits HelperClasses.MTObservableCollection(Of MemoryView)
    Implements IDisposable
    ''' <summary>
    ''' Held as Object, so ID is resolved late-bound in Refresh and RemoveAll, while RowAdded and
    ''' RowRemoved cast it to Base.
    ''' </summary>
    Private _parent As Object

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

#Region " Constructor "

    Public Sub New(KP As ValvivioPrincipal)
        MyBase.New(DAL.MemoryView.GetMemoryView(KP.ID))
        _parent = KP
        RefreshTimer.Start()
        AddHandler DAL.MemoryView.RowDeleted, AddressOf RowRemoved
        AddHandler DAL.MemoryView.RowAdded, AddressOf RowAdded
    End Sub

#End Region

    Private _refreshTimer As System.Timers.Timer
    Private ReadOnly Property RefreshTimer() As System.Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Timers.Timer(1000)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Overloads Sub RowAdded(row As System.Data.DataRow)
        Dim parentPrincipalID As Guid = Nothing
        parentPrincipalID = CType(row("Principal_ID"), Guid)
        ' The events are shared by every list, so each handler acts only on rows that belong to
        ' its own principal.
        If Object.Equals(DirectCast(Me._parent, Base).ID, parentPrincipalID) Then
            Add(New MemoryView(row))
        End If
    End Sub

    Private Sub RowRemoved(row As System.Data.DataRow)
        ' Deleted rows are read through DataRowVersion.Original, since their current values are no
        ' longer available.
        Dim parentPrincipalID = CType(row("Principal_ID", DataRowVersion.Original), Guid)

        If Object.Equals(DirectCast(Me._parent, Base).ID, parentPrincipalID) Then
            Dim tmp = MyBase.Items.ToList().FindIndex(Function(x As MemoryView) Object.Equals(x.ID, row("ID", DataRowVersion.Original))) 'figure out the index of the item in our collection to remove
            ' FindIndex returns -1 when no item matches, and then nothing is removed.
            If tmp >= 0 And tmp < MyBase.Items.Count Then
                If tmp >= 0 Then Remove(MyBase.Items(tmp))
            End If
        End If
    End Sub

    Private Sub AutoRefresh(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Called from the timer's Elapsed event once every second.
        Me.Refresh(True)
    End Sub

    Public Overloads Sub Refresh(Optional keepChanges As Boolean = False)
        DAL.MemoryView.MemoryViewerPopulate(Me._parent.ID, True)
    End Sub



    Public Sub RemoveAll()
        DAL.MemoryView.RemoveAll(Me._parent.ID)
    End Sub


    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeat calls do nothing; without the unhooking, the shared events
        ' would keep this list alive and still reacting to rows.
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler DAL.MemoryView.RowDeleted, AddressOf RowRemoved
                RemoveHandler DAL.MemoryView.RowAdded, AddressOf RowAdded
                RemoveAll()
            End If

            ' The timer is disposed whether or not disposing is True.
            If _refreshTimer IsNot Nothing Then
                _refreshTimer.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
