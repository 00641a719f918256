' Keeps the principals attached to one view filter and tracks membership changes until they are
' written to the database. Add, Remove and ClearItems record each change in two dictionaries keyed
' by principal: addedRows holds newly created join rows and deletedRows holds stored join rows to
' remove, and an opposite action cancels a pending one. Save writes those rows plus history
' transactions inside the caller's transaction, after which AcceptChanges or RejectChanges clears
' the pending state. Row-added and row-deleted events from the join table layer update the list
' without recording pending changes.
Option Explicit On
Imports System.Xml.Serialization
Imports Valvivio.DAL

Public Class ViewFilterPrincipalList
    Inherits HelperClasses.MTObservableCollection(Of ValvivioPrincipal)

    Public Event ItemChanged(sender As ValvivioPrincipal)
    ''' <summary>
    ''' Turns false once AcceptChanges or RejectChanges empties both dictionaries.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Return addedRows.Count > 0 Or deletedRows.Count > 0
        End Get
    End Property


    ''' <summary>
    ''' Highest principal row version seen at the previous CheckForChanges; it starts at zero, so
    ''' the first check passes zero.
    ''' </summary>
    Private maxRowVersion As Long
    Private parent As ViewFilter

    Private addedRows As Dictionary(Of ValvivioPrincipal, DataRow) = New Dictionary(Of ValvivioPrincipal, DataRow)
    Private deletedRows As Dictionary(Of ValvivioPrincipal, DataRow) = New Dictionary(Of ValvivioPrincipal, DataRow)

    ''' <summary>
    ''' Holds only the added-users history transaction; the deleted-users one is saved on its own in
    ''' Save.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    Private _deletedSystemTransaction As SystemTransaction

    Private _addedSystemTransaction As SystemTransaction

    ''' <summary>
    ''' Each loaded principal gets a PropertyChanged subscription so edits surface through
    ''' ItemChanged.
    ''' </summary>
    Protected Friend Sub New(parentViewFilter As ViewFilter)
        MyBase.New(JoinViewFilterPrincipals.GetViewFilterPrincipals(parentViewFilter))
        parent = parentViewFilter

        For Each subItem In Me.Items
            AddHandler subItem.PropertyChanged, AddressOf ItemHasChanged
        Next

        AddHandler JoinViewFilterPrincipals.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinViewFilterPrincipals.RowDeletedEvent, AddressOf RowDeletedEventHandler

    End Sub

    Public Overloads Sub Add(item As ValvivioPrincipal)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a user")
        End If
        If Me.Contains(item) Then Throw New ArgumentException("This user already exists")

        'If this user was in the deleted list...it is being re-added...just remove them and let them be...
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            addedRows.Add(item, DAL.JoinViewFilterPrincipals.Create(parent.ID, item.ID))
        End If

        MyBase.Add(item)
        ' Removing before adding leaves exactly one subscription even if the principal was already
        ' subscribed.
        RemoveHandler item.PropertyChanged, AddressOf ItemHasChanged
        AddHandler item.PropertyChanged, AddressOf ItemHasChanged

    End Sub

    Public Overloads Function Remove(item As ValvivioPrincipal) As Boolean
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a user")
        End If
        If Not Me.Contains(item) Then
            Return False
        End If

        ' A principal added since the last save only has a pending row, so forgetting it undoes
        ' the add. Otherwise its stored row is queued for deletion; if none is found, nothing is
        ' queued but the principal still leaves the list.
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            Dim foundRow As DataRow = DAL.JoinViewFilterPrincipals.Find(parent.ID, item.ID)
            If foundRow IsNot Nothing Then
                deletedRows.Add(item, foundRow)
            End If
        End If

        Return MyBase.Remove(item)
    End Function

    ''' <summary>
    ''' Applies the same bookkeeping as Remove to every current item before the base collection is
    ''' emptied.
    ''' </summary>
    Protected Overrides Sub ClearItems()

        For Each listItem In Me.Items
            If addedRows.ContainsKey(listItem) Then
                addedRows.Remove(listItem)
            Else
                Dim foundRow As DataRow = DAL.JoinViewFilterPrincipals.Find(parent.ID, listItem.ID)
                If foundRow IsNot Nothing Then
                    deletedRows.Add(listItem, foundRow)
                End If
            End If

        Next

        addedRows.Clear()
        MyBase.ClearItems()
    End Sub

    Friend Sub Save(transaction As DbTransaction)
        ' Deletions are written before additions, both with the caller's transaction.
        If deletedRows.Count > 0 Then 'Deleted rows...
            Dim text As New Text.StringBuilder()
            text.Append("Users Removed From View Filter: " & Environment.NewLine)

            Dim deletedNodes = New List(Of ValvivioPrincipal)
            For Each deletedRow In deletedRows
                deletedNodes.Add(deletedRow.Key)
                text.AppendLine(deletedRow.Key.Name.ToString())

                DAL.JoinViewFilterPrincipals.Delete(deletedRow.Value)
                DAL.JoinViewFilterPrincipals.Save(deletedRow.Value, transaction)
            Next

            ' If Save runs again before AcceptChanges, the existing history record is reused
            ' rather than a second one created.
            If _deletedSystemTransaction Is Nothing Then
                Dim valueList As New List(Of Object)
                ' The value list is parent.Parent followed by every affected principal.
                valueList.Add(parent.Parent)

                valueList.AddRange(deletedNodes)

                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, valueList, Nothing, parent.Parent.Parent, text.ToString, "")
            End If

        End If

        If addedRows.Count > 0 Then

            Dim added = New Text.StringBuilder
            added.Append("Users Added To View Filter: " & Environment.NewLine)

            Dim addedNodes = New List(Of ValvivioPrincipal)

            For Each addedRow In addedRows
                addedNodes.Add(addedRow.Key)
                added.AppendLine(addedRow.Key.Name.ToString())

                ' Rows whose state is Unchanged are not added or saved again.
                If addedRow.Value.RowState <> DataRowState.Unchanged Then

                    DAL.JoinViewFilterPrincipals.Add(addedRow.Value)
                    DAL.JoinViewFilterPrincipals.Save(addedRow.Value, transaction)
                End If
            Next

            If _addedSystemTransaction Is Nothing Then
                Dim valueList As New List(Of Object)
                valueList.Add(parent.Parent)

                valueList.AddRange(addedNodes)
                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, valueList, Nothing, parent.Parent.Parent, added.ToString, "")
                _systemTransactions.Add(_addedSystemTransaction)
            End If
        End If

        ' The deleted-users transaction is saved directly; the added-users one is saved through
        ' _systemTransactions.
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If

        _systemTransactions.Save(transaction)

    End Sub

    ''' <summary>
    ''' Marks every join row for deletion without saving it and moves current members into
    ''' deletedRows, so a later Save writes the deletions and AcceptChanges finalizes them. Pending
    ''' adds are simply dropped.
    ''' </summary>
    Friend Sub Delete()

        For Each deletedRow In deletedRows
            Valvivio.DAL.JoinViewFilterPrincipals.Delete(deletedRow.Value)
        Next

        For Each listItem In Me.Items
            If addedRows.ContainsKey(listItem) Then
                addedRows.Remove(listItem)
            Else
                Dim foundRow As DataRow = DAL.JoinViewFilterPrincipals.Find(parent.ID, listItem.ID)
                If foundRow IsNot Nothing Then
                    DAL.JoinViewFilterPrincipals.Delete(foundRow)
                    deletedRows.Add(listItem, foundRow)
                End If
            End If
        Next

        addedRows.Clear()
        MyBase.ClearItems()

    End Sub
    ''' <summary>
    ''' Commits the row states, then clears both history references so the next Save builds fresh
    ''' transactions.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each deletedRow In deletedRows
            DAL.JoinViewFilterPrincipals.AcceptChanges(deletedRow.Value)
        Next

        For Each addedRow In addedRows
            If addedRow.Value.RowState <> DataRowState.Unchanged Then
                DAL.JoinViewFilterPrincipals.AcceptChanges(addedRow.Value)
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
    End Sub

    ''' <summary>
    ''' Delegates to the join table's Populate for this filter's ID, forwarding keepChanges.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        JoinViewFilterPrincipals.Populate(parent.ID, keepChanges, False)

    End Sub

    ''' <summary>
    ''' Each item compares against the version recorded by the previous call; the new maximum is
    ''' read only afterwards, so the next call starts from it.
    ''' </summary>
    Friend Sub CheckForChanges()
        For Each item In Me.Items
            item.CheckForChanges(maxRowVersion)
        Next
        maxRowVersion = DAL.ValvivioPrincipal.GetMaxRowVersion()

    End Sub

    ''' <summary>
    ''' MyBase.Add and MyBase.Remove go through the base collection, bypassing this class's tracking
    ''' Add and Remove, so undoing a change is not itself recorded as a change.
    ''' </summary>
    Public Sub RejectChanges()

        For Each addedRow In addedRows.Keys
            addedRow.RejectChanges()
            MyBase.Remove(addedRow)
        Next
        addedRows.Clear()

        For Each deletedRow In deletedRows.Keys
            deletedRow.RejectChanges()
            MyBase.Add(deletedRow)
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
    ''' Adds no errors and always reports success.
    ''' </summary>
    Public Function Validate(ByVal validationErrors As List(Of Valvivio.ValvivioValidationError)) As Boolean
        Return True
    End Function


#Region "Cross-User Event Handlers"
    ''' <summary>
    ''' Only events for this view filter matter. Any pending entry for the principal is dropped
    ''' because the stored data now holds it, and MyBase.Add keeps the arrival from being recorded
    ''' as a new pending add.
    ''' </summary>
    Private Sub RowAddedEventHandler(viewFilterID As Guid, principalID As Guid)
        If parent.ID.Equals(viewFilterID) Then
            Dim principal As ValvivioPrincipal = Nothing
            principal = DAL.ValvivioPrincipal.GetPrincipal(principalID)
            If principal IsNot Nothing Then
                If addedRows.ContainsKey(principal) Then
                    addedRows.Remove(principal)
                ElseIf deletedRows.ContainsKey(principal) Then
                    deletedRows.Remove(principal)
                End If
                If Not Me.Contains(principal) Then
                    MyBase.Add(principal)
                    RemoveHandler principal.PropertyChanged, AddressOf ItemHasChanged
                    AddHandler principal.PropertyChanged, AddressOf ItemHasChanged
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' RemoveItem is used directly so the removal is not queued as a pending delete.
    ''' </summary>
    Private Sub RowDeletedEventHandler(viewFilterID As Guid, principalID As Guid)
        If parent.ID.Equals(viewFilterID) Then
            Dim principal As ValvivioPrincipal = Nothing
            principal = DAL.ValvivioPrincipal.GetPrincipal(principalID)
            If principal IsNot Nothing Then
                If addedRows.ContainsKey(principal) Then addedRows.Remove(principal)
                If deletedRows.ContainsKey(principal) Then deletedRows.Remove(principal)
                Dim index As Integer = Me.IndexOf(principal)
                If index >= 0 Then Me.RemoveItem(index)
            End If
        End If
    End Sub

    Private Sub ItemHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Changes to LastRefreshed are ignored so refresh timestamps do not raise ItemChanged.
        If e.PropertyName = NameOf(DAL.Repository(Of DAL.ValvivioPrincipal).Item.LastRefreshed) Then Exit Sub
        RaiseEvent ItemChanged(CType(sender, ValvivioPrincipal))
    End Sub

    Private Sub PrincipalRejectedEventHandler(item As ValvivioPrincipal)
        MyBase.Remove(item)

    End Sub
#End Region

End Class
