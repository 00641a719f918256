' Holds a site's door groups in an observable collection loaded from the data layer and keeps it
' in step with that layer. Create, Delete and the internal Delete check the current principal's
' role first. Groups removed by the internal Delete are held until AcceptChanges commits them or
' RejectChanges restores them. Data-layer events add newly committed rows for this site and drop
' deleted groups, while item property changes surface as ItemChanged.
Imports System.ComponentModel
Imports System.Threading

Public Class DoorGroupList : Inherits HelperClasses.MTObservableCollection(Of DoorGroup)

  Public Event ItemChanged(ByVal sender As Object)
  Private parent As Site
  ''' <summary>
  ''' Filled only by the internal Delete and emptied by AcceptChanges or RejectChanges.
  ''' </summary>
  Private _deletedItems As New List(Of DoorGroup)

#Region "Constructors"
  Protected Friend Sub New(ByVal site As Site)
    MyBase.New(DAL.DoorGroup.GetDoorGroups(site))
    parent = site

    For Each d As DoorGroup In Items
      AddHandler d.PropertyChanged, AddressOf ItemWasChanged
    Next

    AddHandler DAL.DoorGroup.RowChanged, AddressOf RowChanged
    AddHandler DAL.DoorGroup.DoorGroupDeleted, AddressOf DoorGroupDeleted
  End Sub

#End Region

  Public Function Create() As DoorGroup
    If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Hardware") Then
      Throw New Security.SecurityException
    End If

    Dim item As New DoorGroup(parent)
    AddHandler item.PropertyChanged, AddressOf ItemWasChanged

    Add(item)
    ' A rejected new group takes itself out of the list through DoorGroupRejected.
    AddHandler item.RejectNewDoorGroup, AddressOf DoorGroupRejected
    Return item
  End Function

  Public Function Delete(ByVal item As DoorGroup) As Object

    If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Hardware") Then
      Throw New Security.SecurityException
    End If

    If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a Door Group")

    ' Returns False for an item not in the list, otherwise the result of Remove.
    If Not Contains(item) Then Return False

    ' A saved group is deleted through the item, while a new one only has its changes rejected.
    If Not item.IsNew Then
      item.Delete()
    Else
      item.RejectChanges()
    End If

    Return Remove(item)
  End Function

  Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedGuids As List(Of Guid) = Nothing)
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then Exit Sub

    Dim existing() As DoorGroup = Items.ToArray
    Dim changedGuids As New List(Of Guid)
    ' Read before Populate so each item can compare against the version it had before the reload.
    Dim oldVer As Int64 = DAL.DoorGroup.GetMaxRowVersion(parent.ID)

    If keepChanges Then changedGuids = (From x In Items Where x.WasModified Select x.ID).ToList
    ' Each existing item stays marked as refreshing until it has checked for changes and
    ' refreshed.
    For Each d As DoorGroup In existing : d.IsRefreshing = True : Next

    DAL.DoorGroup.Populate(parent.ID, keepChanges, changedGuids)

    For Each d As DoorGroup In existing
      d.CheckForChanges(oldVer)
      d.Refresh(keepChanges)
      d.IsRefreshing = False
    Next

  End Sub

#Region "Delete Init"
  Friend Sub Delete()
    If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException
    ' Works on a copy because Remove alters Items inside the loop.
    For Each d As DoorGroup In Items.ToArray
      _deletedItems.Add(d)
      d.DeleteDoorGroup()
      Remove(d)
    Next
  End Sub
#End Region

  Protected Friend Sub AcceptChanges()
    For Each d As DoorGroup In _deletedItems
      d.AcceptChanges()
    Next
    _deletedItems.Clear()

    For Each d As DoorGroup In Items
      d.AcceptChanges()
    Next
  End Sub

  Public Sub RejectChanges()
    For Each d As DoorGroup In Items
      d.RejectChanges()
    Next

    For Each d As DoorGroup In _deletedItems
      d.RejectChanges()
      ' Restored groups go to the end, not back to their old positions.
      InsertItem(Items.Count, d)
    Next
    _deletedItems.Clear()
  End Sub

  Private Sub ItemWasChanged(sender As Object, ByVal e As PropertyChangedEventArgs)
    ' LastRefreshed changes are not reported as edits.
    If e.PropertyName = "LastRefreshed" Then Exit Sub
    RaiseEvent ItemChanged(sender)
  End Sub

  Private Sub RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
    ' Passes only committed additions for this site, so a row added for another site exits here.
    If e.Action <> DataRowAction.Add OrElse e.Row.RowState <> DataRowState.Unchanged OrElse
      Not Equals(e.Row("Site_ID"), parent.ID) Then Exit Sub

    ' Avoids a duplicate when the row's ID is already in the list.
    If FirstOrDefault(Function(x As DoorGroup) Equals(x.ID, e.Row("ID"))) IsNot Nothing Then Exit Sub

    Dim item As New DoorGroup(e.Row, parent)
    AddHandler item.PropertyChanged, AddressOf ItemWasChanged
    Add(item)

    If ApplicationSettings.AppSettings IsNot Nothing AndAlso Not ApplicationSettings.AppSettings.EPlexVisible Then
      ApplicationSettings.AppSettings.CheckEplexVisibility()
    End If
  End Sub

  Private Sub DoorGroupDeleted(ByVal sender As Guid)
    Dim index = Items.ToList.FindIndex(Function(x As DoorGroup) Equals(x.ID, sender))
    ' The index is -1 when the deleted ID is not in this site's list.
    If index < 0 Then Exit Sub

    RemoveAt(index)
    If ApplicationSettings.AppSettings IsNot Nothing Then ApplicationSettings.AppSettings.CheckEplexVisibility()
  End Sub


  Private Sub DoorGroupRejected(ByVal sender As DoorGroup)
    Remove(sender)
  End Sub

End Class
