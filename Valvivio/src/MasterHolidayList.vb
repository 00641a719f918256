Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.DAL.DbExtensions

''' <summary>
''' List of master holidays
''' </summary>
''' <remarks></remarks>
Public Class MasterHolidayList
    Inherits HelperClasses.MTObservableCollection(Of MasterHoliday)

    'Added master holidays
    Private _addedMasterHolidays As New List(Of MasterHoliday)

    'Deleted master holidays
    Private _deletedMasterHolidays As New List(Of MasterHoliday)

    'Timer used for scheduling reloading in the list
    Private _refreshTimer As Timers.Timer


    ''' <summary>
    ''' Gets the master holiday list refresh timer.
    ''' </summary>
    ''' <value>The master holiday list refresh timer.</value>
    ''' <remarks></remarks>
    Private ReadOnly Property RefreshTimer() As Timers.Timer
        Get
            ' The timer is created once, using the refresh time in effect at that moment.
            ' AutoRefresh reapplies the setting after every tick.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Determines whether this instance was modified.
    ''' </summary>
    ''' <returns><c>true</c> if this instance was modified; otherwise, <c>false</c>.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property WasModified() As Boolean
        Get

            'Check if the children were modified
            Dim isModified As Boolean = False


            For Each holiday In Me.Items
                ' Items that are new count as modified even if they have no edits.
                If holiday.WasModified OrElse holiday.IsNew Then
                    isModified = True
                    Exit For
                End If
            Next

            'Check if the list was modified
            If Not isModified Then isModified = _addedMasterHolidays.Count > 0 Or _deletedMasterHolidays.Count > 0

            Return isModified
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="MasterHolidayList" /> class.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub New()
        ' Constructing the list loads the master holidays straight away.
        MyBase.New(DAL.Holiday.GetMasterHolidays)
        'Listen to changes to the list
        AddHandler DAL.Holiday.HolidayDeleted, AddressOf MasterHolidayRemoved
        AddHandler DAL.Holiday.HolidayAdded, AddressOf MasterHolidayAdded

        'Start listening for changes that need to be loaded
        Me.RefreshTimer.Start()

        'Add similar event handlers to the items
        For Each masterHoliday As MasterHoliday In Items
            ' Only items loaded here and items passed to the public Add get this handler.
            ' Items from Create or from the HolidayAdded event do not.
            AddHandler masterHoliday.HolidayRejected, AddressOf MasterHolidayRejected
        Next
    End Sub

    ''' <summary>
    ''' Saves this instance.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()


        ' Both roles are required. The check runs before validation, so a caller without them
        ' gets a SecurityException before any validation or database work.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Holidays") Then Throw New SecurityException()
        'Initialize a variable that tells whether the save succeeded
        Dim saved = False

        'Validate the list
        Dim validationErrors As New Generic.List(Of ValvivioValidationError)
        ' Validation runs before the connection check, so invalid data throws even when the
        ' database is unreachable.
        If Not Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If
        'If the database can be connected to
        If DatabaseState.CanConnect Then
            ' When the database is marked as unreachable, Save returns without saving or
            ' throwing.
            Try
                Using connection = DAL.Common.GetNewConnection
                    'Open the connection
                    connection.Open()

                    Using transaction = connection.BeginTransaction()
                        Try
                            'Save
                            Save(transaction)

                            'Commit
                            transaction.Commit()
                            ' This is set only after Commit succeeds, so AcceptChanges and
                            ' Refresh below run only for a committed save.
                            saved = True
                        Catch ex As DBConcurrencyException
                            ' The transaction is rolled back before the concurrency exception
                            ' is raised.
                            transaction.Rollback()
                            'Throw concurrency exception
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            'Log the exception with an extra line between them
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                            'Rollback
                            transaction.Rollback()

                            'Throw the error
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using

                End Using
            Catch ex As SqlClient.SqlException
                'Log the exception with an extra line between them
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                'Mark the database as not being connectable
                DatabaseState.CanConnect = False
                ' Only failures from opening the connection or starting the transaction reach
                ' this catch, because the inner catch wraps every exception raised during the
                ' save. This path returns without throwing, so pending changes stay unsaved
                ' and later saves and refreshes do nothing until CanConnect is set again.
                Exit Sub
            End Try

            'If the save completed successfully
            If saved Then
                'Accept changes
                AcceptChanges()
                ' No local changes remain after AcceptChanges, so the reload does not need to
                ' keep any.
                Refresh(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the specified transaction.
    ''' </summary>
    ''' <param name="transaction">The transaction.</param>
    ''' <remarks></remarks>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        'Mark the doors using deleted and modified holidays as dirty
        DAL.DeviceStatus.MarkEPlexDoorsDirty(transaction, _deletedMasterHolidays.ToList())
        ' Doors and sites are looked up before any holiday is saved in this transaction, so
        ' the lookups still see the holidays as they were.
        DAL.DeviceStatus.MarkEPlexDoorsDirty(transaction, Items.Where(Function(h) h.WasModified).ToList())

        ' Sites are collected from both the modified and the deleted holidays. New holidays
        ' count here only if they also report WasModified.
        Dim modified As New List(Of MasterHoliday)
        modified.AddRange(Items.Where(Function(hol) hol.WasModified))
        modified.AddRange(_deletedMasterHolidays)
        Dim modifiedSites As List(Of Guid) = Valvivio.DAL.Holiday.SitesUsingHolidays(modified)


        'Delete masters that are marked for deletion
        For Each holiday In _deletedMasterHolidays
            ' Deleted holidays are no longer in Items, so they need their own loop. Delete
            ' only marks each one, and the loop below writes it.
            holiday.Delete()
        Next

        'Save deleted children
        For Each holiday In _deletedMasterHolidays
            holiday.Save(transaction)
        Next

        'Save modified children
        For Each holiday In Items
            holiday.Save(transaction)
        Next

        ' Server packages are created in the same transaction as the holiday writes, so a
        ' rollback undoes both.
        DAL.Holiday.CreateServerPackages(modifiedSites, transaction)
    End Sub

