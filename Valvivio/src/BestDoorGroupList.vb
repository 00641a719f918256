' Keeps an observable list of one site's door groups in step with the data layer. The constructor
' loads the site's groups from the DAL and listens to each item's PropertyChanged. It also listens
' to the DAL's RowChanged and DoorGroupDeleted events, so rows added or removed elsewhere show up
' here. Create, the item Delete and the whole-list Delete each check the current principal's role
' first. The whole-list Delete parks removed items in _deletedItems until AcceptChanges commits
' them or RejectChanges puts them back.
Imports System.Security
Imports System.Threading
Imports Valvivio.DAL
Imports Valvivio.Enums

Public Class BestDoorGroupList
    Inherits HelperClasses.MTObservableCollection(Of BestDoorGroup)

    Public Event ItemChanged(sender As Object)
    Private parent As Site
    ''' <summary>
    ''' Filled only by the whole-list Delete; both AcceptChanges and RejectChanges empty it.
    ''' </summary>
    Private _deletedItems As New List(Of BestDoorGroup)
    Protected Friend Sub New(site As Site)
        MyBase.New(DAL.BestDoorGroup.GetBestDoorGroups(site))

        Me.parent = site

        For Each bdg In Me.Items
            AddHandler bdg.PropertyChanged, AddressOf ItemWasChanged
        Next
        ' The handlers below filter these DAL events by site and by ID, so only rows for this site
        ' change the list.
        AddHandler DAL.BestDoorGroup.RowChanged, AddressOf RowChanged
        AddHandler DAL.BestDoorGroup.DoorGroupDeleted, AddressOf DoorGroupDeleted
    End Sub

    Public Function Create(type As DoorGroupType) As BestDoorGroup
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Hardware") Then
            Throw New SecurityException
        End If
        Dim newDoorGroup As New BestDoorGroup(Me.parent, type)
        AddHandler newDoorGroup.PropertyChanged, AddressOf ItemWasChanged
        Me.Add(newDoorGroup)
        AddHandler newDoorGroup.RejectNewDoorGroup, AddressOf DoorGroupRejected
        Return newDoorGroup
    End Function

    Public Sub Delete(item As BestDoorGroup)
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Hardware") Then
            Throw New SecurityException
        End If
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a Best Door Group")
        End If

        ' Items not in the list are ignored. Unsaved new items are rejected rather than deleted.
        If Me.Contains(item) Then
            If Not item.IsNew Then
                item.Delete()
            Else
                item.RejectChanges()
            End If
            Me.Remove(item)
        End If
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedGuids As List(Of Guid) = Nothing)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Dim currentDoorGroups = Items.ToArray()

            Dim ids As New List(Of Guid)
            ' The max row version is read before Populate reloads the rows, so each item compares
            ' against the version from before the reload.
            Dim currentMaxRowVersion As Long = DAL.BestDoorGroup.GetMaxRowVersion(parent.ID)

            ' Only when keepChanges is set are the IDs of modified items passed to Populate;
            ' otherwise ids stays empty.
            If keepChanges Then
                ids = (From x In Items Where x.WasModified Select x.ID).ToList()
            End If

            ' Every item is flagged before Populate, and each flag is cleared only after that item
            ' has refreshed.
            For Each bdg In currentDoorGroups
                bdg.IsRefreshing = True
            Next

            DAL.BestDoorGroup.Populate(parent.ID, keepChanges, ids)
            For Each bdg In currentDoorGroups
                bdg.CheckForChanges(currentMaxRowVersion)
                bdg.Refresh(keepChanges)

                bdg.IsRefreshing = False
            Next
        End If
    End Sub

    Friend Sub Delete()
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New SecurityException()
        End If

        ' The ToArray snapshot is needed because Remove changes Items inside the loop.
        For Each bdg In Me.Items.ToArray
            _deletedItems.Add(bdg)
            bdg.DeleteDoorGroup()
            Me.Remove(bdg)
        Next

    End Sub

    Protected Friend Sub AcceptChanges()
        For Each bdg In _deletedItems
            bdg.AcceptChanges()
        Next
        _deletedItems.Clear()
        For Each bdg In Me.Items
            bdg.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        ' The snapshot matters because rejecting an item made by Create raises RejectNewDoorGroup,
        ' and DoorGroupRejected then removes it from Items.
        For Each bdg In Me.Items.ToArray
            bdg.RejectChanges()
        Next
        For Each bdg In _deletedItems
            bdg.RejectChanges()
            ' Restored items are appended at the end, not returned to their old positions.
            MyBase.InsertItem(MyBase.Items.Count, bdg)
        Next
        _deletedItems.Clear()
    End Sub
    Private Sub ItemWasChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' A LastRefreshed change never raises ItemChanged.
        If e.PropertyName <> "LastRefreshed" Then
            RaiseEvent ItemChanged(sender)
        End If
    End Sub
    Private Sub RowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' A row becomes a new item only if it was added, is already Unchanged, belongs to this
        ' site and its ID is not yet listed.
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then
            If Equals(e.Row("Site_ID"), parent.ID) Then
                If Me.FirstOrDefault(Function(x) Equals(x.ID, e.Row("ID"))) Is Nothing Then
                    Dim bdg As New BestDoorGroup(e.Row, parent)
                    AddHandler bdg.PropertyChanged, AddressOf ItemWasChanged
                    Me.Add(bdg)
                    If ApplicationSettings.AppSettings IsNot Nothing Then
                        If Not ApplicationSettings.AppSettings.BestVisible Then
                            ApplicationSettings.AppSettings.CheckBestVisibility()
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub DoorGroupDeleted(sender As Guid)
        ' The sender is the deleted group's ID. An ID that is not listed is ignored.
        Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) Equals(x.ID, sender))
        If index >= 0 Then
            Me.RemoveAt(index)
            If ApplicationSettings.AppSettings IsNot Nothing Then
                ApplicationSettings.AppSettings.CheckBestVisibility()
            End If
        End If
    End Sub
    Private Sub DoorGroupRejected(sender As BestDoorGroup)
        Me.Remove(sender)
    End Sub

End Class
