' Keeps the contacts linked to one response instruction in an observable collection and tracks
' pending link changes until they are saved or rolled back. Add and Remove record each contact in
' addedRows, with a new join row, or in deletedRows, with its existing join row, and the two
' cancel each other when a contact is re-added or removed before saving. Save writes the
' deletions, then every current contact, then the additions, all in the caller's transaction, and
' builds history entries. AcceptChanges or RejectChanges then clears the pending state. Handlers
' on DAL.Contact row events keep the list in step with rows added or deleted elsewhere for the
' same parent ID.
Imports Valvivio.Extensions

Public Class ContactList : Inherits Valvivio.HelperClasses.MTObservableCollection(Of Contact)
    ''' <summary>
    ''' Add rejects the eleventh contact: with 10 items, Count &gt;= 10 throws.
    ''' </summary>
    Const maxContacts As Integer = 10
    Private parent As ResponseInstruction
    ''' <summary>
    ''' Contacts added since the last accept, keyed to their new join row; removing one before
    ''' saving just drops the entry, so no row is written.
    ''' </summary>
    Private addedRows As New Dictionary(Of Contact, DataRow)
    ''' <summary>
    ''' Previously saved contacts removed since the last accept, keyed to the join row found for
    ''' them; re-adding such a contact restores that row instead of creating another.
    ''' </summary>
    Private deletedRows As New Dictionary(Of Contact, DataRow)
    ''' <summary>
    ''' Holds the addition history entry so that it is saved, accepted and rejected with the list;
    ''' the deletion entry lives only in _deletedSystemTransaction and is saved on its own.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    ''' <summary>
    ''' Cached so that repeated Save calls before AcceptChanges reuse one entry rather than creating
    ''' a new one each time.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction
    Friend Event ItemChanged(sender As Object)
    Friend Event ContactsChanged(sender As Object)

    Protected Friend Sub New(parentResponseInstruction As ResponseInstruction)
        ' The base collection starts with the contacts already loaded for this instruction, and
        ' each of them gets the same handlers that Add attaches.
        MyBase.New(DAL.JoinResponseInstructionContacts.GetResponseInstructionContacts(parentResponseInstruction))
        parent = parentResponseInstruction
        ' These are shared DAL events, so the handlers ignore any instruction ID other than
        ' parent.ID.
        AddHandler DAL.Contact.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.Contact.RowDeletedEvent, AddressOf RowDeletedEventHandler
        For Each contactItem In Items
            AddHandler contactItem.ContactRejectedEvent, AddressOf ContactRejectedEventHandler
            AddHandler contactItem.ContactOptionalFieldsChanged, AddressOf ContactOptionalFieldsChanged
        Next
    End Sub

    Public Overloads Sub Add(item As Contact)
        If item Is Nothing OrElse item.Person Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a contact")
        End If
        If Contains(item) Then
            Throw New ArgumentException("This contact already exists")
        End If
        If Items.Count >= maxContacts Then
            Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", GetResource("ReachedMaxContacts"), maxContacts))
        End If
        ' A contact removed and then re-added before accepting: if its join row is already marked
        ' Deleted, both the row and the contact are rolled back, so nothing is deleted or
        ' inserted.
        If deletedRows.ContainsKey(item) Then
            Dim deletedRow = deletedRows(item)
            If deletedRow IsNot Nothing AndAlso deletedRow.RowState = DataRowState.Deleted Then
                deletedRow.RejectChanges()
                item.RejectChanges()
            End If
            deletedRows.Remove(item)
        Else
            addedRows.Add(item, DAL.JoinResponseInstructionContacts.Create(parent.ID, item.ID))
        End If
        ' Removing before adding keeps a contact that is re-added after a removal from ending up
        ' with two subscriptions.
        RemoveHandler item.ContactOptionalFieldsChanged, AddressOf ContactOptionalFieldsChanged
        RemoveHandler item.ContactRejectedEvent, AddressOf ContactRejectedEventHandler
        AddHandler item.ContactOptionalFieldsChanged, AddressOf ContactOptionalFieldsChanged
        AddHandler item.ContactRejectedEvent, AddressOf ContactRejectedEventHandler
        ' The event is raised before the item enters the collection, so handlers still see the
        ' previous contents.
        RaiseEvent ContactsChanged(Me)
        MyBase.Add(item)
    End Sub

    Public Overloads Function Remove(item As Contact) As Boolean
        If item Is Nothing OrElse item.Person Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a contact")
        End If
        ' A contact that is not in the list leaves both dictionaries untouched.
        If Not Me.Contains(item) Then
            Return False
        End If

        ' Removing an unsaved addition cancels it: add then remove leaves both dictionaries empty.
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            deletedRows.Add(item, DAL.JoinResponseInstructionContacts.Find(parent.ID, item.ID))
        End If
        RaiseEvent ContactsChanged(Me)
        Return MyBase.Remove(item)
    End Function

    ''' <summary>
    ''' Each contact appends its errors to the shared list, and the result is True only if the list
    ''' is empty afterwards, so errors passed in by the caller also make it False.
    ''' </summary>
    Friend Function Validate(validationErrors As List(Of Valvivio.ValvivioValidationError)) As Boolean
        For Each contactItem In Items
            contactItem.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Order is deletions, then every current contact, then additions, then the history entries,
    ''' all in the one transaction.
    ''' </summary>
    Friend Sub Save(transaction As Data.Common.DbTransaction)

        If deletedRows.Count > 0 Then
            Dim sb As New Text.StringBuilder
            sb.Append("Contact(s) Removed From Response Instruction: " & Environment.NewLine)
            Dim deletedContacts As New List(Of Contact)
            For Each deletedRow In deletedRows
                deletedContacts.Add(deletedRow.Key)
                sb.AppendLine(deletedRow.Key.Person.Name.ToString)
                ' Both the join row and the removed contact itself are marked deleted and saved.
                DAL.JoinResponseInstructionContacts.Delete(deletedRow.Value)
                DAL.JoinResponseInstructionContacts.Save(deletedRow.Value, transaction)
                deletedRow.Key.Delete()
                deletedRow.Key.Save(transaction)
            Next

            ' Only the first Save before AcceptChanges creates the entry, so its text lists the
            ' deletions pending at that time.
            If _deletedSystemTransaction Is Nothing Then
                Dim additionalValues As New List(Of Object)
                additionalValues.Add(parent.Parent)
                additionalValues.AddRange(deletedContacts)
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, additionalValues, Nothing, parent.Parent.Parent, sb.ToString, "")
            End If
        End If
        For Each item In Items
            item.Save(transaction)
        Next
        If addedRows.Count > 0 Then
            Dim sb As New Text.StringBuilder
            sb.Append("Contact(s) Added To Response Instruction: " & Environment.NewLine)
            Dim addedContacts As New List(Of Contact)
            For Each addedRow In addedRows
                addedContacts.Add(addedRow.Key)
                sb.AppendLine(addedRow.Key.Person.Name.ToString)
                DAL.JoinResponseInstructionContacts.Add(addedRow.Value)
                DAL.JoinResponseInstructionContacts.Save(addedRow.Value, transaction)
            Next

            If _addedSystemTransaction Is Nothing Then
                Dim additionalValues As New List(Of Object)
                additionalValues.Add(parent.Parent)
                additionalValues.AddRange(addedContacts)
                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, additionalValues, Nothing, parent.Parent.Parent, sb.ToString, "")
                ' Added to _systemTransactions, which is saved below together with the deletion
                ' entry.
                _systemTransactions.Add(_addedSystemTransaction)
            End If
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
        _systemTransactions.Save(transaction)
    End Sub

    ''' <summary>
    ''' Unsaved additions are simply dropped, while saved contacts have their join row and
    ''' themselves marked deleted and move to deletedRows for Save to write. A contact whose join
    ''' row is not found is dropped without being tracked.
    ''' </summary>
    Friend Sub Delete()
        For Each item In Items
            If addedRows.ContainsKey(item) Then
                addedRows.Remove(item)
            Else
                Dim row = DAL.JoinResponseInstructionContacts.Find(parent.ID, item.ID)
                If row IsNot Nothing Then
                    DAL.JoinResponseInstructionContacts.Delete(row)
                    item.Delete()
                    deletedRows.Add(item, row)
                End If
            End If
        Next
        addedRows.Clear()
        ClearItems()
    End Sub

    ''' <summary>
    ''' Commits the pending state after a successful save: rows and history entries are accepted and
    ''' both dictionaries are emptied.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each deletedRow In deletedRows
            DAL.JoinResponseInstructionContacts.AcceptChanges(deletedRow.Value)
            deletedRow.Key.AcceptChanges()
        Next
        For Each item In Items
            item.AcceptChanges()
        Next
        For Each addedRow In addedRows
            DAL.JoinResponseInstructionContacts.AcceptChanges(addedRow.Value)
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
    End Sub

    ''' <summary>
    ''' Reloads the join rows and contacts for this instruction, passing keepChanges through, then
    ''' each contact refreshes its children and rechecks its changes.
    ''' </summary>
    Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        DAL.JoinResponseInstructionContacts.Populate(parent.ID, keepChanges, False)
        DAL.Contact.Populate(parent.ID, keepChanges, False)
        For Each contactItem In Items
            contactItem.RefreshChildren(False, Nothing)
        Next
        CheckForChanges()
    End Sub

    Friend Sub CheckForChanges()
        For Each item In Items
            item.CheckForChanges()
        Next
    End Sub

    ''' <summary>
    ''' MyBase.Add and MyBase.Remove skip the checks and tracking in this class's Add and Remove, so
    ''' the rollback records nothing new. Restored contacts are appended at the end of the list.
    ''' </summary>
    Friend Sub RejectChanges()
        For Each contactItem In addedRows.Keys
            contactItem.RejectChanges()
            MyBase.Remove(contactItem)
        Next
        addedRows.Clear()
        For Each contactItem In deletedRows.Keys
            MyBase.Add(contactItem)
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
        ' After the list membership is restored, each contact rolls back its own edits.
        For Each item In Items
            item.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' A row added for this instruction becomes a contact only if no contact has its ID; it is not
    ''' put in addedRows, so it counts as already saved.
    ''' </summary>
    Private Sub RowAddedEventHandler(responseInstructionID As Guid, row As DataRow, e As EventArgs)
        If Not responseInstructionID = parent.ID OrElse (row Is Nothing) Then
            Exit Sub
        End If
        Dim contactItem = Items.FirstOrDefault(Function(x) x.ID = CType(row("ID"), Guid))
        If contactItem Is Nothing Then 'This contact isn't in our list
            Dim contactPerson = DAL.Person.GetPerson(row("Person_ID"))
            contactItem = New Contact(row, parent, contactPerson)
            AddHandler contactItem.ContactRejectedEvent, AddressOf ContactRejectedEventHandler
            AddHandler contactItem.ContactOptionalFieldsChanged, AddressOf ContactOptionalFieldsChanged
            MyBase.Add(contactItem)
        End If
    End Sub

    ''' <summary>
    ''' Removes by ID through RemoveAt, which leaves deletedRows untouched.
    ''' </summary>
    Private Sub RowDeletedEventHandler(responseInstructionID As Guid, contactID As Guid, e As EventArgs)
        If Not responseInstructionID = parent.ID Then Exit Sub
        Dim index As Integer = (From x In Items).ToList.FindIndex(Function(x) x.ID = contactID)
        If index >= 0 Then
            RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' A contact that rejects itself is taken out of the collection directly, without being tracked
    ''' as deleted.
    ''' </summary>
    Private Sub ContactRejectedEventHandler(item As Contact)
        MyBase.Remove(item)
    End Sub

    ''' <summary>
    ''' Relays a contact's optional-field change to listeners on the list as ItemChanged.
    ''' </summary>
    Private Sub ContactOptionalFieldsChanged(sender As Object)
        RaiseEvent ItemChanged(sender)
    End Sub

End Class