#Region "Change Management"
    ''' <summary>
    ''' Accepts changes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AcceptChanges()
        'Accept all deleted items
        For Each item In _deletedMasterHolidays
            item.AcceptChanges()
        Next

        'Accept all changes in the items
        For Each item In Items
            item.AcceptChanges()
        Next

        'Clear all lists of added or deleted items
        _deletedMasterHolidays.Clear()
        _addedMasterHolidays.Clear()

    End Sub

    ''' <summary>
    ''' Reject changes
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RejectChanges()
        'Add back deleted items and remove added items
        For Each item In _addedMasterHolidays
            item.RejectChanges()
            ' This removes the item from the collection while the loop iterates the separate
            ' added list.
            MyBase.Remove(item)
        Next
        For Each item In _deletedMasterHolidays
            ' Restored items go through MyBase.Add so they skip the role check and are not
            ' recorded as added. The loop below then rejects their edits as well.
            MyBase.Add(item)
        Next

        'Reject the changes in all the children
        For Each item In Items
            item.RejectChanges()
        Next

        'Clear all lists of added or deleted items
        _addedMasterHolidays.Clear()
        _deletedMasterHolidays.Clear()
    End Sub

    ''' <summary>
    ''' Refreshes the list.
    ''' </summary>
    ''' <param name="keepChanges">if set to <c>true</c> [keep changes].</param>
    ''' <remarks></remarks>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        'If we can connect to the database
        If DatabaseState.CanConnect Then

            'Initialize a list of changes to keep
            Dim keptChanges As New List(Of Guid)

            'If refreshing is done while keeping changes
            If keepChanges Then

                'Look through all items
                For Each changedDay As MasterHoliday In Items

                    'Mark items that need to be kept as being modified
                    If changedDay.WasModified Then keptChanges.Add(changedDay.ID)
                Next
            End If

            'Get the current row version
            Dim rowVersion As Long = Valvivio.DAL.Holiday.GetMaxRowVersion

            'Reload the list
            DAL.Holiday.Populate(Nothing, keepChanges, keptChanges)

            'Now look for changes
            For Each masterHoliday In Items
                ' The maximum row version is read before the reload, so every item is compared
                ' against the same version.
                masterHoliday.CheckForChanges(rowVersion)
            Next
        End If
    End Sub
#End Region

#Region "Validation"
    ''' <summary>
    ''' Validates this instance.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        'If the list isn't set
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)

        'Validate all the children
        For Each masterDay In Items
            ' Errors are appended to the caller's list, and validity is judged on the whole
            ' list. A list that already holds errors therefore returns False even when every
            ' holiday is valid.
            masterDay.Validate(validationErrors)
        Next

        'Return whether the list is valid
        Return validationErrors.Count = 0
    End Function
#End Region

    ''' <summary>
    ''' Refresh timer elapsed. Start refreshing
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        'Refresh, telling it to keep modified items
        Me.Refresh(True)

        'Set a new refresh interval
        Me.RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    ''' <summary>
    ''' A master holiday was added. Add to the list
    ''' </summary>
    ''' <param name="row">The added row.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub MasterHolidayAdded(ByVal row As DataRow, ByVal e As EventArgs)
        'If the row is for a master
        If row("IsMaster") = True Then

            'Look for the master holiday
            Dim masterHoliday As MasterHoliday = Items.FirstOrDefault(Function(x) x.ID = CType(row("ID"), Guid))

            'If the master holiday isn't in the list yet
            If masterHoliday Is Nothing Then
                'Add the master holiday
                MyBase.Add(New MasterHoliday(row))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Remove the master holiday from the list
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub MasterHolidayRemoved(ByVal sender As Guid, ByVal e As EventArgs)
        'Look for the master holiday
        Dim masterHolidayIndex As Integer = Items.ToList.FindIndex(Function(x) x.ID.Equals(sender))

        'If deleted master holiday is found
        If masterHolidayIndex >= 0 Then
            'Remove the master holiday
            RemoveAt(masterHolidayIndex)
        End If
    End Sub

#Region "Collection"
    ''' <summary>
    ''' Adds an item to the list.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As MasterHoliday)
        ' Adding needs both the Master and Add-Holidays roles. Re-adding an item that is
        ' pending deletion cancels the deletion instead of recording an add.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Holidays") Then Throw New SecurityException()
        'Verify we have a master holiday
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a master holiday")

        'Verify the master holiday isn't already in the list
        If Me.Contains(item) Then Throw New ArgumentException("This master holiday already exists")

        'If the master holiday was deleted before
        If _deletedMasterHolidays.Contains(item) Then

            'Remove it from the deleted master holidays
            _deletedMasterHolidays.Remove(item)
        Else

            'Add to the list
            _addedMasterHolidays.Add(item)
        End If

        'Add similar event handlers to the items
        AddHandler item.HolidayRejected, AddressOf MasterHolidayRejected

        'Add the master holiday to the list
        MyBase.Add(item)

    End Sub


    ''' <summary>
    ''' Creates a new item.
    ''' </summary>
    ''' <returns>The created item.</returns>
    ''' <remarks></remarks>
    Public Function Create() As MasterHoliday
        ' This goes through MyBase.Add, so it skips the role check, but it is recorded in the
        ' added list. WasModified also detects the new item through IsNew.
        Dim masterHoliday As New MasterHoliday()
        _addedMasterHolidays.Add(masterHoliday)

        'Add the day to the list
        MyBase.Add(masterHoliday)

        'Return the created day
        Return masterHoliday
    End Function

    ''' <summary>
    ''' Removes the specified item.
    ''' </summary>
    ''' <param name="item">The item.</param>
    ''' <remarks></remarks>
    Public Overloads Sub Remove(ByVal item As MasterHoliday)
        ' Removing needs both the Master and Delete-Holidays roles. An item that is not in the
        ' list is ignored.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Holidays") Then Throw New SecurityException()
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a master holiday")

        'Check if the list contains the item
        If Me.Contains(item) Then

            'If the item was recently added
            If _addedMasterHolidays.Contains(item) Then
                ' An item that was added and then removed before saving is simply dropped, so
                ' nothing is deleted in the database.
                _addedMasterHolidays.Remove(item)
            Else

                'Add the item to the deleted list
                _deletedMasterHolidays.Add(item)
            End If

            'Remove the item from the list
            MyBase.Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' A master holiday was rejected. Remove it from the list
    ''' </summary>
    ''' <param name="item">The item.</param>
    ''' <remarks></remarks>
    Private Sub MasterHolidayRejected(ByVal item As MasterHoliday)
        'Remove from the list
        MyBase.Remove(item)
    End Sub

#End Region

End Class
