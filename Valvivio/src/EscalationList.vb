Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' The escalations of an event setting, joined to it through DAL.JoinTransactionSettingsEscalations. Additions and removals are
''' kept as join rows until Save.
''' </summary>
Public Class EscalationList
    Inherits HelperClasses.MTObservableCollection(Of Escalation)

    Public Event ItemChanged(ByVal sender As Object)
    Public Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

    Private ReadOnly parent As TransactionSettings
    Private ReadOnly addedRows As New Dictionary(Of Escalation, DataRow)
    Private ReadOnly deletedRows As New Dictionary(Of Escalation, DataRow)

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.JoinTransactionSettingsEscalations.GetTransactionSettingsEscalations(parentTransactionSettings))
        parent = parentTransactionSettings
        For Each item In Items
            AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        Next
    End Sub

    ''' <summary>
    ''' Adds a new escalation to the event setting.
    ''' </summary>
    Public Function Create() As Escalation
        Dim item As New Escalation(parent)
        addedRows.Add(item, DAL.JoinTransactionSettingsEscalations.Create(parent.ID, item.ID))
        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        MyBase.Add(item)
        Return item
    End Function

    Public Shadows Sub Remove(ByVal item As Escalation)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an item")
        If Not Contains(item) Then Return
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            Dim joinRow = DAL.JoinTransactionSettingsEscalations.Find(parent.ID, item.ID)
            If joinRow IsNot Nothing Then DAL.JoinTransactionSettingsEscalations.Delete(joinRow)
            item.Delete()
            deletedRows.Add(item, joinRow)
        End If
        MyBase.Remove(item)
    End Sub

    ''' <summary>
    ''' Removes all items, as when the event setting is deleted.
    ''' </summary>
    Protected Friend Sub Delete()
        For Each item In Items.ToList
            Remove(item)
        Next
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each pair In deletedRows
            If pair.Value IsNot Nothing Then DAL.JoinTransactionSettingsEscalations.Save(pair.Value, transaction)
            pair.Key.Save(transaction)
        Next
        For Each item In Items
            item.Save(transaction)
        Next
        For Each row In addedRows.Values
            DAL.JoinTransactionSettingsEscalations.Save(row, transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each pair In deletedRows
            If pair.Value IsNot Nothing Then DAL.JoinTransactionSettingsEscalations.AcceptChanges(pair.Value)
            pair.Key.AcceptChanges()
        Next
        For Each row In addedRows.Values
            DAL.JoinTransactionSettingsEscalations.AcceptChanges(row)
        Next
        For Each item In Items
            item.AcceptChanges()
        Next
        addedRows.Clear()
        deletedRows.Clear()
    End Sub

    Public Sub RejectChanges()
        For Each pair In addedRows
            pair.Value.RejectChanges()
            pair.Key.RejectChanges()
            MyBase.Remove(pair.Key)
        Next
        addedRows.Clear()
        For Each pair In deletedRows
            If pair.Value IsNot Nothing Then pair.Value.RejectChanges()
            pair.Key.RejectChanges()
            MyBase.Add(pair.Key)
        Next
        deletedRows.Clear()
        For Each item In Items
            item.RejectChanges()
        Next
    End Sub

    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        Dim maxRowVersion As Long = DAL.Escalation.GetMaxRowVersion(parent.ID)
        DAL.JoinTransactionSettingsEscalations.Populate(parent.ID, keepChanges, addedRows.Count > 0 OrElse deletedRows.Count > 0)
        DAL.Escalation.Populate(parent.ID, keepChanges, modifiedIDs)
        Dim current = DAL.JoinTransactionSettingsEscalations.GetTransactionSettingsEscalations(parent).ToList
        For Each item In Items.ToList
            If Not addedRows.ContainsKey(item) AndAlso Not current.Contains(item) Then MyBase.Remove(item)
        Next
        For Each item In current
            If Not Items.Contains(item) AndAlso Not deletedRows.ContainsKey(item) Then
                AddHandler item.PropertyChanged, AddressOf ItemHasChanged
                MyBase.Add(item)
            End If
        Next
        For Each item In Items
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item In Items
            item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Joins again the escalations that were reloaded from the server after their rows were
    ''' replaced, so that Save writes their join rows.
    ''' </summary>
    Friend Sub AddModifiedListToDatabase()
        For Each item In Items
            If Not addedRows.ContainsKey(item) AndAlso DAL.JoinTransactionSettingsEscalations.Find(parent.ID, item.ID) Is Nothing Then
                addedRows.Add(item, DAL.JoinTransactionSettingsEscalations.Create(parent.ID, item.ID))
            End If
        Next
    End Sub

    Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        MyBase.OnCollectionChanged(e)
        RaiseEvent ChildCollectionChanged(Me, e)
    End Sub

    Private Sub ItemHasChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ItemChanged(sender)
    End Sub

End Class
