' Keeps the global I/O rules of one panel in an observable list and records pending additions and
' deletions. With these, a save writes only the net change, plus one package row for the panel and
' audit text. Add, Remove and Create change the list and the pending lists. Save writes everything
' in one transaction; AcceptChanges or RejectChanges must follow, and they clear all pending
' state. Handlers on data layer events keep the list in step with rules added or deleted
' elsewhere, and each rule's change and reject events feed back into the list.
Imports System.Text

Public Class IORuleList
  Inherits HelperClasses.MTObservableCollection(Of IORule)


  ''' <summary>
  ''' Wraps rules supplied for an ACU and sets the package flag so the first Save sends them; data
  ''' layer and rule events are hooked as in the other constructor.
  ''' </summary>
  Protected friend Sub New(acu as ACU, ioRules as IEnumerable(Of IORule))
    MyBase.new(ioRules)
    parent = acu
    AddHandler DAL.IORule.IORuleDeleted, AddressOf RuleRemoved
    AddHandler DAL.IORule.IORuleAdded, AddressOf RuleAdded
    _getCommsPackages = True
    For Each Item In MyBase.Items
      AddHandler Item.PropertyChanged, AddressOf ItemWasChanged
      AddHandler Item.IORuleRejected, AddressOf RuleRejected
    Next
  End Sub

  ''' <summary>
  ''' Loads the panel's rules from the data layer; no package is pending until something changes.
  ''' </summary>
  Protected friend Sub New(panel as Panel)
    MyBase.New(DAL.IORule.GetIORules(panel))
    parent = panel
    AddHandler DAL.IORule.IORuleDeleted, AddressOf RuleRemoved
    AddHandler DAL.IORule.IORuleAdded, AddressOf RuleAdded
    For Each Item In MyBase.Items
      AddHandler Item.PropertyChanged, AddressOf ItemWasChanged
    Next
    For Each Item In MyBase.Items
      AddHandler Item.IORuleRejected, AddressOf RuleRejected
    Next
  End Sub

  ''' <summary>
  ''' Checks run in order: the limit against stored plus pending rules, then null, then a rule
  ''' already listed.
  ''' </summary>
  Public Overloads Sub Add(item as IORule)
    If CurrentCount() = MaxGlobalIORules Then
      Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxIORules")} ({MaxGlobalIORules})")
    ElseIf item is nothing then
      Throw New ArgumentNullException(Nothing, "Please provide an IO rule")
    ElseIf MyBase.Contains(item) Then
      Throw New ArgumentException("This IO rule already exists")
    End If
    ' A rule removed and re-added in one session just cancels its pending deletion; otherwise it
    ' is recorded once as a pending addition.
    Dim deletedIndex = itemsDeleted.IndexOf(item)
    If  deletedIndex >= 0 Then
      itemsDeleted.RemoveAt(deletedIndex)
    Else
      If Not itemsAdded.Contains(item) Then
        itemsAdded.Add(item)
      End If
    End If
    AddHandler item.PropertyChanged, AddressOf ItemWasChanged
    AddHandler item.IORuleRejected, AddressOf RuleRejected
    _getCommsPackages = True
    MyBase.Add(item)
  End Sub

  ''' <summary>
  ''' Builds a rule bound to the parent and adds it, so it is subject to the same limit.
  ''' </summary>
  Public Function Create() As IORule
    Dim ioRule As IORule = New IORule(parent)
    Add(ioRule)
    Return ioRule
  End Function

  ''' <summary>
  ''' A null rule throws; a rule not in the list is ignored.
  ''' </summary>
  Public Overloads Sub Remove(item As IORule)
    If item is Nothing then
      Throw new ArgumentNullException(Nothing, "Please provide an IO rule")
    ElseIf me.Contains(item) Then

      ' Removing a rule added in this session cancels the addition, so Save never writes it;
      ' otherwise it becomes a pending deletion.
      Dim addedIndex = itemsAdded.IndexOf(item)
      If  addedIndex >= 0 Then
        itemsAdded.RemoveAt(addedIndex)
      Else
        If Not itemsDeleted.Contains(item) Then
          itemsDeleted.Add(item)
        End If
      End If
      _getCommsPackages = True
      MyBase.Remove(item)
    End If
  End Sub

  ''' <summary>
  ''' Writes pending deletions and all listed rules, the panel's package row and two audit records,
  ''' all in the caller's transaction.
  ''' </summary>
  Protected friend Sub Save(transaction as Data.Common.DbTransaction)
    Dim oldIORules As New StringBuilder
    Dim newIORules As New StringBuilder
    Dim deletedIORules As New List(Of IORule)
    Dim updatedIORules As New List(Of IORule)
    oldIORules.Append($"Global I/O rules removed{Environment.NewLine}")
    newIORules.Append($"Global I/O rules added or updated{Environment.NewLine}")
    ' Pending deletions are logged, marked deleted and written first.
    If itemsDeleted.Count > 0 Then
      For Each IORule In itemsDeleted
        deletedIORules.Add(IORule)
        oldIORules.AppendLine($"   {IORule.ToString}")
        IORule.delete
        IORule.Save(Transaction)
      Next
    End If
    For Each IORule In Mybase.Items
      ' Only rules with property history enter the audit text: existing rules list each changed
      ' property, new ones are marked Created. Every rule is saved whether it has history or not.
      If IORule._propertyHistory.Count > 0 Then
        updatedIORules.Add(IORule)
        newIORules.Append($"{IORule.ToString}")
        If Not IORule.IsNew Then
          newIORules.AppendLine("   Action: Updated")
          For Each historyProperty In IORule._propertyHistory
            newIORules.AppendLine($"   {historyProperty.ToString}")
          Next
        Else
          newIORules.AppendLine("   Action: Created")
        End If
        newIORules.AppendLine("")
      End If
      IORule.Save(Transaction)
    Next
    'Create the package
    If Not Object.Equals(parent.Status, Enums.PanelStatus.Disabled) Then
      If _getCommsPackages Then
        Dim packageRows As DataRow = Comms.CreateIORulePackageRows(parent)
        If packageRows IsNot Nothing Then _CommsIORuleRows.Add(packageRows)
      End If
    End If
    For Each packageRow In _CommsIORuleRows
      DAL.ServerPackage.Add(packageRow)
      DAL.ServerPackage.Save(packageRow, Transaction)
    Next
    ' Audit records are built once and reused by later Saves until AcceptChanges or RejectChanges
    ' clears them. Each is written only when it covers at least one rule.
    If _deletedSystemTransaction is Nothing Then
      Dim changedObjects As New List(Of Object)
      changedObjects.Add(parent)
      changedObjects.AddRange(deletedIORules)
      _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction (Enums.SystemTransactionType.Updated, changedObjects, Nothing, parent.Parent, oldIORules.ToString, "")
    End If
    If _updatedSystemTransaction is Nothing Then
      Dim changedObjects As New List(Of Object)
      changedObjects.Add(parent)
      changedObjects.AddRange(updatedIORules)
      _updatedSystemTransaction = PropertyHistory.CreateSystemTransaction (Enums.SystemTransactionType.Updated, changedObjects, Nothing, parent.Parent, newIORules.ToString, "")
    End If
    If deletedIORules.Count > 0 Then _deletedSystemTransaction.Save(Transaction)
    If updatedIORules.Count > 0 Then _updatedSystemTransaction.Save(Transaction)
  End Sub

  ''' <summary>
  ''' Commits deletions, rules, package rows and audit records, then clears all pending state so the
  ''' next Save starts fresh.
  ''' </summary>
  Friend Sub AcceptChanges()

    For Each deletedIORule In itemsDeleted
      deletedIORule.AcceptChanges()
    Next

    For Each IORule In MyBase.Items
      IORule.AcceptChanges()
    Next
    For Each packageRow In _CommsIORuleRows
      DAL.ServerPackage.AcceptChanges(packageRow)
    Next
    _CommsIORuleRows.Clear()
    _getCommsPackages = False

    itemsAdded.Clear()
    itemsDeleted.Clear()

    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.AcceptChanges
      _deletedSystemTransaction = Nothing
    End If

    If _updatedSystemTransaction IsNot Nothing Then
      _updatedSystemTransaction.AcceptChanges
      _updatedSystemTransaction = Nothing
    End If

  End Sub

  Friend Sub CheckForChanges(maxRowVersion as Long)
    For Each item In MyBase.Items
      item.CheckForChanges(maxRowVersion)
    Next
  End Sub

  ''' <summary>
  ''' Restores the state before the last accept: new rules leave, deleted rules return, and every
  ''' rule, package row and audit record is rolled back.
  ''' </summary>
  Public Sub RejectChanges()
    ' Iterates a copy because rejecting a new rule raises IORuleRejected, whose handler removes it
    ' from itemsAdded and the list.
    For Each Item In itemsAdded.ToList
      Item.RejectChanges
    Next

    ' Deleted rules are reinserted at the end, so their earlier positions are not kept.
    For Each deletedIORule In itemsDeleted
      MyBase.InsertItem(MyBase.Items.Count, deletedIORule)
    Next

    For Each item In MyBase.Items
      item.RejectChanges()
    Next

    For Each packageRow In _CommsIORuleRows
      DAL.ServerPackage.RejectChanges(packageRow)
    Next
    _CommsIORuleRows.Clear()
    _getCommsPackages = False

    itemsAdded.Clear()
    itemsDeleted.Clear()

    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.RejectChanges
      _deletedSystemTransaction = Nothing
    End If

    If _updatedSystemTransaction IsNot Nothing Then
      _updatedSystemTransaction.RejectChanges
      _updatedSystemTransaction = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Only an ACU parent is accepted; rules are marked deleted and the list emptied without
  ''' recording them in itemsDeleted.
  ''' </summary>
  Friend Sub DeleteAllItems()
    If parent.GetType() = GetType(ACU) Then
      For Each item In MyBase.Items
        item.Delete()
      Next
      MyBase.Clear()
    Else
      Throw New InvalidOperationException("Cannot remove IO rule from an ACU")
    End If
  End Sub

  ''' <summary>
  ''' Repopulates through the data layer by the parent's ID, passing keepChanges and modifiedIDs on
  ''' unchanged.
  ''' </summary>
  Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(of Guid) = Nothing)
    DAL.IORule.Populate(parent.ID, keepChanges, modifiedIDs)
  End Sub
  
  ''' <summary>
  ''' Handles a deletion announced by the data layer, with the rule's ID as sender. A listed rule
  ''' leaves the list and pending additions; otherwise only a matching pending deletion is dropped.
  ''' </summary>
  Private Sub RuleRemoved(sender As Guid, e As EventArgs)
    Dim index = MyBase.Items.ToList.FindIndex(Function (x) object.Equals(x.ID, sender))
    If index >= 0 Then
      Dim Item = MyBase.Items(index)
      Dim addedIndex = itemsAdded.IndexOf(Item)
      If  addedIndex >= 0 Then itemsAdded.RemoveAt(addedIndex)
      MyBase.RemoveAt(index)
    Else
      Dim deletedIndex = itemsDeleted.ToList.FindIndex(Function (x) object.Equals(x.ID, sender))
      If deletedIndex >= 0 Then itemsDeleted.RemoveAt(deletedIndex)
    End If
  End Sub

  ''' <summary>
  ''' Handles a stored row from the data layer. Only rows for this panel whose ID is not yet listed
  ''' become rules, added through the base Add so the limit and pending additions are bypassed.
  ''' </summary>
  Private Sub RuleAdded(row As DataRow, e as EventArgs)
    Dim parentID As Guid = row.Item("Panel_ID")
      If parentID = parent.ID  Then
        Dim IORule As IORule = (From x In me.Items Where x.ID = CType(row.Item("ID"), Guid) Select x).FirstOrDefault
          If IORule is Nothing then
            IORule = New IORule(row, parent)
            AddHandler IORule.PropertyChanged, AddressOf ItemWasChanged
            AddHandler IORule.IORuleRejected, AddressOf RuleRejected
            MyBase.Add(IORule)
          End If
      End If
  End Sub

  ''' <summary>
  ''' Raised by a rule rolling itself back. A rule still listed leaves the list and pending
  ''' additions; otherwise its pending deletion is dropped.
  ''' </summary>
  Private Sub RuleRejected(rejectedRule as IORule)
    Dim addedIndex = MyBase.IndexOf(rejectedRule)
    If addedIndex >= 0 Then
      MyBase.RemoveAt(addedIndex)
      Dim index = itemsAdded.IndexOf(rejectedRule)
      If index >= 0 Then itemsAdded.RemoveAt(index)
    Else
      Dim index = itemsDeleted.IndexOf(rejectedRule)
      If index >= 0 Then
        itemsDeleted.RemoveAt(index)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Add refuses a new rule once CurrentCount equals this value.
  ''' </summary>
  Public Const MaxGlobalIORules As Integer = 16

  ''' <summary>
  ''' Stored IDs minus pending deletions plus pending additions. Example: 16 stored, 1 deleted and 1
  ''' added gives 15 + 1 = 16, so Add throws; with no stored IDs only pending additions count.
  ''' </summary>
  Private Function CurrentCount() As Integer
    Dim IORules = DAL.IORule.GetDBCountForPanel(parent.ID)
    If IORules IsNot Nothing Then
      For Each Item In itemsDeleted
        IORules.Remove(Item.ID)
      Next
    End If
    Return If(IORules Is Nothing, 0, IORules.Count) + itemsAdded.Count
  End Function

  ' This will happen when an item in the collection changes
  Private Sub ItemWasChanged(ByVal sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    'Don't raise the ItemChangedEvent if the Refresh method is called on the item in the list.
    If e.PropertyName <> "LastRefreshed" Then
      ' Every change except LastRefreshed is forwarded and forces a package on the next Save.
      RaiseEvent ItemChanged(sender)
      _getCommsPackages = True
    End If
  End Sub

  Public Event ItemChanged(sender As Object)

  Private parent As ACU
  ''' <summary>
  ''' Rules added or deleted since the last AcceptChanges or RejectChanges.
  ''' </summary>
  Private itemsAdded As New List(Of IORule)
  Private itemsDeleted As New List(Of IORule)
  Private _CommsIORuleRows As New List(Of DataRow)    'Keeps of List of the rows added in case of a RejectChanges method is called
  Private _getCommsPackages As Boolean = False   'Indicates of any of the child items has been changed therefore a package row must be created

  ''' <summary>
  ''' Audit records for removals and for additions or updates, reused across Saves until accepted or
  ''' rejected.
  ''' </summary>
  Private _deletedSystemTransaction As SystemTransaction
  Private _updatedSystemTransaction As SystemTransaction

End Class
