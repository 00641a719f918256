Imports System.Collections.Specialized

''' <summary>
''' A list of readers. Built from an ACU or ECU it holds and saves that panel's readers; built from a door
''' it shows the ACU's readers assigned to the door; built from a time zone setting or a site it is
''' a chosen set of the site's readers (first person in, alarm watch or people-by-hour report),
''' saved as reader IDs.
''' </summary>
Public Class ReaderList
    Inherits HelperClasses.MTObservableCollection(Of Reader)

    Public Event ItemChanged(ByVal sender As Object)

    Private ReadOnly _acu As Panel
    Private ReadOnly _door As Door
    Private ReadOnly _site As Site
    Private ReadOnly _selectionTable As String
    Private ReadOnly _selectionOwner As Func(Of Guid)
    Private ReadOnly _deletedItems As New List(Of Reader)
    Private _selectionChanged As Boolean

    ''' <summary>The name shown for a chosen set of readers in the audit log.</summary>
    Public Property Name As String

    ''' <summary>The history that records changes to a chosen set; its owner's, when shared.</summary>
    Friend _propertyHistory As New PropertyHistoryList

#Region " Constructors "
    Protected Friend Sub New(ByVal acu As ACU)
        Me.New(CType(acu, Panel))
    End Sub

    Protected Friend Sub New(ByVal ecu As ECU)
        Me.New(CType(ecu, Panel))
    End Sub

    Private Sub New(ByVal panel As Panel)
        MyBase.New(DAL.Reader.GetReaders(panel))
        _acu = panel
        HookItems()
    End Sub

    Protected Friend Sub New(ByVal door As Door)
        MyBase.New(door.Parent.Readers.Where(Function(r) r.AssignedDoor Is door))
        _door = door
    End Sub

    ''' <summary>The first-person-in readers of a time zone of the site.</summary>
    Protected Friend Sub New(ByVal timeZoneSetting As TimeZoneSettingsBySite, ByVal site As Site)
        Me.New(site, DAL.JoinReaderSelections.FirstPersonIn, Function() timeZoneSetting.TimeZone.ID)
    End Sub

    ''' <summary>The readers of the site's alarm watch report.</summary>
    Protected Friend Sub New(ByVal site As Site)
        Me.New(site, Enums.ReadersParentType.AlarmWatchReport)
    End Sub

    Protected Friend Sub New(ByVal site As Site, ByVal parentType As Enums.ReadersParentType)
        Me.New(site, If(parentType = Enums.ReadersParentType.TotalPeopleByHourReport, DAL.JoinReaderSelections.TotalPeopleByHourReportReaders, DAL.JoinReaderSelections.AlarmWatchReaders), Function() site.ID)
    End Sub

    Private Sub New(ByVal site As Site, ByVal table As String, ByVal owner As Func(Of Guid))
        MyBase.New(SelectedReaders(site, DAL.JoinReaderSelections.GetReaderIDs(table, owner())))
        _site = site
        _selectionTable = table
        _selectionOwner = owner
        Name = table
    End Sub

    Private Shared Function SiteReaders(site As Site) As IEnumerable(Of Reader)
        Return site.Panels.OfType(Of ACU).SelectMany(Function(a) a.Readers)
    End Function

    Private Shared Function SelectedReaders(site As Site, ids As List(Of Guid)) As IEnumerable(Of Reader)
        Return SiteReaders(site).Where(Function(r) ids.Contains(r.ID)).ToList
    End Function

    ''' <summary>
    ''' The readers of a new ACU: one for each door, numbered as the door.
    ''' </summary>
    Friend Shared Function Create(ByVal acu As ACU, ByVal doors As DoorList) As ReaderList
        Dim list As New ReaderList(acu)
        For Each d As Door In doors
            list.Add(New Reader(acu, d, d.Number))
        Next
        Return list
    End Function

    ''' <summary>
    ''' The readers of a new elevator panel, numbered from 1.
    ''' </summary>
    Friend Shared Function Create(ByVal ecu As ECU, ByVal count As Integer) As ReaderList
        Dim list As New ReaderList(ecu)
        For i As Integer = 1 To count
            list.Add(New Reader(ecu, i))
        Next
        Return list
    End Function
#End Region

