' Keeps an observable list of the role names assigned to one principal, loaded from the data layer
' when it is built, and tracks pending edits as DataRows in two dictionaries so they can be saved,
' accepted or rolled back. Add and Remove cancel each other. Removing a role added since the last
' accept just drops its new row, and re-adding a removed role just drops the pending delete. Save
' writes the rows and the history transactions inside the caller's database transaction, and
' AcceptChanges or RejectChanges must follow to commit or undo the in-memory state. Handlers on
' shared data-layer events keep the list in step with role rows changed elsewhere for the same
' principal, and Dispose detaches them.
Imports System.ComponentModel
Imports System.Text

Friend Class RoleList
    Inherits HelperClasses.MTObservableCollection(Of String)
    Implements IDisposable

    Public Event RolesChanged(sender As Object)

    Private _principal As ValvivioPrincipal
    ''' <summary>
    ''' New rows created by Add and not yet accepted, keyed by role name. Through Add, Remove and
    ''' ClearItems, a role sits in at most one of this and _deletedRoles.
    ''' </summary>
    Private _addedRoles As New Dictionary(Of String, DataRow)
    ''' <summary>
    ''' Existing rows for roles removed since the last accept, kept so Save can delete them and
    ''' RejectChanges can restore them.
    ''' </summary>
    Private _deletedRoles As New Dictionary(Of String, DataRow)
    Private _systemTransactions As New SystemTransactionList
    ''' <summary>
    ''' Each history transaction is created by the first Save after an accept or reject and reused
    ''' by later Saves until AcceptChanges or RejectChanges resets it to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

    Protected Friend Sub New(principal As ValvivioPrincipal)
        MyBase.New(DAL.ValvivioPrincipalRoles.GetRoles(principal.ID))

        _principal = principal

        'handle events
        AddHandler DAL.ValvivioPrincipalRoles.NewRoleAddedToPrincipal, AddressOf NewRoleAddedToPrincipalHandler
        AddHandler DAL.ValvivioPrincipalRoles.RoleRemovedFromPrincipal, AddressOf RoleRemovedFromPrincipalHandler

    End Sub

    Public Overloads Sub Add(item As String)
        ' Duplicate names are ignored. No new row is created when the role only cancels a pending
        ' delete.
        If Not MyBase.Contains(item) Then
            If Not _deletedRoles.Remove(item) Then
                _addedRoles.Add(item, DAL.ValvivioPrincipalRoles.NewRole(_principal.ID, item))
            End If

            ' RolesChanged fires before the base insert, so handlers still see the old contents.
            RaiseEvent RolesChanged(Me)
            MyBase.Add(item)
        End If
    End Sub

    Public Overloads Function Remove(item As String) As Boolean
        Dim index = MyBase.IndexOf(item)
        If index >= 0 Then
            ' The existing row is looked up by its composite key of principal ID and role name.
            If Not _addedRoles.Remove(item) Then
                _deletedRoles.Add(item, DAL.Common.ds.Tables("ValvivioPrincipalRoles").Rows.Find(New Object() {_principal.ID, item}))
            End If

            RaiseEvent RolesChanged(Me)
            MyBase.RemoveAt(index)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Routes Clear through the same pending-change bookkeeping as Remove, but raises no
    ''' RolesChanged.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        For Each item In MyBase.Items
            If Not _addedRoles.Remove(item) Then
                _deletedRoles.Add(item, DAL.Common.ds.Tables("ValvivioPrincipalRoles").Rows.Find(New Object() {_principal.ID, item}))
            End If
        Next
        MyBase.ClearItems()
    End Sub

    Public Function HasRole(role As String) As Boolean
        ' Blank or whitespace names return False without searching the list.
        Return Not String.IsNullOrWhiteSpace(role) AndAlso Contains(role)
    End Function

    Friend Overloads Sub Save(transaction As System.Data.Common.DbTransaction)
        If _addedSystemTransaction IsNot Nothing Then
            'this will clear the added transactions from principal history
            'and allow the updated collection to be added
            _addedSystemTransaction.RejectChanges()
        End If

        'clear system transactions
        _systemTransactions.Clear()

        Dim principals As New List(Of ValvivioPrincipal)

        ' For a principal named P with pending roles A-B and C, the message is "P was assigned
        ' permission(s):" followed by one line each for the resources named AB and C.
        If _addedRoles.Count > 0 Then
            DAL.ValvivioPrincipalRoles.Save(_addedRoles.Values, transaction)
            Dim addMessage As New StringBuilder
            addMessage.Append(String.Format("{0} was assigned permission(s):{1}", _principal.Name, Environment.NewLine))
            For Each kvp In _addedRoles
                ' The same principal is added once per role, and once more below, so two roles
                ' give three entries in the transaction's list.
                principals.Add(_principal)
                addMessage.AppendLine(GetResource(Replace(kvp.Key.ToString, "-", "")))
            Next

            'create transaction if needed
            If _addedSystemTransaction Is Nothing Then
                Dim transactionPrincipals As New List(Of Object)
                transactionPrincipals.AddRange(principals)
                transactionPrincipals.Add(_principal)
                ' The message is fixed when the transaction is first created, so a later Save
                ' reuses it as it stands.
                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Assigned,
                                                                                  transactionPrincipals, Nothing, Nothing,
                                                                                  addMessage.ToString, "")
            End If

            'clear principals
            principals.Clear()

            'add transaction to collection
            _systemTransactions.Add(_addedSystemTransaction)
        End If

        If _deletedRoles.Count > 0 Then
            Dim deleteMessage As New StringBuilder
            deleteMessage.Append(String.Format("{0} was unassigned permission(s):{1}", _principal.Name, Environment.NewLine))
            For Each kvp In _deletedRoles
                principals.Add(_principal)
                deleteMessage.AppendLine(GetResource(Replace(kvp.Key.ToString, "-", "")))
                ' Puts each removed row in the Deleted state before the rows are handed to the
                ' data layer.
                kvp.Value.Delete()
            Next

            'create transaction if needed
            If _deletedSystemTransaction Is Nothing Then
                Dim transactionPrincipals As New List(Of Object)
                transactionPrincipals.AddRange(principals)
                transactionPrincipals.Add(_principal)
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Unassigned,
                                                                                    transactionPrincipals, Nothing, Nothing,
                                                                                    deleteMessage.ToString, "")
            End If

            DAL.ValvivioPrincipalRoles.Save(_deletedRoles.Values, transaction)
        End If

        'save delete transaction
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If

        'save transactions
        _systemTransactions.Save(transaction)
    End Sub

    Friend Overloads Sub AcceptChanges()
        ' Accepting a Deleted row removes it from its table.
        For Each kvp In _deletedRoles.Values
            kvp.AcceptChanges()
        Next
        For Each kvp In _addedRoles.Values 'If the principal and site are saved first, then when this postion is saved it is not detached.
            If kvp.RowState <> DataRowState.Detached Then
                kvp.AcceptChanges()
            End If
        Next

        'handle transactions
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.AcceptChanges()
            _systemTransactions.Clear()
        End If

        _addedSystemTransaction = Nothing

        ' Emptying the pending sets makes WasModified False, so the next edit starts from the
        ' saved state.
        _addedRoles.Clear()
        _deletedRoles.Clear()
    End Sub

    Friend Overloads Sub RejectChanges()
        ' The base Add and Remove skip this class's bookkeeping and RolesChanged, so undoing
        ' creates no new pending changes. New rows in _addedRoles are only dropped from tracking.
        For Each kvp In _addedRoles
            MyBase.Remove(kvp.Key)
        Next

        For Each kvp In _deletedRoles
            MyBase.Add(kvp.Key)
            ' Restores the row, including one marked Deleted by an earlier Save.
            kvp.Value.RejectChanges()
        Next

        'handle transactions
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.RejectChanges()
            _systemTransactions.Clear()
        End If

        _addedSystemTransaction = Nothing

        _addedRoles.Clear()
        _deletedRoles.Clear()
    End Sub

    Friend Overloads Sub Refresh(preserveChanges As Boolean)
        ' The list is not rebuilt here. It changes only if the data layer raises the role events
        ' handled below.
        DAL.ValvivioPrincipalRoles.Populate(_principal.ID, preserveChanges)
    End Sub

    Private Sub NewRoleAddedToPrincipalHandler(row As DataRow)
        ' Ignores rows for other principals and roles already listed. It adds through the base, so
        ' the change is not recorded as pending and raises no RolesChanged.
        If Object.Equals(row("ValvivioPrincipal_ID"), _principal.ID) AndAlso
                Not Contains(CStr(row("Role"))) Then
            MyBase.Add(CStr(row("Role")))
        End If
    End Sub

    Private Sub RoleRemovedFromPrincipalHandler(row As DataRow)
        If Object.Equals(row("ValvivioPrincipal_ID"), _principal.ID) AndAlso
               Contains(CStr(row("Role"))) Then
            MyBase.Remove(CStr(row("Role")))
        End If
    End Sub

    Friend ReadOnly Property WasModified() As Boolean
        Get
            ' True from the first add or remove until AcceptChanges or RejectChanges.
            Return _addedRoles.Count > 0 Or _deletedRoles.Count > 0
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' On the first call this detaches the shared event handlers, drops this principal's role
        ' rows from the in-memory table, and disposes every held history transaction. Later calls
        ' do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                'handle events
                RemoveHandler DAL.ValvivioPrincipalRoles.NewRoleAddedToPrincipal, AddressOf NewRoleAddedToPrincipalHandler
                RemoveHandler DAL.ValvivioPrincipalRoles.RoleRemovedFromPrincipal, AddressOf RoleRemovedFromPrincipalHandler

                'remove rows from table
                DAL.ValvivioPrincipalRoles.RemovePrincipalRolesFromTable(_principal.ID)

                'clear collection
                MyBase.Items.Clear()

                'clear principal
                _principal = Nothing

                'clear/release dictionaries
                If _addedRoles IsNot Nothing Then
                    _addedRoles.Clear()
                    _addedRoles = Nothing
                End If
                If _deletedRoles IsNot Nothing Then
                    _deletedRoles.Clear()
                    _deletedRoles = Nothing
                End If

                'release system transactions
                If _systemTransactions IsNot Nothing Then
                    For Each transaction In _systemTransactions
                        transaction.Dispose()
                    Next
                    _systemTransactions.Clear()
                    _systemTransactions = Nothing
                End If

                'release deleted sys trans
                If _deletedSystemTransaction IsNot Nothing Then
                    _deletedSystemTransaction.Dispose()
                    _deletedSystemTransaction = Nothing
                End If

                'release added sys trans
                If _addedSystemTransaction IsNot Nothing Then
                    _addedSystemTransaction.Dispose()
                    _addedSystemTransaction = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
