' Compiled only when TARGET_DB is not "GUARD", this keeps the person types loaded from
' DAL.PersonType as an observable collection and records local additions and deletions, each with
' its DataRow, until they are saved or rejected. Save validates every item, opens a connection and
' calls Save(transaction), which gathers rows into rowsToSave for a single DAL save; after the
' commit, AcceptChanges uses those rows and Refresh reloads. Rows added or removed elsewhere reach
' the list through DAL events. A timer refreshes the list while keeping local edits.
#If TARGET_DB <> "GUARD" Then
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Timers
Imports Valvivio.HelperClasses
Imports Valvivio.DAL

Public Class PersonTypeList
    Inherits MTObservableCollection(Of PersonType)

    ''' <summary>
    ''' Keyed by item, with the row DAL.PersonType.Find returns for its ID; WasModified reads the
    ''' count and RejectChanges removes these items again.
    ''' </summary>
    Private addedPersonTypeRows As New Dictionary(Of PersonType, DataRow)
    ''' <summary>
    ''' Items removed since the last accept; Save(transaction) deletes them, and re-adding one
    ''' cancels its entry.
    ''' </summary>
    Private deletedPersonTypeRows As New Dictionary(Of PersonType, DataRow)
    ''' <summary>
    ''' Rows gathered by Delete and PreSave during Save(transaction) and handed to AcceptChanges; it
    ''' is cleared on a failed save so the next attempt starts empty.
    ''' </summary>
    Private rowsToSave As New List(Of DataRow)

    Private _refreshTimer As Timer
    ''' <summary>
    ''' Created on first use with the Elapsed handler attached once; the interval is re-read from
    ''' settings after each tick.
    ''' </summary>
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
    ''' True if any item reports a change, or there are pending additions or deletions; the loop
    ''' stops at the first changed item.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Dim modified As Boolean = False
            For Each item In Items
                If item.WasModified Then
                    modified = True
                    Exit For
                End If
            Next
            If Not modified Then modified = (addedPersonTypeRows.Count > 0 Or deletedPersonTypeRows.Count > 0)
            Return modified
        End Get
    End Property

    ''' <summary>
    ''' Items come from the DAL before the handlers are attached, so the loop gives each initial
    ''' item a PersonTypeRejected handler; later items get one in Add.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New(DAL.PersonType.GetPersonTypes())

        AddHandler DAL.PersonType.PersonTypeRemoved, New DAL.PersonType.PersonTypeRemovedEventHandler(AddressOf PersonTypeRemoved)
        AddHandler DAL.PersonType.PersonTypeAdded, New DAL.PersonType.PersonTypeAddedEventHandler(AddressOf PersonTypeAdded)
        RefreshTimer.Start()

        For Each item In Items
            AddHandler item.PersonTypeRejected, AddressOf PersonTypeRejected
        Next
    End Sub

    Public Sub Save()
        ' When the database is flagged unreachable, Save returns without validating or throwing.
        If DbExtensions.DatabaseState.CanConnect Then
            ' check for validation failures and throw exception
            Dim validationErrors As New List(Of ValvivioValidationError)
            If Not Me.Validate(validationErrors) Then
                Throw New ValvivioValidationException(validationErrors)
            End If

            Dim saved As Boolean = False

            ' try to save. 
            Using connection As DbConnection = DAL.Common.GetNewConnection
                ' A failed open is logged, CanConnect is set to False and Save returns quietly, so
                ' later saves skip until the flag is set again.
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return
                End Try

                Using transaction As DbTransaction = connection.BeginTransaction
                    Try
                        Me.Save(transaction)
                        transaction.Commit()
                        saved = True
                    Catch ex As DBConcurrencyException
                        transaction.Rollback()
                        rowsToSave.Clear()
                        Throw New ValvivioConcurrencyException
                    Catch ex As Exception
                        ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                        transaction.Rollback()
                        rowsToSave.Clear()
                        Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                    End Try
                End Using
            End Using

            ' Changes are accepted only after a commit; Refresh(False) then repopulates without
            ' keeping local edits.
            If saved Then
                ' accept changes
                Me.AcceptChanges()
                Me.Refresh(False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The EPlex door marking is computed and applied both before and after the DAL save, each time
    ''' over the items whose EPlexTypeChanged is set at that moment.
    ''' </summary>
    Protected Friend Sub Save(transaction As DbTransaction)
        rowsToSave.Clear()

        DeviceStatus.MarkEPlexDoorsDirty(transaction, Items.Where(Function(x) x.EPlexTypeChanged).ToList())

        ' handle deleted items
        For Each item In deletedPersonTypeRows.Keys
            ' Deleted items only add their rows to rowsToSave; the one DAL.PersonType.Save call
            ' writes them with the rows of the remaining items.
            item.Delete(rowsToSave)
            item.SystemLogging(transaction)
        Next

        ' handle added or modified items
        For Each item In Items
            item.SystemLogging(transaction)
            item.PreSave(rowsToSave)
        Next

        ' save
        DAL.PersonType.Save(rowsToSave.ToArray, transaction)

        DeviceStatus.MarkEPlexDoorsDirty(transaction, Items.Where(Function(x) x.EPlexTypeChanged).ToList())
    End Sub

    ''' <summary>
    ''' The DAL accepts the saved rows first, then each item accepts its logging and its own
    ''' changes, and all tracking is cleared.
    ''' </summary>
    Friend Sub AcceptChanges()
        DAL.PersonType.AcceptChanges(rowsToSave.ToArray)

        For Each item In Items
            item.SystemLoggingAccept()
            item.AcceptChanges()
        Next

        addedPersonTypeRows.Clear()
        deletedPersonTypeRows.Clear()
        rowsToSave.Clear()
    End Sub

    ''' <summary>
    ''' Deleted items come back through MyBase.Add, so the Add overload does not treat them as new
    ''' additions.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item In addedPersonTypeRows.Keys
            item.RejectChanges()
            MyBase.Remove(item)
        Next

        For Each item In deletedPersonTypeRows.Keys
            MyBase.Add(item)
        Next

        For Each item In Items
            item.SystemLoggingReject()
        Next

        ' Iterates a snapshot because an item's RejectChanges can raise PersonTypeRejected, whose
        ' handler removes it from the collection.
        For Each item In Items.ToArray
            item.RejectChanges()
        Next

        addedPersonTypeRows.Clear()
        deletedPersonTypeRows.Clear()
    End Sub

    ''' <summary>
    ''' With keepChanges, the IDs of modified items go to Populate; the maximum row version is read
    ''' before Populate and given to each item's CheckForChanges.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        Dim modifiedItems As New List(Of Guid)
        If keepChanges Then
            For Each item In Items
                If item.WasModified Then modifiedItems.Add(item.ID)
            Next
        End If

        Dim maxRowVersion As Int64 = DAL.PersonType.GetMaxRowVersion()

        ' populate
        DAL.PersonType.Populate(keepChanges, modifiedItems)

        For Each item In Items
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    ''' <summary>
    ''' Errors are appended to the caller's list, and the result is True only when that list is
    ''' empty afterwards, so a list passed in with entries always gives False.
    ''' </summary>
    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)

        For Each item In Items
            item.Validate(validationErrors)
        Next

        Return validationErrors.Count = 0
    End Function

    Public Function GetPersonTypes(addAllTypes As Boolean) As DataTable
        Return DAL.PersonType.GetPersonTypes(addAllTypes)
    End Function

#Region " Private Methods "

    ''' <summary>
    ''' The interval is reset after the refresh, so a changed RefreshTime setting takes effect from
    ''' the next tick.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Refresh(True)
        ' reset the refresh interval to the current app settings value
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    ''' <summary>
    ''' Added through MyBase.Add, so the new item is not counted as a local addition and gets no
    ''' PersonTypeRejected handler here.
    ''' </summary>
    Private Sub PersonTypeAdded(row As DataRow, e As EventArgs)
        MyBase.Add(New PersonType(row))
    End Sub

    ''' <summary>
    ''' The ID is looked up in a snapshot list, and an unknown ID is ignored; RemoveAt skips the
    ''' checks of Remove.
    ''' </summary>
    Private Sub PersonTypeRemoved(sender As Guid, e As EventArgs)
        Dim itemIdx As Integer = Items.ToList.FindIndex(Function(x) x.ID = sender)
        If itemIdx >= 0 Then
            Me.RemoveAt(itemIdx)
        End If
    End Sub

