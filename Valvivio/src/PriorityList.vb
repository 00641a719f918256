' Holds the priorities of one parent Site as an observable collection loaded from DAL.Priority and
' tracks local additions and deletions in two lists. Add, Remove and Save first check the current
' ValvivioPrincipal for a role and throw SecurityException without it. Save validates, writes
' deleted items and then all current items in one transaction, and after a commit accepts the
' changes and refreshes. DAL row events are filtered to the parent site. A timer refreshes the
' list while keeping local edits.
Imports System.Data.Common
Imports System.Security
Imports System.Timers
Imports Valvivio.HelperClasses
Imports Valvivio.DAL

Public Class PriorityList
    Inherits MTObservableCollection(Of Priority)

    Private maxRowVersion As Int64
    ''' <summary>
    ''' The owning site: new priorities are created for it, DAL rows are filtered and populated by
    ''' its ID, and its transaction settings are refreshed after deletions are accepted.
    ''' </summary>
    Private parent As Site

    ''' <summary>
    ''' Items added since the last accept; matching uses IndexOf and Contains, so it follows the
    ''' item's equality.
    ''' </summary>
    Private addedItems As New List(Of Priority)
    Private deletedItems As New List(Of Priority)

    Private _refreshTimer As Timer
    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property


    ''' <summary>
    ''' True if any item reports a change, or either tracking list has entries.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Dim modified As Boolean = False
            If Not modified Then
                For Each item In Items
                    If item.WasModified Then
                        modified = True
                        Exit For
                    End If
                Next
            End If
            If Not modified Then modified = (addedItems.Count > 0 Or deletedItems.Count > 0)
            Return modified
        End Get
    End Property

    ''' <summary>
    ''' The items are loaded before handlers are attached, so the loop gives each initial item a
    ''' rejection handler; Add does this for later ones.
    ''' </summary>
    Public Sub New(parentSite As Site)
        MyBase.New(DAL.Priority.GetPriorities(parentSite))

        parent = parentSite

        AddHandler DAL.Priority.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.Priority.RowDeletedEvent, AddressOf RowDeletedEventHandler
        RefreshTimer.Start()

        For Each item In Items
            AddHandler item.PriorityRejectedEvent, AddressOf PriorityRejectedEventHandler
        Next

    End Sub

    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)

        For Each item In Items
            item.Validate(validationErrors)
        Next

        Return validationErrors.Count = 0
    End Function

