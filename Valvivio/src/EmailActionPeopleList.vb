' Keeps the people linked to one e-mail action in an observable list of at most six, and tracks
' unsaved link changes in two dictionaries keyed by person. addedRows holds new join rows and
' deletedRows holds existing join rows marked for removal; Add and Remove cancel each other's
' pending entries. Save writes deletions, then additions, inside the caller's database transaction
' and builds one system transaction record per batch. AcceptChanges or RejectChanges must follow a
' save to commit or undo both rows and records. Handlers on the join table's row events keep the
' list in step with changes made elsewhere.
Imports System.Text
Imports System.ComponentModel

Public Class EmailActionPeopleList
    Inherits HelperClasses.MTObservableCollection(Of Person)

#Region "Constants"

    ''' <summary>
    ''' Add rejects a person once the list already holds this many, so the seventh add throws.
    ''' </summary>
    Public Const MaxPeople As Integer = 6

#End Region

#Region "Member variables"

    Private maxRowVersion As Long

    Private parent As EmailAction
    Private addedRows As Dictionary(Of Person, DataRow)
    Private deletedRows As Dictionary(Of Person, DataRow)

    Public Event ItemChanged(ByVal sender As Person)

    Private _systemTransactions As SystemTransactionList
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

#End Region

#Region "Properties"

    Public ReadOnly Property WasModified As Boolean
        Get
            ' True while any link add or removal is still unsaved.
            Return addedRows.Count > 0 Or deletedRows.Count > 0
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal parentEmailAction As EmailAction)
        MyBase.New(DAL.JoinEmailActionPeople.GetEmailActionPeople(parentEmailAction))

        addedRows = New Dictionary(Of Person, DataRow)
        deletedRows = New Dictionary(Of Person, DataRow)
        _systemTransactions = New SystemTransactionList

        parent = parentEmailAction

        ' Members passed to the base constructor are hooked here; later ones are hooked in
        ' InsertItem.
        For Each member As Person In Me.Items
            AddHandler member.PropertyChanged, AddressOf ItemHasChanged
        Next

        ' These are shared DAL events, so the handlers filter on this action's ID.
        AddHandler DAL.JoinEmailActionPeople.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.JoinEmailActionPeople.RowDeletedEvent, AddressOf RowDeletedEventHandler
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Checks run in order: null, duplicate, then the size limit.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As Person)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a person")
        ElseIf Me.Contains(item) Then
            Throw New ArgumentException("This person already exists")
        ElseIf Me.Items.Count >= MaxPeople Then
            Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxPeople")} ({MaxPeople})")
        End If

        ' Re-adding a person whose removal is still pending only cancels that removal. For
        ' example, remove A and then add A: no new row is created, and nothing is pending for A.
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            addedRows.Add(item, DAL.JoinEmailActionPeople.Create(parent.ID, item.ID))
        End If

        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' A person not in the list is ignored without an error.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As Person)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a person")
        ElseIf Me.Contains(item) = True Then
            ' Dropping an unsaved addition leaves nothing to delete in the database.
            If addedRows.ContainsKey(item) Then
                addedRows.Remove(item)
            Else
                deletedRows.Add(item, DAL.JoinEmailActionPeople.Find(parent.ID, item.ID))
            End If

            MyBase.Remove(item)
        End If
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Person)
        MyBase.InsertItem(index, item)
        ' Each inserted person is watched so edits surface through ItemChanged.
        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Person = Me.Items(index)
        ' The handler is detached before removal so a removed person no longer raises ItemChanged
        ' here.
        RemoveHandler item.PropertyChanged, AddressOf ItemHasChanged
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()
        For Each item As Person In Me.Items
            RemoveHandler item.PropertyChanged, AddressOf ItemHasChanged
            ' Pending additions are discarded, and every other member's existing join row is
            ' queued for deletion.
            If addedRows.ContainsKey(item) Then
                addedRows.Remove(item)
            Else
                deletedRows.Add(item, DAL.JoinEmailActionPeople.Find(parent.ID, item.ID))
            End If
        Next

        addedRows.Clear()

        MyBase.ClearItems()
    End Sub

    Friend Sub Save(ByVal transaction As Global.System.Data.Common.DbTransaction)
        'SavePeople
        If deletedRows.Count > 0 Then
            Dim sb As New StringBuilder
            sb.Append("People Removed From E-mail Event Action: " & Environment.NewLine)
            Dim affectedItems As New List(Of Person)
            ' Each row is marked deleted and then written within the same transaction, so it rolls
            ' back with the caller's other writes.
            For Each kvp As KeyValuePair(Of Person, DataRow) In deletedRows
                affectedItems.Add(kvp.Key)
                sb.AppendLine(kvp.Key.Name.ToString)
                DAL.JoinEmailActionPeople.Delete(kvp.Value)
                DAL.JoinEmailActionPeople.Save(kvp.Value, transaction)
            Next

            'Add to Existing System Transaction record for the Email Action
            If _deletedSystemTransaction Is Nothing Then
                Dim affectedParentsAndItems As New List(Of Object)
                affectedParentsAndItems.Add(parent)
                affectedParentsAndItems.AddRange(affectedItems)
                ' The record lists the action first and then the affected people, with their names
                ' in the description.
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, affectedParentsAndItems, Nothing, parent.Parent.Parent, sb.ToString, parent.Parent.ToString)
            Else
                'that already exists and will soon be saved...
            End If
        End If
        If addedRows.Count > 0 Then
            Dim sb As New StringBuilder
            sb.Append("People Added To E-mail Event Action: " & Environment.NewLine)
            Dim affectedItems As New List(Of Person)
            For Each kvp As KeyValuePair(Of Person, DataRow) In addedRows
                affectedItems.Add(kvp.Key)
                sb.AppendLine(kvp.Key.Name.ToString)

                ' A row left Unchanged is skipped, so the insert is not written.
                If kvp.Value.RowState <> DataRowState.Unchanged Then
                    DAL.JoinEmailActionPeople.Add(kvp.Value)
                    DAL.JoinEmailActionPeople.Save(kvp.Value, transaction)
                Else
                    'This row was deleted by something and they could not delete it.
                End If
            Next

            'Add to Existing System Transaction record for the Email Action
            If _addedSystemTransaction Is Nothing Then
                Dim affectedParentsAndItems As New List(Of Object)
                affectedParentsAndItems.Add(parent)
                affectedParentsAndItems.AddRange(affectedItems)
                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, affectedParentsAndItems, Nothing, parent.Parent.Parent, sb.ToString, parent.Parent.ToString)
            Else
                'that already exists and will soon be saved...
            End If
            ' Addition records go through the list, while the deletion record is saved directly
            ' below.
            _systemTransactions.Add(_addedSystemTransaction)
        End If

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If

        _systemTransactions.Save(transaction)
    End Sub

    Friend Sub Delete()
        'DeletePeople
        ClearItems()
        For Each row As DataRow In deletedRows.Values
            DAL.JoinEmailActionPeople.Delete(row)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each kvp As KeyValuePair(Of Person, DataRow) In deletedRows
            DAL.JoinEmailActionPeople.AcceptChanges(kvp.Value)
        Next

        For Each kvp As KeyValuePair(Of Person, DataRow) In addedRows
            ' Mirrors Save by skipping rows that were never written.
            If kvp.Value.RowState <> DataRowState.Unchanged Then
                DAL.JoinEmailActionPeople.AcceptChanges(kvp.Value)
            End If
        Next

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If Not _systemTransactions Is Nothing Then
            _systemTransactions.AcceptChanges()
            _addedSystemTransaction = Nothing
            _systemTransactions.Clear()
        End If

        ' Clearing both trackers here makes WasModified false again after a commit.
        addedRows.Clear()
        deletedRows.Clear()
    End Sub

    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Reloads this action's join rows through the DAL and passes keepChanges on to it.
        DAL.JoinEmailActionPeople.Populate(parent.ID, keepChanges, False)
    End Sub

    Friend Sub CheckForChanges()
        For Each dd As Person In Me.Items
            ' Each person compares its own row version against maxRowVersion.
            dd.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Friend Sub RejectChanges()
        For Each addedPerson As Person In addedRows.Keys
            addedPerson.RejectChanges()

            ' MyBase.Remove is used so undoing an addition does not queue a deletion.
            MyBase.Remove(addedPerson)
        Next

        addedRows.Clear()

        For Each removedPerson As Person In deletedRows.Keys
            removedPerson.RejectChanges()

            ' MyBase.Add restores a removed person without the duplicate and size checks or new
            ' tracking.
            MyBase.Add(removedPerson)
        Next

        deletedRows.Clear()

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If Not _systemTransactions Is Nothing Then
            _systemTransactions.RejectChanges()
            _addedSystemTransaction = Nothing
            _systemTransactions.Clear()
        End If

    End Sub

#End Region

#Region "Event Handlers"

    Private Sub RowAddedEventHandler(ByVal emailActionID As Guid, ByVal personID As Guid)
        ' Reacts only to join rows for this action.
        If Object.Equals(parent.ID, emailActionID) Then
            Dim newPerson As Person = Nothing
            newPerson = DAL.Person.GetPerson(personID)

            If Not newPerson Is Nothing Then
                ' The link now exists in the table, so any pending change for this person is
                ' dropped.
                If addedRows.ContainsKey(newPerson) Then
                    addedRows.Remove(newPerson)
                ElseIf deletedRows.ContainsKey(newPerson) = True Then
                    deletedRows.Remove(newPerson)
                End If

                ' MyBase.Add avoids creating another join row and bypasses the size limit.
                If Not Me.Contains(newPerson) Then MyBase.Add(newPerson)
            End If
        End If
    End Sub

    Private Sub RowDeletedEventHandler(ByVal emailActionID As Guid, ByVal personID As Guid)
        If Object.Equals(parent.ID, emailActionID) Then
            Dim deletedPerson As Person = Nothing
            deletedPerson = DAL.Person.GetPerson(personID)

            If Not deletedPerson Is Nothing Then
                If addedRows.ContainsKey(deletedPerson) Then
                    addedRows.Remove(deletedPerson)
                ElseIf deletedRows.ContainsKey(deletedPerson) = True Then
                    deletedRows.Remove(deletedPerson)
                End If

                ' The person may already be gone after a pending delete, when IndexOf returns -1.
                Dim index As Integer = MyBase.IndexOf(deletedPerson)
                ' RemoveItem also detaches the PropertyChanged handler.
                If index >= 0 Then RemoveItem(index)
            End If
        End If
    End Sub

    Private Sub PersonRejectedEventHandler(ByVal item As Person)
        ' Removes the person without recording a pending deletion.
        MyBase.Remove(item)
    End Sub

    Private Sub ItemHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' LastRefreshed changes are filtered out so refresh timestamps are not reported as edits.
        If e.PropertyName <> "LastRefreshed" Then
            RaiseEvent ItemChanged(DirectCast(sender, Person))
        End If
    End Sub

#End Region

End Class
