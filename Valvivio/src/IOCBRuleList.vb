' Holds the fixed set of IOCB rules for one panel and keeps it in step with the database and the
' comms packages. The rules come either from a set built by Create for an ACU or from the data
' layer for an existing panel. Each rule's PropertyChanged raises a flag, so the next Save writes
' package rows. Save writes deletions, rules and rows in one transaction. AcceptChanges or
' RejectChanges must follow to commit or roll back that work and clear the flag.
Imports System.Collections.ObjectModel

Public Class IOCBRuleList
  Inherits HelperClasses.MTObservableCollection(Of IOCBRule)

  ''' <summary>
  ''' Wraps a newly built set of rules and sets the flag so the first Save also produces their
  ''' packages; every rule's PropertyChanged is hooked so later edits are noticed.
  ''' </summary>
  Protected friend Sub New(acu as ACU, newIOCBRules as ObservableCollection(of IOCBRule))
    MyBase.new(newIOCBRules)
    parent = acu
    _getCommsPackages = True
    For Each Item In MyBase.Items
      AddHandler Item.PropertyChanged, AddressOf ItemWasChanged
    Next
  End Sub
              
  ''' <summary>
  ''' Loads the panel's stored rules from the data layer; no package is pending until a rule
  ''' changes.
  ''' </summary>
  Protected friend Sub New(panel as Panel)
    MyBase.new(DAL.IOCBRule.GetIOCBRules(panel))
    parent = panel
    For Each Item In MyBase.Items
      AddHandler Item.PropertyChanged, AddressOf ItemWasChanged
    Next
  End Sub

  ''' <summary>
  ''' Always throws, so no rule can be added through this object-typed method; the set is fixed when
  ''' it is built.
  ''' </summary>
  Public Sub Add(item as Object)
    Throw New InvalidOperationException("Cannot add IOCB rules to an ACU")
  End Sub
      
  ''' <summary>
  ''' Always throws, so the fixed set cannot shrink through this method either.
  ''' </summary>
  Public Function Remove(item as Object) As Integer
    Throw New InvalidOperationException("Cannot remove IOCB rules from an ACU")
  End Function

  Protected friend Sub Save(transaction as Data.Common.DbTransaction)

    ' Rules emptied out by DeleteAllItems are marked deleted again and written first, in the
    ' caller's transaction.
    For Each deletedItem In _deletedItems
      deletedItem.Delete()
      deletedItem.Save(transaction)
    Next

    For Each IOCBRule In MyBase.Items
      IOCBRule.Save(transaction)
    Next
    ' Package rows are built only when the panel is not disabled and a creation or change has set
    ' the flag.
    If Not Object.Equals(CType(parent, Panel).Status, Enums.PanelStatus.Disabled) Then
      If _getCommsPackages Then
        ' For KC2A, KC4A and KC8A panels, one input package row is appended for each rule
        ' reporting a modification. For every other type, the row list is replaced by rows built
        ' for the whole ACU.
        If CType(parent, Panel).PanelType = Enums.PanelType.KC2A OrElse CType(parent, Panel).PanelType = Enums.PanelType.KC4A OrElse CType(parent, Panel).PanelType = Enums.PanelType.KC8A Then
          For Each IOCBRule In Items.Where(Function(x) x.WasModified)
            _CommsIOCBRuleRows.Add(Comms.CreateSolusIOCBInputPackageRow(IOCBRule.PrimaryInput))
          Next
        Else
          _CommsIOCBRuleRows = Comms.CreateIOCBRulePackageRows(CType(parent, ACU))
        End If
      End If
    End If
    ' Every collected row is written in the same transaction and kept, so AcceptChanges or
    ' RejectChanges can finish it later.
    For Each packageRow In _CommsIOCBRuleRows
      DAL.ServerPackage.Add(packageRow)
      DAL.ServerPackage.Save(packageRow, transaction)
    Next
  End Sub

  ''' <summary>
  ''' Commits deleted rules, current rules and package rows, then clears the rows and the flag so a
  ''' later Save sends nothing until another change.
  ''' </summary>
  Friend Sub AcceptChanges()
    For Each deletedRule In _deletedItems
      deletedRule.AcceptChanges()
    Next

    For Each Item In MyBase.Items
      Item.AcceptChanges()
    Next

    For Each packageRow In _CommsIOCBRuleRows
      DAL.ServerPackage.AcceptChanges(packageRow)
    Next
    _CommsIOCBRuleRows.Clear()
    _getCommsPackages = False

  End Sub

  ''' <summary>
  ''' Repopulates through the data layer by the parent's ID, passing keepChanges and modifiedIDs on
  ''' unchanged.
  ''' </summary>
  Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
    DAL.IOCBRule.Populate(CType(parent, ACU).ID, keepChanges, modifiedIDs)
  End Sub
      
  Friend Sub CheckForChanges(maxRowVersion as Long)
    For Each item In MyBase.Items
      item.CheckForChanges(maxRowVersion)
    Next
  End Sub

  ''' <summary>
  ''' Puts deleted rules back with the base Add, which does not go through the throwing Add above,
  ''' then rolls back each rule and every package row.
  ''' </summary>
  Public Sub RejectChanges()
    For Each deletedRule In _deletedItems
      MyBase.Add(deletedRule)
    Next
    _deletedItems.Clear()

    For Each Item In MyBase.Items
      Item.RejectChanges()
    Next

    For Each packageRow In _CommsIOCBRuleRows
      DAL.ServerPackage.RejectChanges(packageRow)
    Next
    _CommsIOCBRuleRows.Clear()
    _getCommsPackages = False

  End Sub

  ''' <summary>
  ''' Only an ACU parent is accepted; each rule is marked deleted and kept in _deletedItems so Save
  ''' can write it, then the list is emptied.
  ''' </summary>
  Friend Sub DeleteAllItems()
    If parent.GetType() = GetType(ACU) Then
      For Each item In MyBase.Items
        item.Delete()
        _deletedItems.Add(item)
      Next
      MyBase.Clear()
    Else
      Throw New InvalidOperationException("Cannot remove IOCB rules from an ACU")
    End If
  End Sub

  ''' <summary>
  ''' Builds one rule per number, pairing input n with output n.
  ''' </summary>
  Public Shared Function Create(parent As ACU, iocbInputs As IOCBList, iocbOutputs As IOCBList) As IOCBRuleList
    Dim IOCBRulesToBeCreated = New ObjectModel.ObservableCollection(Of IOCBRule)
    Dim end_ As Integer = 64
    ' Example: a KC4A gets rules 1 to 16, any other panel type gets rules 1 to 64.
    If parent.PanelType = Enums.PanelType.KC2A Or parent.PanelType = Enums.PanelType.KC4A Or parent.PanelType = Enums.PanelType.KC8A Then
      end_ = 16
    End If
    For rule = 1 To end_
      ' First throws InvalidOperationException if either list lacks the current number.
      Dim input = iocbInputs.First(Function(x) x.Number = rule)
      Dim output = iocbOutputs.First(Function(x) x.Number = rule)
      Dim rul = New IOCBRule(input, output)
      IOCBRulesToBeCreated.Add(rul)
    Next
    Return New IOCBRuleList(parent, IOCBRulesToBeCreated)
  End Function

  ' This will happen when an item in the collection changes
  Private Sub ItemWasChanged(ByVal sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    'Don't raise the ItemChangedEvent if the Refresh method is called on the item in the list.
    If e.PropertyName <> "LastRefreshed" Then
      ' Every change except LastRefreshed is forwarded and forces packages on the next Save.
      RaiseEvent ItemChanged(sender)
      _getCommsPackages = True
    End If
  End Sub

  Public Event ItemChanged(sender as Object)
  ''' <summary>
  ''' Rules removed by DeleteAllItems, used by Save, AcceptChanges and RejectChanges.
  ''' </summary>
  Private _deletedItems As New List(Of IOCBRule)
  Private _CommsIOCBRuleRows As New List(Of DataRow)    'Keeps of List of the rows added in case of a RejectChanges method is called
  Private _getCommsPackages As Boolean = False   'Indicates of any of the child items has been changed therefore a package row must be created
  ''' <summary>
  ''' Holds an ACU or a Panel depending on the constructor, so members cast it to the type they
  ''' need.
  ''' </summary>
  Private parent as Object
End Class