#Region "Add/Remove Methods"

    Public Overloads Sub Add(item As Priority)
        ' The role check runs before the argument checks, so a caller without the role gets
        ' SecurityException even for a null item.
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not principal.IsInRole("Add-Priorities") Then Throw New SecurityException()

        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a priority")
        If Me.Contains(item) Then Throw New ArgumentException("This priority already exists")

        ' Re-adding an item still pending deletion cancels the deletion instead of recording it as
        ' new.
        Dim idx As Integer = deletedItems.IndexOf(item)
        If idx >= 0 Then
            deletedItems.RemoveAt(idx)
        Else
            addedItems.Add(item)
        End If
        AddHandler item.PriorityRejectedEvent, AddressOf PriorityRejectedEventHandler
        MyBase.Add(item)

    End Sub

    ''' <summary>
    ''' Goes through Add, so creating a priority also needs the Add-Priorities role.
    ''' </summary>
    Public Function Create() As Priority
        Dim newPriority As New Priority(parent)
        Add(newPriority)
        Return newPriority
    End Function


    ''' <summary>
    ''' An item not in the list is ignored without error; removing a pending addition just drops it
    ''' from addedItems.
    ''' </summary>
    Public Shadows Sub Remove(item As Priority)
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not principal.IsInRole("Delete-Priorities") Then Throw New SecurityException()

        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a priority")
        If Me.Contains(item) Then
            Dim idx As Integer = addedItems.IndexOf(item)
            If idx >= 0 Then
                addedItems.RemoveAt(idx)
            Else
                deletedItems.Add(item)
            End If
            MyBase.Remove(item)

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Validation happens before any connection is opened, so invalid data never starts a
    ''' transaction.
    ''' </summary>
    Public Sub Save()
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not principal.IsInRole("Edit-Priorities") Then Throw New SecurityException()

        ' check for validation failures and throw exception
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Me.Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If

        Dim saved As Boolean = False

        ' try to save
        If DbExtensions.DatabaseState.CanConnect Then
            ' This handler catches only SqlException from opening the connection or starting the
            ' transaction; errors inside the inner Try are rethrown as other types and pass
            ' through. It logs the error, clears CanConnect and returns without throwing.
            Try
                Using connection As DbConnection = DAL.Common.GetNewConnection
                    connection.Open()

                    Using transaction As DbTransaction = connection.BeginTransaction
                        Try
                            Me.Save(transaction)
                            transaction.Commit()
                            saved = True
                        Catch ex As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try

        End If

        ' When CanConnect was already False or the outer handler returned, nothing is accepted or
        ' refreshed.
        If saved Then
            ' accept changes
            Me.AcceptChanges()
            Me.Refresh(False)
        End If
    End Sub

    ''' <summary>
    ''' Deleted items are marked and saved one by one in the same transaction before every remaining
    ''' item is saved.
    ''' </summary>
    Friend Sub Save(transaction As DbTransaction)
        ' handle deleted items
        For Each item In deletedItems
            item.Delete()
            item.Save(transaction)
        Next

        ' handle added or modified items
        For Each item In Items
            item.Save(transaction)
        Next

    End Sub

    ''' <summary>
    ''' Marks every item for deletion, iterating a copy because each is removed during the loop;
    ''' items added since the last accept are dropped, not deleted.
    ''' </summary>
    Friend Sub Delete()
        For Each item In Items.ToList
            If addedItems.Contains(item) Then
                addedItems.Remove(item)
            Else
                item.Delete()
                deletedItems.Add(item)
            End If
            MyBase.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Items leave deletedItems only after their changes are accepted, and the site refresh runs
    ''' only when at least one deletion was accepted.
    ''' </summary>
    Friend Sub AcceptChanges()
        ' refresh the transaction settings for the parent site if there are any deleted items
        If deletedItems.Count > 0 Then
            For Each item In deletedItems
                item.AcceptChanges()
            Next
            parent.RefreshTransactionSettings()
        End If

        For Each item In Items
            item.AcceptChanges()
        Next
        addedItems.Clear()
        deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing while the database is flagged unreachable; the row version and the population
    ''' are scoped to the parent site's ID.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If DbExtensions.DatabaseState.CanConnect Then

            Dim modifiedItems As New List(Of Guid)
            If keepChanges Then
                For Each item In Items
                    If item.WasModified Then modifiedItems.Add(item.ID)
                Next
            End If

            Dim maxRowVersion As Int64 = DAL.Priority.GetMaxRowVersion(parent.ID)

            DAL.Priority.Populate(parent.ID, keepChanges, modifiedItems)

            For Each item In Items
                item.CheckForChanges(maxRowVersion)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Added items are rejected and removed, deleted ones are restored through MyBase.Add so the
    ''' role check and tracking are skipped, and then every item rejects its own edits.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item In addedItems
            item.RejectChanges()
            MyBase.Remove(item)
        Next
        addedItems.Clear()

        For Each item In deletedItems
            MyBase.Add(item)
        Next
        deletedItems.Clear()

        For Each item In Items
            item.RejectChanges()
        Next
    End Sub

#Region " Private Methods "

    Private Sub RowAddedEventHandler(row As DataRow, e As EventArgs)
        ' Rows of other sites are ignored.
        ' A row whose ID is already present is skipped, so the same priority is never listed
        ' twice.
        If CType(row("Site_ID"), Guid) = parent.ID AndAlso Items.FirstOrDefault(Function(x) x.ID = CType(row("ID"), Guid)) Is Nothing Then
            ' MyBase.Add skips the role check and does not record the row as a local addition.
            MyBase.Add(New Priority(row, parent))
        End If
    End Sub

    ''' <summary>
    ''' The ID is looked up in a snapshot list, and an unknown ID is ignored; RemoveAt bypasses the
    ''' role check in Remove.
    ''' </summary>
    Private Sub RowDeletedEventHandler(sender As Guid, e As EventArgs)
        Dim itemIdx As Integer = Items.ToList.FindIndex(Function(x) x.ID = sender)
        If itemIdx >= 0 Then
            Me.RemoveAt(itemIdx)
        End If
    End Sub

    ''' <summary>
    ''' Raised by an item when it is rejected; it is removed without being recorded as deleted.
    ''' </summary>
    Private Sub PriorityRejectedEventHandler(item As Priority)
        MyBase.Remove(item)
    End Sub

    ''' <summary>
    ''' The interval is reset after each refresh, so a changed RefreshTime setting applies from the
    ''' next tick.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Refresh(True)
        ' reset the refresh interval to the current app settings value
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

#End Region

End Class
