Imports System.ComponentModel

''' <summary>
''' The emergency contacts of a response instruction. Additions and removals are kept until Save.
''' </summary>
Public Class EmergencyContactList
    Inherits HelperClasses.MTObservableCollection(Of EmergencyContact)

    Public Event ItemChanged(ByVal sender As Object)
    Public Event EmergencyContactsChanged(ByVal sender As Object)

    Private ReadOnly parent As ResponseInstruction
    Private ReadOnly addedItems As New List(Of EmergencyContact)
    Private ReadOnly deletedItems As New List(Of EmergencyContact)
    Private _maxRowVersion As Long

    Protected Friend Sub New(ByVal parentResponseInstruction As ResponseInstruction)
        MyBase.New(DAL.EmergencyContact.GetEmergencyContacts(parentResponseInstruction))
        parent = parentResponseInstruction
        For Each item In Items
            AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        Next
        _maxRowVersion = DAL.EmergencyContact.GetMaxRowVersion(parent.ID)
    End Sub

    Public Shadows Sub Add(ByVal item As EmergencyContact)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an emergency contact")
        If Contains(item) Then Return
        If Not deletedItems.Remove(item) Then addedItems.Add(item)
        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        MyBase.Add(item)
        RaiseEvent EmergencyContactsChanged(Me)
    End Sub

    Public Shadows Sub Remove(ByVal item As EmergencyContact)
        If item Is Nothing OrElse Not Contains(item) Then Return
        If Not addedItems.Remove(item) Then deletedItems.Add(item)
        MyBase.Remove(item)
        RaiseEvent EmergencyContactsChanged(Me)
    End Sub

    ''' <summary>
    ''' Removes all contacts, as when the response instruction is deleted.
    ''' </summary>
    Protected Friend Sub Delete()
        For Each item In Items.ToList
            Remove(item)
        Next
    End Sub

    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item In Items
            item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each item In deletedItems
            item.Delete()
            item.Save(transaction)
        Next
        For Each item In Items
            item.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item In deletedItems
            item.AcceptChanges()
        Next
        For Each item In Items
            item.AcceptChanges()
        Next
        addedItems.Clear()
        deletedItems.Clear()
    End Sub

    Public Sub RejectChanges()
        For Each item In addedItems
            item.RejectChanges()
            MyBase.Remove(item)
        Next
        For Each item In deletedItems
            MyBase.Add(item)
        Next
        addedItems.Clear()
        deletedItems.Clear()
        For Each item In Items.ToList
            item.RejectChanges()
        Next
    End Sub

    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        _maxRowVersion = DAL.EmergencyContact.GetMaxRowVersion(parent.ID)
        Dim modifiedItems = If(keepChanges, Items.Where(Function(x) x.WasModified).Select(Function(x) x.ID).ToList, New List(Of Guid))
        DAL.EmergencyContact.Populate(parent.ID, keepChanges, modifiedItems)
        Dim current = DAL.EmergencyContact.GetEmergencyContacts(parent).ToList
        For Each item In Items.ToList
            If Not addedItems.Contains(item) AndAlso Not current.Contains(item) Then MyBase.Remove(item)
        Next
        For Each item In current
            If Not Items.Contains(item) AndAlso Not deletedItems.Contains(item) Then
                AddHandler item.PropertyChanged, AddressOf ItemHasChanged
                MyBase.Add(item)
            End If
        Next
    End Sub

    Friend Sub CheckForChanges()
        For Each item In Items
            item.CheckForChanges(_maxRowVersion)
        Next
    End Sub

    Private Sub ItemHasChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ItemChanged(sender)
    End Sub

End Class
