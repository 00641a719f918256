' Holds the schedule statuses of one panel and records pending changes, so they can be written
' inside one DbTransaction and then accepted or rolled back. Add and DeleteItem fill the
' addedItems and deletedItems trackers. Save writes the deleted rows first and then each remaining
' item, and AcceptChanges or RejectChanges clears both trackers afterwards. Added and removed
' events from the data layer, filtered by panel ID, change the list without touching the trackers.
Imports System.Collections.ObjectModel
Imports System.Data.Common

Public Class TimeZoneStatusList
    Inherits HelperClasses.MTObservableCollection(Of TimeZoneStatus)


#Region "Constructor"
    Protected Friend Sub New(ByVal panel As Panel)
        MyBase.New(DAL.TimeZoneStatus.GetStatus(panel))
        parent = panel
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusAdded, AddressOf TimeZoneStatusAdded
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusRemoved, AddressOf TimeZoneStatusRemoved
    End Sub

    Protected Friend Sub New(ByVal p As Panel, ByVal newTimeZoneStatus As ObservableCollection(Of TimeZoneStatus))
        MyBase.New(newTimeZoneStatus)
        parent = p
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusAdded, AddressOf TimeZoneStatusAdded
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusRemoved, AddressOf TimeZoneStatusRemoved
    End Sub

    Public Shared Function Create(ByVal p As Panel) As TimeZoneStatusList
        Dim newTimeZoneStatus As New ObservableCollection(Of TimeZoneStatus)
        ' p.Parent must be a Site or the cast throws InvalidCastException; each of the site's time
        ' zones becomes one new status, except three fixed time zone IDs and the EPlexSchedule and
        ' BestSchedule types.
        For Each tz As TimeZoneSettingsBySite In CType(p.Parent, Site).TimeZones
            If tz.TimeZone.ID.ToString <> "846e966e-0000-0000-0000-0000846e966e" And tz.TimeZone.ID.ToString <> "846e966e-2400-2400-2400-2400846e966e" Then
                If tz.TimeZone.ID.ToString <> "846e966e-2401-2401-2401-2401846e966e" AndAlso tz.TimeZone.Type <> Enums.ScheduleTypes.EPlexSchedule AndAlso tz.TimeZone.Type <> Enums.ScheduleTypes.BestSchedule Then
                    newTimeZoneStatus.Add(New TimeZoneStatus(p, tz.TimeZone.ID))
                End If
            End If
        Next
        Return New TimeZoneStatusList(p, newTimeZoneStatus)
    End Function

#End Region

#Region "Properties"
    Private parent As Panel

#End Region

