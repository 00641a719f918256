''' <summary>
''' Keeps one panel's package history as an observable list with the newest entry first. The list is
''' loaded from the DAL in the constructor, after which DAL add and delete events insert or remove
''' entries for this panel only. Refresh repopulates through the DAL, asks each package to check its
''' status history, and updates LastRefresh, which raises PropertyChanged. Dispose unhooks the DAL
''' handlers, disposes the timer and clears the parent.
''' </summary>
Public Class PackageHistoryList : Inherits HelperClasses.MTObservableCollection(Of PendingPackage)
    Implements IDisposable

    ''' <summary>
    ''' Holds the Panel; Dispose sets it to Nothing, and StartRefreshing and StopRefreshing treat
    ''' that as disposed.
    ''' </summary>
    Private _parent
    Private _refreshTimer As System.Timers.Timer
    Private refreshTime As Integer
    Private _lastRefresh As Date = DateTime.Now
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

    Public Sub New(Panel As Panel)
        MyBase.New(DAL.ServerPackageHistory.GetPanelPackagesHistory(Panel.ID))
        _parent = Panel
        AddHandler DAL.ServerPackageHistory.PackageHistoryDeleted, AddressOf PackageRemoved
        AddHandler DAL.ServerPackageHistory.PackageHistoryAdded, AddressOf PackageAdded
    End Sub

    Private Sub StartRefreshing(frequency As Integer)
        If _parent Is Nothing Then Throw New ObjectDisposedException("PendingPackagesHistoryList")
        refreshTime = frequency
        RefreshTimer.Start()
    End Sub

    Private Sub StopRefreshing()
        If _parent Is Nothing Then Throw New ObjectDisposedException("PendingPackagesHistoryList")
        RefreshTimer.Stop()
    End Sub

    Private ReadOnly Property RefreshTimer As System.Timers.Timer
        Get

            If _refreshTimer Is Nothing Then
                ' Created once using the refreshTime set by StartRefreshing, so a later call with
                ' a different frequency does not change this timer's interval.
                _refreshTimer = New System.Timers.Timer(refreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If

            Return _refreshTimer
        End Get
    End Property

    Public Property LastRefresh As Date
        Get
            Return _lastRefresh
        End Get
        Private Set(value As Date)
            _lastRefresh = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LastRefresh"))
        End Set
    End Property

    Private Sub PackageAdded(row As DataRow)
        'Create a package
        Dim panelID As Guid = If(IsDBNull(row.Item("Panel_ID")), Nothing, CType(row.Item("Panel_ID"), Guid))

        If Equals(_parent.ID, panelID) Then
            ' Inserted at index 0 so the newest package comes first.
            MyBase.InsertItem(0, New PendingPackage(row))
        End If

    End Sub

    Private Sub PackageRemoved(row As DataRow)

        ' Original versions are read because reading the current values of a deleted DataRow
        ' throws.
        Dim panelID As Guid = If(IsDBNull(row.Item("Panel_ID", DataRowVersion.Original)), Nothing, CType(row.Item("Panel_ID", DataRowVersion.Original), Guid))
        If Equals(CType(_parent, Base).ID, panelID) Then
            Dim index As Integer = Items.ToList.FindIndex(Function(x) Equals(x.ID, row.Item("ID", DataRowVersion.Original)))

            If index >= 0 And index < Items.Count AndAlso index >= 0 Then
                Remove(Items(index))
            End If

        End If

    End Sub

    Private Sub AutoRefresh(sender As Object, e As System.Timers.ElapsedEventArgs)
        Refresh()
        LastRefresh = DateTime.Now
    End Sub

    Public Sub Refresh()
        ' Packages are re-checked and LastRefresh updated only when populate returns True.
        If DAL.ServerPackageHistory.PanelPackagesHistoryPopulate(_parent.ID) = True Then

            For Each p As PendingPackage In Items
                p.CheckStatusHistoryChange()
            Next

            LastRefresh = DateTime.Now
        End If
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls


    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler DAL.ServerPackageHistory.PackageHistoryDeleted, AddressOf PackageRemoved
                RemoveHandler DAL.ServerPackageHistory.PackageHistoryAdded, AddressOf PackageAdded
            End If

            ' The timer is disposed whether or not Dispose was called explicitly.
            If _refreshTimer IsNot Nothing Then _refreshTimer.Dispose()
            _parent = Nothing

        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
