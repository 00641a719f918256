' Holds every lockdown loaded from the data layer, and adds or drops entries as the data layer
' reports lockdowns added or removed. The list also reloads itself on a timer that starts when the
' list is built. Each timer tick refreshes while keeping the user's pending changes and then
' rereads the interval from the settings.
Imports Valvivio.DAL

''' <summary>
''' Holds a collection of lockdowns.
''' </summary>
Public Class LockdownList
    Inherits HelperClasses.MTObservableCollection(Of Lockdown)
#Region " Fields "

    Private _refreshTimer As System.Timers.Timer
    ''' <summary>
    ''' The timer is created on first use with the configured refresh time, and its handler is
    ''' attached only then, so it is attached once.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As System.Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Friend Sub New()
        MyBase.New(DAL.Lockdown.GetLockdowns)

        AddHandler Valvivio.DAL.Lockdown.LockdownAdded, AddressOf LockdownAdded
        AddHandler Valvivio.DAL.Lockdown.LockdownRemoved, AddressOf LockdownRemoved

        RefreshTimer.Start()
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Every lockdown adds its errors to the same list, and a caller can pass its own list to read
    ''' them. Returns False if the list holds any entry, including entries it held before the call.
    ''' </summary>
    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)()
        For Each Item In Items
            Item.Validate(validationErrors)
        Next
        Return (validationErrors.Count = 0)
    End Function

    Public Shadows Sub Add(item As Lockdown)
        If item Is Nothing Then
            Throw New ArgumentNullException(paramName:=Nothing, message:="Please provide a lockdown")
        ElseIf Contains(item) Then
            Throw New ArgumentException("This lockdown already exists")
        Else
            MyBase.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' A lockdown not in the list is ignored without error.
    ''' </summary>
    Public Sub Delete(item As Lockdown)
        If item Is Nothing Then
            Throw New ArgumentNullException(paramName:=Nothing, message:="Please provide a lockdown")
        ElseIf Contains(item) Then
            item.Delete()
            Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' Refresh all lockdowns.
    ''' </summary>
    ''' <param name="keepChanges">Keep the changes being done by the user. Defaults to False.</param>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' When the database cannot be reached the refresh is skipped and the current items stay as
        ' they are.
        If DatabaseState.CanConnect Then
            DAL.Lockdown.Populate(keepChanges)
            For Each Item In Items
                Item.Refresh(False)
            Next
        End If
    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Added with MyBase.Add, which skips the null and duplicate checks of the shadowed Add.
    ''' </summary>
    Private Sub LockdownAdded(row As DataRow, e As EventArgs)
        MyBase.Add(New Lockdown(row))
    End Sub

    ''' <summary>
    ''' An ID not in the list is ignored.
    ''' </summary>
    Private Sub LockdownRemoved(sender As Guid, e As EventArgs)
        Dim index = Items.ToList.FindIndex(Function(x As Lockdown) Equals(x.ID, sender))
        If index >= 0 Then
            RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' Runs on each timer tick, on a thread-pool thread, since System.Timers.Timer raises Elapsed
    ''' there when no SynchronizingObject is set.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As Timers.ElapsedEventArgs)
        Refresh(True)
        ' Rereading the setting after each refresh lets a changed refresh time take effect from
        ' the next tick.
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

#End Region

End Class