#Region "Friend Members"

    Friend Sub DeleteAllItems()
        Dim parentClass As System.Type = parent.GetType
        ' The runtime type must be exactly ACU or ECU; a subclass of either fails this equality
        ' test and gets the exception.
        If parentClass = GetType(ACU) OrElse parentClass = GetType(ECU) Then
            ' Iterates a copy, because DeleteItem removes from Items and changing the collection
            ' inside For Each would throw.
            For Each tz In Items.ToList
                DeleteItem(tz.TimeZoneSetting.TimeZone.ID)
            Next
        Else
            Throw New InvalidOperationException("Cannot remove schedule status")
        End If
    End Sub
    Public Sub DeleteItem(ByVal TimeZone_ID As Guid)
        Dim parentClass As System.Type = parent.GetType
        If parentClass = GetType(ACU) OrElse parentClass = GetType(ECU) Then
            Dim row As DataRow = DAL.TimeZoneStatus.Find(parent.ID, TimeZone_ID)
            Dim item As TimeZoneStatus = CType(Items, List(Of TimeZoneStatus)).Find(Function(x) CType(x, Valvivio.TimeZoneStatus).TimeZoneSetting.TimeZone.ID = TimeZone_ID)

            ' Nothing happens unless both the data row and the list item exist; the pair is
            ' recorded before removal so RejectChanges can restore the item and roll back its row.
            ' Deleting, re-adding and deleting the same item again before AcceptChanges or
            ' RejectChanges makes Dictionary.Add throw ArgumentException.
            If row IsNot Nothing AndAlso item IsNot Nothing Then
                deletedItems.Add(item, row)
                RemoveItem(row("TimeZone_ID"))
                DAL.TimeZoneStatus.Delete(row)
            End If
        Else
            Throw New InvalidOperationException("Cannot remove schedule status")
        End If
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        'Delete
        For Each row In deletedItems.Values
            DAL.TimeZoneStatus.Save(row, transaction)
        Next
        'Update
        For Each timeZoneStatus In Items
            timeZoneStatus.PreSave()
            timeZoneStatus.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        'Delete
        For Each Row In deletedItems.Values
            If Row IsNot Nothing Then Row.AcceptChanges()
        Next
        'Update
        For Each TZStatusListItem In Items
            TZStatusListItem.AcceptChanges()
        Next
        ' Clearing the trackers keeps the next Save from writing these deletions again and the
        ' next RejectChanges from undoing them.
        deletedItems.Clear()
        addedItems.Clear()
    End Sub

    ''' <summary>
    ''' Deleted items are restored through MyBase.Add, so the Add override's null and duplicate
    ''' checks do not run here.
    ''' </summary>
    Friend Sub RejectChanges()
        ' Added items are taken out and rolled back first, then every remaining item is rolled
        ' back, and only after that are deleted items put back with their rows restored.
        For Each item In addedItems
            Remove(item)
            item.RejectChanges()
        Next
        For Each TZStatusListItem In Items
            TZStatusListItem.RejectChanges()
        Next
        For Each deletedItem In deletedItems
            ' An added item whose row left the table on delete (Detached) was never saved, so it
            ' is not restored.
            If Not (addedItems.Contains(deletedItem.Key) AndAlso deletedItem.Value.RowState = DataRowState.Detached) Then MyBase.Add(deletedItem.Key)
            deletedItem.Value.RejectChanges()
        Next
        deletedItems.Clear()
        addedItems.Clear()
    End Sub
#End Region

#Region "Members"
    Private deletedItems As New Dictionary(Of TimeZoneStatus, DataRow)
    Private addedItems As New List(Of TimeZoneStatus)

    Public Sub RemoveItem(ByVal TimeZone_ID As Guid)
        ' With no match, Find returns Nothing and Remove(Nothing) leaves the collection unchanged.
        Dim item As TimeZoneStatus = CType(Items, List(Of TimeZoneStatus)).Find(Function(x) CType(x, Valvivio.TimeZoneStatus).TimeZoneSetting.TimeZone.ID = TimeZone_ID)
        Remove(item)
    End Sub

    Public Overloads Sub Add(ByVal item As TimeZoneStatus)
        If item Is Nothing Then Throw New ArgumentNullException(paramName:=Nothing, message:="Please provide a schedule status")
        ' Items added here are tracked so that RejectChanges can take them out again.
        If Contains(item) Then Throw New System.ArgumentException("This schedule status type already exists")
        ' An item that was added, removed and added again stays tracked as added.
        If Not addedItems.Contains(item) Then
            addedItems.Add(item)
        End If
        MyBase.Add(item)
    End Sub

    Public Overridable Sub RefreshStatus()
        ' Repopulates this panel's status rows, then each item raises its status change events.
        DAL.TimeZoneStatus.Populate(parent.ID)
        For Each tz In Me
            tz.RaiseStatusChangedEvents()
        Next
    End Sub

    Private Sub TimeZoneStatusAdded(ByVal row As DataRow)
        Dim parentID As Guid = Nothing
        parentID = row("Panel_ID")
        ' MyBase.Add skips the tracker, so statuses arriving from the data layer are not treated
        ' as pending additions; rows for other panels are ignored.
        If parent.ID = parentID Then MyBase.Add(New TimeZoneStatus(row, parent))
    End Sub

    Private Sub TimeZoneStatusRemoved(ByVal row As DataRow)
        ' The original values are read because the current values of a deleted row can no longer
        ' be accessed.
        Dim parentID As Guid = row("Panel_ID", DataRowVersion.Original)
        If parent.ID = parentID Then
            ' The status is matched by time zone ID; if none is present, nothing is removed.
            Dim tzStatus As TimeZoneStatus = Items.ToList.FirstOrDefault(Function(x) x.TimeZoneSetting.TimeZone.ID = row("TimeZone_ID", DataRowVersion.Original))
            If tzStatus IsNot Nothing Then Remove(tzStatus)
        End If
    End Sub

#End Region

End Class
