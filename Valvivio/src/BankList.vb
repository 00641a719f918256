' Keeps the banks of one site in an observable collection and keeps it in step with the database.
' The constructor loads the site's banks through DAL.Bank. It then listens to shared DAL row added
' and deleted events and starts a timer. The timer refreshes the list in the background. Banks
' enter the list only through Create and leave it only through Delete, and both check the current
' principal's roles. The site-wide Delete parks removed banks in _deletedItems, so that
' AcceptChanges can commit them or RejectChanges can put them back.
Imports Valvivio.HelperClasses

Public Class BankList
    Inherits MTObservableCollection(Of Bank)

    Private parent As Site
    ''' <summary>
    ''' Created on first use by RefreshTimer, so the Elapsed handler is attached exactly once.
    ''' </summary>
    Private _refreshTimer As Timers.Timer
    ''' <summary>
    ''' Banks removed by the site-wide Delete, kept until AcceptChanges or RejectChanges empties the
    ''' list.
    ''' </summary>
    Private _deletedItems As List(Of Bank) = New List(Of Bank)


    Public Event ItemChanged(sender As Bank)
    ''' <summary>
    ''' Set while a refresh runs. It is read and set under _refreshLock so that a timer tick that
    ''' overlaps a running refresh returns at once.
    ''' </summary>
    Private _isRefreshing As Boolean
    Private ReadOnly _refreshLock As New Object

    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                ' Elapsed fires on a thread-pool thread, so AutoRefresh runs beside any caller of
                ' Refresh.
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If

            Return _refreshTimer
        End Get
    End Property


    Protected Friend Sub New(ByVal parentSite As Site)
        ' The base collection starts with the banks DAL.Bank returns for this site.
        MyBase.New(DAL.Bank.GetBanks(parentSite))

        parent = parentSite
        ' These events belong to DAL.Bank, not to this list, so both handlers filter by site or by
        ' ID.
        AddHandler DAL.Bank.RowDeletedEvent, AddressOf RowDeletedEventHandler
        AddHandler DAL.Bank.RowAddedEvent, AddressOf RowAddedEventHandler

        RefreshTimer.Start()
    End Sub

    Public Overloads Sub Add(ByVal item As Bank)
        ' Hides the base Add so callers cannot insert a bank that bypasses the role check and the
        ' rejection handler.
        Throw New NotImplementedException("Please use the Create method instead")

    End Sub

    Public Overloads Function Create(ByVal numberOfFloors As Integer) As Bank
        ' The principal must be a ValvivioPrincipal holding "Add-Banks".
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Banks") Then
            Throw New Security.SecurityException()
        End If

        Dim item As New Bank(parent, numberOfFloors)
        ' If the new bank is later rejected, BankRejectedEventHandler drops it from this list.
        AddHandler item.BankRejectedEvent, AddressOf BankRejectedEventHandler

        MyBase.Add(item)
        Return item
    End Function

    Public Overloads Function Remove(ByVal item As Bank) As Boolean
        Throw New NotImplementedException("Please use the Delete method to delete the bank")

    End Function

    Public Overloads Function Delete(ByVal item As Bank)
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Banks") Then
            Throw New Security.SecurityException()
        End If

        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a bank")


        ' A bank that is not in this list returns False and nothing is deleted.
        If Not MyBase.Contains(item) Then Return False

        ' A saved bank is deleted through the data layer. A bank that was never saved only needs
        ' its pending changes rejected.
        If Not item.IsNew Then
            item.Delete()
        Else
            item.RejectChanges()
        End If

        Return MyBase.Remove(item)
    End Function

    Protected Friend Overloads Sub Delete()
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New Security.SecurityException()
        End If

        ' Each bank is deleted with False and remembered, so RejectChanges can restore it before
        ' the list is cleared.
        For Each d In Items
            _deletedItems.Add(d)
            d.Delete(False)
        Next

        Clear()
    End Sub

    Friend Sub AcceptChanges()
        ' Confirms the parked deletions, after which they can no longer be restored.
        For Each d In _deletedItems
            d.AcceptChanges()
        Next
        _deletedItems.Clear()

    End Sub

    Friend Sub RejectChanges()
        For Each d In _deletedItems
            ' Parked banks are re-added first, so the loop below also rejects their changes.
            MyBase.Add(d)
        Next
        _deletedItems.Clear()

        For Each b In Items
            b.RejectChanges()
        Next

    End Sub

    Public Shadows Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        SyncLock _refreshLock
            ' A second caller leaves at once while a refresh is already running.
            If _isRefreshing Then Exit Sub
            _isRefreshing = True
        End SyncLock
        Try
        If DAL.DbExtensions.DatabaseState.CanConnect And MyBase.Items IsNot Nothing Then

            ' IDs of locally modified banks. They are passed to Populate so that, with
            ' keepChanges, those banks keep their unsaved edits.
            Dim changedObjects As New List(Of Guid)
            ' Panel refreshing is bracketed, and the inner Finally makes sure
            ' EndRefreshElevatorPanels runs even if Populate throws.
            parent.BeginRefreshElevatorPanels()
            Try

            If keepChanges Then
                For Each b In MyBase.Items
                    If b.WasModified Then
                        changedObjects.Add(b.ID)
                    End If
                Next
            End If

            ' The highest row version is read before Populate and handed to each bank's
            ' CheckForChanges.
            Dim rowVersion As Int64 = DAL.Bank.GetMaxRowVersion(parent.ID)
            DAL.Bank.Populate(parent.ID, keepChanges, changedObjects)
            For Each b In MyBase.Items
                b.RefreshChildren(keepChanges)
                b.CheckForChanges(rowVersion)
            Next


            Finally
                parent.EndRefreshElevatorPanels()
            End Try
        End If
        Finally
            ' Cleared in every case, including when the database cannot be reached, so the next
            ' refresh is not blocked.
            _isRefreshing = False
        End Try
    End Sub

    Private Sub RowAddedEventHandler(ByVal row As DataRow, ByVal e As EventArgs)
        If CType(row("Site_ID"), Guid) = parent.ID Then

            ' A row whose ID is already in the list is ignored, which prevents duplicates.
            If MyBase.Items.FirstOrDefault(Function(x) x.ID = CType(row("ID"), Guid)) Is Nothing Then
                MyBase.Add(New Bank(row, parent))
            End If

        End If
    End Sub

    Private Sub RowDeletedEventHandler(ByVal sender As Guid, ByVal e As EventArgs)
        ' A deleted ID that matches no bank in this list leaves it untouched.
        Dim index As Integer = MyBase.Items.ToList().FindIndex(Function(x) Object.Equals(x.ID, sender))

        If index >= 0 Then
            Dim item = MyBase.Items(index)
            MyBase.RemoveAt(index)
        End If

    End Sub

    Private Sub BankRejectedEventHandler(ByVal sender As Bank)
        MyBase.Remove(sender)

    End Sub

    Private Sub ItemHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Changes to LastRefreshed are not passed on as item changes.
        If e.PropertyName <> "LastRefreshed" Then RaiseEvent ItemChanged(sender)
    End Sub

    Private Sub AutoRefresh(sender As Object, e As Timers.ElapsedEventArgs)
        ' Uses keepChanges True so background refreshes do not overwrite unsaved edits. The
        ' interval is then reloaded so that a changed setting applies to the next tick.
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime

    End Sub

End Class
