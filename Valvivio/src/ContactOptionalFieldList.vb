' Keeps the observable list of optional fields linked to one contact, and records each pending
' link change as a join DataRow in one of two dictionaries: addedRows for links to create and
' deletedRows for links to remove. Add and Remove only change the list and these dictionaries.
' Save writes the pending rows and a history system transaction inside the caller's DbTransaction,
' and AcceptChanges or RejectChanges must follow to commit or undo that work and empty both
' dictionaries. Handlers for data-layer events change the list directly and leave no pending rows.
Imports Valvivio.DAL
Imports Valvivio.HelperClasses

Public Class ContactOptionalFieldList
    Inherits MTObservableCollection(Of OptionalField)

    Private Const maxOptionalFields As Integer = 2

    ''' <summary>
    ''' Row-version stamp taken at the last AcceptChanges or CheckForChanges; CheckForChanges passes
    ''' it to each item so that only newer edits count.
    ''' </summary>
    Private maxRowVersion As Long

    Private parent As Contact
    ''' <summary>
    ''' Join rows created for fields added since the last accept; an entry is removed again if the
    ''' field is taken away before saving.
    ''' </summary>
    Private addedRows As New Dictionary(Of OptionalField, Data.DataRow)
    ''' <summary>
    ''' Existing join rows for fields removed since the last accept, keyed by field so that
    ''' re-adding the same field cancels the removal.
    ''' </summary>
    Private deletedRows As New Dictionary(Of OptionalField, Data.DataRow)

    ''' <summary>
    ''' Holds the added-fields history transaction so Save and Accept/RejectChanges can work on it;
    ''' the removed-fields transaction is kept apart in _deletedSystemTransaction.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    ''' <summary>
    ''' Created on the first Save that has removals and reused by later Saves until AcceptChanges or
    ''' RejectChanges sets it back to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

    Public Event ContactOptionalFieldsChanged(sender As Object)

    Protected Friend Sub New(parentContact As Contact)
        ' Loads the initial fields from the Site reached through the contact, its
        ' ResponseInstruction and its TransactionSettings; DirectCast throws if any parent has
        ' another type.
        MyBase.New(JoinContactOptionalFields.GetContactOptionalFields(DirectCast(DirectCast(DirectCast(parentContact.Parent, ResponseInstruction).Parent, TransactionSettings).Parent, Site), parentContact.ID))

        parent = parentContact
        ' Subscribing lets join-row changes made outside this list reach it through the handlers
        ' further down.
        AddHandler JoinContactOptionalFields.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinContactOptionalFields.RowDeletedEvent, AddressOf RowDeletedEventHandler

        AddHandler DAL.PersonOptionalFields.PersonOptionalFieldDeleted, AddressOf OptionalFieldRemoved
        AddHandler PersonOptionalFieldsSite.PersonOptionalFieldDeleted, AddressOf OptionalFieldRemoved
    End Sub

    Public Overloads Sub Add(item As OptionalField)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide an optional field")
        End If
        If Me.Contains(item) Then
            Throw New ArgumentException("This optional field already exists")
        End If

        ' With the maximum of 2, a third Add throws, and the message adds the limit to the
        ' localized text.
        If Items.Count = maxOptionalFields Then
            Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxContactOptionalFields")} ({maxOptionalFields})")
        End If

        ' Re-adding a field removed since the last accept only cancels the pending delete, so the
        ' original join row is kept and no duplicate is created.
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            addedRows.Add(item, JoinContactOptionalFields.Create(parent.ID, item.ID))
        End If

        ' The event is raised before the base collection changes, so handlers still see the old
        ' contents.
        RaiseEvent ContactOptionalFieldsChanged(Me)

        MyBase.Add(item)
    End Sub

    Public Overloads Function Remove(item As OptionalField) As Boolean
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide an optional field")
        End If
        If Not Me.Contains(item) Then
            Return False
        End If

        ' A field added since the last accept has no stored row yet, so dropping the pending
        ' create is enough; any other field needs its existing join row looked up for deletion.
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            deletedRows.Add(item, JoinContactOptionalFields.Find(parent.ID, item.ID))
        End If

        RaiseEvent ContactOptionalFieldsChanged(Me)

        Return MyBase.Remove(item)

    End Function

    Friend Sub Save(transaction As Data.Common.DbTransaction)
        ' Removals are written before additions, each row being marked deleted and then saved
        ' within the caller's transaction.
        If deletedRows.Count > 0 Then
            Dim history As New Text.StringBuilder
            history.Append($"Optional Field(s) Removed From Contact ({parent.Person.Name}): " &
                           Environment.NewLine)

            Dim optionalFields As New List(Of OptionalField)
            For Each keyPair In deletedRows
                optionalFields.Add(keyPair.Key)
                history.AppendLine(keyPair.Key.Name)
                JoinContactOptionalFields.Delete(keyPair.Value)
                JoinContactOptionalFields.Save(keyPair.Value, transaction)
            Next
            If _deletedSystemTransaction Is Nothing Then
                Dim systemObjects As New List(Of Object)
                ' parent.Parent.Parent is the TransactionSettings and one more Parent the Site,
                ' going by the casts in the constructor.
                systemObjects.Add(parent.Parent.Parent)
                systemObjects.AddRange(optionalFields)
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, systemObjects, Nothing, parent.Parent.Parent.Parent, history.ToString, "")
            End If
        End If

        If addedRows.Count > 0 Then
            Dim history As New Text.StringBuilder
            history.Append($"Optional Field(s) Added to Contact ({parent.Person.Name}): " &
                           Environment.NewLine)

            Dim optionalFields As New List(Of OptionalField)
            For Each keyPair In addedRows
                optionalFields.Add(keyPair.Key)
                history.AppendLine(keyPair.Key.Name)
                ' Only rows that are not Unchanged are added to the table and saved.
                If Not keyPair.Value.RowState = Data.DataRowState.Unchanged Then
                    JoinContactOptionalFields.Add(keyPair.Value)
                    JoinContactOptionalFields.Save(keyPair.Value, transaction)
                End If
            Next

            If _addedSystemTransaction Is Nothing Then
                Dim systemObjects As New List(Of Object)
                systemObjects.Add(parent.Parent.Parent)
                systemObjects.AddRange(optionalFields)
                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, systemObjects, Nothing, parent.Parent.Parent.Parent, history.ToString, "")
            End If
            ' The added-fields transaction goes into the list on every Save that has additions,
            ' while the removed-fields one is saved directly below.
            _systemTransactions.Add(_addedSystemTransaction)
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
        _systemTransactions.Save(transaction)
    End Sub

    Friend Sub Delete()

        ' Every current field is moved into pending deletion, or its pending create is dropped,
        ' before the list is emptied, so that a later Save removes all of this contact's links.
        For Each item In Items
            If addedRows.ContainsKey(item) Then
                addedRows.Remove(item)
            Else
                deletedRows.Add(item, JoinContactOptionalFields.Find(parent.ID, item.ID))
            End If
        Next

        ' Marks the rows deleted without saving them; deletedRows is kept so that Save and
        ' AcceptChanges can still process them.
        For Each row In deletedRows.Values
            JoinContactOptionalFields.Delete(row)
        Next

        addedRows.Clear()
        MyBase.Clear()
    End Sub

    Friend Sub AcceptChanges()

        For Each keyPair In deletedRows
            JoinContactOptionalFields.AcceptChanges(keyPair.Value)
        Next


        For Each keyPair In addedRows
            If Not keyPair.Value.RowState = Data.DataRowState.Unchanged Then
                JoinContactOptionalFields.AcceptChanges(keyPair.Value)
            End If
        Next

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _systemTransactions IsNot Nothing Then
            _systemTransactions.AcceptChanges()
            _addedSystemTransaction = Nothing
            _systemTransactions.Clear()
        End If
        addedRows.Clear()
        deletedRows.Clear()

        ' Resets the version stamp after committing so that the contact's own saved edits are not
        ' reported by CheckForChanges.
        maxRowVersion = CommonOptionalField.GetMaxRowVersion
    End Sub

    Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        ' Reloads the join rows for this contact from the data layer, keeping local edits when
        ' keepChanges is True, and then checks the fields for newer versions.
        JoinContactOptionalFields.Populate(parent.ID, keepChanges, False)

        CheckForChanges()
    End Sub

    Friend Sub CheckForChanges()
        For Each item In Items
            item.CheckForChanges(maxRowVersion)
        Next
        ' Advancing the stamp means each change is reported only once across repeated calls.
        maxRowVersion = CommonOptionalField.GetMaxRowVersion
    End Sub

    ''' <summary>
    ''' Adds and removes go through MyBase, so undoing pending work neither records new pending rows
    ''' nor raises ContactOptionalFieldsChanged.
    ''' </summary>
    Friend Overloads Sub RejectChanges()
        For Each item In addedRows.Keys
            item.RejectChanges()
            MyBase.Remove(item)
        Next
        addedRows.Clear()

        For Each item In deletedRows.Keys
            item.RejectChanges()
            MyBase.Add(item)
        Next
        deletedRows.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.RejectChanges()
            _addedSystemTransaction = Nothing
            _systemTransactions.Clear()
        End If

    End Sub

    ''' <summary>
    ''' A field deleted elsewhere leaves the list and any pending create; deletedRows is left
    ''' unchanged.
    ''' </summary>
    Private Sub OptionalFieldRemoved(optionalFieldID As Guid, e As EventArgs)
        Dim optionalField = Me.FirstOrDefault(Function(x) x.ID = optionalFieldID)
        If optionalField IsNot Nothing Then
            addedRows.Remove(optionalField)
            MyBase.Remove(optionalField)
        End If
    End Sub

    ''' <summary>
    ''' Only rows for this contact that are not already listed are handled. The ID is looked up
    ''' first among the application-wide common fields and then among the site's fields, and an ID
    ''' found in neither is ignored.
    ''' </summary>
    Private Sub RowAddedEventHandler(contactID As Guid, optionalFieldID As Guid)
        If parent.ID = contactID Then
            If Items.FirstOrDefault(Function(x) x.ID = optionalFieldID) Is Nothing Then
                Dim item = ApplicationSettings.CommonOptionalFields.FirstOrDefault(Function(x) x.ID = optionalFieldID)
                If item Is Nothing Then
                    Dim parentSite = DirectCast(DirectCast(DirectCast(parent.Parent, ResponseInstruction).Parent, TransactionSettings).Parent, Site)
                    If parentSite IsNot Nothing Then
                        item = parentSite.OptionalFields.FirstOrDefault(Function(x) x.ID = optionalFieldID)
                    End If
                End If
                If item IsNot Nothing Then
                    ' Added through MyBase, so it is not tracked as pending and the maximum is not
                    ' checked.
                    MyBase.Add(item)
                End If
            End If
        End If
    End Sub

    Private Sub RowDeletedEventHandler(contactID As Guid, optionalFieldID As Guid)
        If parent.ID = contactID Then
            Dim item As OptionalField = Nothing
            item = parent.OptionalFields.FirstOrDefault(Function(x) x.ID = optionalFieldID)

            If item IsNot Nothing Then
                If addedRows.ContainsKey(item) Then
                    addedRows.Remove(item)
                End If
                MyBase.Remove(item)
            Else
                ' If the field is not listed but is waiting for deletion, its row is already gone,
                ' so the pending delete is dropped.
                item = deletedRows.Keys.FirstOrDefault(Function(x) x.ID = optionalFieldID)
                If item IsNot Nothing Then
                    deletedRows.Remove(item)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same logic as RowDeletedEventHandler, but searches this list's Items instead of
    ''' parent.OptionalFields.
    ''' </summary>
    Friend Sub PersonOptionalFieldRemoved(optionalFieldID As Guid)
        Dim item As OptionalField = Nothing
        item = Items.FirstOrDefault(Function(x) x.ID = optionalFieldID)

        If item IsNot Nothing Then
            If addedRows.ContainsKey(item) Then
                addedRows.Remove(item)
            End If
            MyBase.Remove(item)
        Else
            item = deletedRows.Keys.FirstOrDefault(Function(x) x.ID = optionalFieldID)
            If item IsNot Nothing Then
                deletedRows.Remove(item)
            End If
        End If
    End Sub

    Private Sub FieldRejectedEventHandler(item As OptionalField, e As EventArgs)
        ' Removes the field from the list only, without touching the pending dictionaries.
        MyBase.Remove(item)
    End Sub
End Class