#End Region

#Region "Public Methods - Add/Remove"

    ''' <summary>
    ''' Re-adding an item still pending deletion cancels the deletion instead of recording it as
    ''' new.
    ''' </summary>
    Public Overloads Sub Add(item As PersonType)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a person type")
        If Me.Contains(item) Then Throw New ArgumentException("This person type already exists")

        If deletedPersonTypeRows.ContainsKey(item) Then
            deletedPersonTypeRows.Remove(item)
        Else
            addedPersonTypeRows.Add(item, DAL.PersonType.Find(item.ID))
        End If

        AddHandler item.PersonTypeRejected, AddressOf PersonTypeRejected
        MyBase.Add(item)
    End Sub

    Public Function Create() As PersonType
        Dim newPersonType As New PersonType(False)
        Add(newPersonType)
        Return newPersonType
    End Function

    ''' <summary>
    ''' The default-type and assignment checks run before membership is tested, so they throw even
    ''' for an item not in the list; removing a pending addition just cancels it.
    ''' </summary>
    Public Shadows Function Remove(item As PersonType) As Boolean
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a person type")
        If item.ID = DAL.PersonType.EmployeeID OrElse item.ID = DAL.PersonType.VisitorID Then
            Throw New ArgumentOutOfRangeException(Utils.GetResource("DefaultPersonTypeCannotBeDeleted"))
        End If

        If item.IsAssigned Then Throw New InvalidOperationException(Utils.GetResource("AssignedPersonTypeCannotBeDeleted"))

        If Not Me.Contains(item) Then Return False

        If addedPersonTypeRows.ContainsKey(item) Then
            addedPersonTypeRows.Remove(item)
        Else
            deletedPersonTypeRows.Add(item, DAL.PersonType.Find(item.ID))
        End If

        Return MyBase.Remove(item)
    End Function

    ''' <summary>
    ''' Removes through the base collection, so nothing is recorded as deleted.
    ''' </summary>
    Private Sub PersonTypeRejected(item As PersonType)
        MyBase.Remove(item)
    End Sub

#End Region

End Class
#End If
