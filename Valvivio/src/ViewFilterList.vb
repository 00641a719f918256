Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' The view filters of an event setting, joined to it through DAL.JoinTransactionSettingsViewFilters. Additions and removals are
''' kept as join rows until Save.
''' </summary>
Public Class ViewFilterList
    Inherits HelperClasses.MTObservableCollection(Of ViewFilter)

    Public Event ItemChanged(ByVal sender As Object)

    Private ReadOnly parent As TransactionSettings
    Private ReadOnly addedRows As New Dictionary(Of ViewFilter, DataRow)
    Private ReadOnly deletedRows As New Dictionary(Of ViewFilter, DataRow)

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.JoinTransactionSettingsViewFilters.GetTransactionSettingsViewFilters(parentTransactionSettings))
        parent = parentTransactionSettings
        For Each item In Items
            AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        Next
    End Sub

    ''' <summary>
    ''' Adds a new view filter to the event setting.
    ''' </summary>
    Public Function Create() As ViewFilter
        Dim item As New ViewFilter(parent)
        addedRows.Add(item, DAL.JoinTransactionSettingsViewFilters.Create(parent.ID, item.ID))
        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        MyBase.Add(item)
        Return item
    End Function

    Public Shadows Sub Remove(ByVal item As ViewFilter)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an item")
        If Not Contains(item) Then Return
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            Dim joinRow = DAL.JoinTransactionSettingsViewFilters.Find(parent.ID, item.ID)
            If joinRow IsNot Nothing Then DAL.JoinTransactionSettingsViewFilters.Delete(joinRow)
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
            If pair.Value IsNot Nothing Then DAL.JoinTransactionSettingsViewFilters.Save(pair.Value, transaction)
            pair.Key.Save(transaction)
        Next
        For Each item In Items
            item.Save(transaction)
        Next
        For Each row In addedRows.Values
            DAL.JoinTransactionSettingsViewFilters.Save(row, transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each pair In deletedRows
            If pair.Value IsNot Nothing Then DAL.JoinTransactionSettingsViewFilters.AcceptChanges(pair.Value)
            pair.Key.AcceptChanges()
        Next
        For Each row In addedRows.Values
            DAL.JoinTransactionSettingsViewFilters.AcceptChanges(row)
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
        Dim maxRowVersion As Long = DAL.ViewFilter.GetMaxRowVersion(parent.ID)
        DAL.JoinTransactionSettingsViewFilters.Populate(parent.ID, keepChanges, addedRows.Count > 0 OrElse deletedRows.Count > 0)
        DAL.ViewFilter.Populate(parent.ID, keepChanges, modifiedIDs)
        Dim current = DAL.JoinTransactionSettingsViewFilters.GetTransactionSettingsViewFilters(parent).ToList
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

    Private Sub ItemHasChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ItemChanged(sender)
    End Sub

End Class