#Region " Changes "
    ''' <summary>The names of the readers, as the audit log shows a chosen set.</summary>
    Public ReadOnly Property ReaderNames As String
        Get
            Return String.Join(", ", Items.Select(Function(r) r.Name))
        End Get
    End Property

    Private Sub HookItems()
        For Each r In Items
            AddHandler r.PropertyChanged, AddressOf ReaderPropertyChanged
        Next
    End Sub

    Private Sub ReaderPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent ItemChanged(sender)
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As Reader)
        If _selectionTable IsNot Nothing Then RecordSelectionChange()
        MyBase.InsertItem(index, item)
        If _acu IsNot Nothing Then AddHandler item.PropertyChanged, AddressOf ReaderPropertyChanged
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        If _selectionTable IsNot Nothing Then RecordSelectionChange()
        MyBase.RemoveItem(index)
    End Sub

    Private Sub RecordSelectionChange()
        _propertyHistory.Add("ReaderNames", ReaderNames, Me, False, Name)
        _selectionChanged = True
    End Sub

    ''' <summary>
    ''' Moves a reader of this door to another door of the ACU.
    ''' </summary>
    Friend Sub ReassignReader(ByVal reader As Reader, ByVal newDoor As Door)
        MyBase.Remove(reader)
        reader.ReaderAssignmentChanged(newDoor)
        If newDoor IsNot Nothing AndAlso Not newDoor.AssignedReaders.Contains(reader) Then newDoor.AssignedReaders.Items.Add(reader)
        If newDoor IsNot Nothing Then newDoor.AssignedReaders.OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    ''' <summary>
    ''' Removes every reader; an ACU's saved readers are marked deleted and written by Save.
    ''' </summary>
    Friend Sub DeleteAllItems()
        For Each r In Items.ToList
            If _acu IsNot Nothing AndAlso Not r.IsNew Then
                r.Delete()
                _deletedItems.Add(r)
            End If
            MyBase.Remove(r)
        Next
    End Sub
#End Region

#Region " Save "
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _acu IsNot Nothing Then
            For Each r In _deletedItems
                r.Save(transaction)
            Next
            For Each r In Items
                r.Save(transaction)
            Next
        ElseIf _selectionTable IsNot Nothing AndAlso _selectionChanged Then
            DAL.JoinReaderSelections.Save(_selectionTable, _selectionOwner(), Items.Select(Function(r) r.ID).ToList, transaction)
        End If
    End Sub

    Friend Sub AcceptChanges()
        For Each r In _deletedItems
            r.AcceptChanges()
        Next
        _deletedItems.Clear()
        If _acu IsNot Nothing Then
            For Each r In Items
                r.AcceptChanges()
            Next
        End If
        _selectionChanged = False
    End Sub

    Public Sub RejectChanges()
        For Each r In _deletedItems
            r.RejectChanges()
            MyBase.Add(r)
        Next
        _deletedItems.Clear()
        If _acu IsNot Nothing Then
            For Each r In Items.ToList
                r.RejectChanges()
                If r.IsNew Then MyBase.Remove(r)
            Next
        ElseIf _site IsNot Nothing AndAlso _selectionChanged Then
            Reload(DAL.JoinReaderSelections.GetReaderIDs(_selectionTable, _selectionOwner()))
        End If
        _selectionChanged = False
    End Sub

    ''' <summary>
    ''' Re-reads the readers. An ACU's list keeps local edits when keepChanges is True.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If _acu IsNot Nothing Then
            DAL.Reader.Populate(_acu.ID, keepChanges, modifiedIDs)
            Dim current = DAL.Reader.GetReaders(_acu).ToList
            For Each r In Items.ToList
                If Not r.IsNew AndAlso Not current.Contains(r) Then MyBase.Remove(r)
            Next
            For Each r In current
                If Not Items.Contains(r) Then MyBase.Add(r)
            Next
        ElseIf _door IsNot Nothing Then
            Dim assigned = _door.Parent.Readers.Where(Function(r) r.AssignedDoor Is _door).ToList
            For Each r In Items.Except(assigned).ToList
                MyBase.Remove(r)
            Next
            For Each r In assigned.Except(Items).ToList
                MyBase.Add(r)
            Next
        ElseIf _site IsNot Nothing AndAlso Not (keepChanges AndAlso _selectionChanged) Then
            Reload(DAL.JoinReaderSelections.GetReaderIDs(_selectionTable, _selectionOwner()))
            _selectionChanged = False
        End If
    End Sub

    Private Sub Reload(ids As List(Of Guid))
        Items.Clear()
        For Each r In SelectedReaders(_site, ids)
            Items.Add(r)
        Next
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Friend Sub CheckForChanges(ByVal maxRowVersion As Long)
        For Each r In Items
            r.CheckForChanges(maxRowVersion)
        Next
    End Sub
#End Region

End Class
