' Represents an event action that points at a video device and one of its cameras; both are stored
' as IDs in a data row and resolved into objects on demand. The device is looked up among the
' video devices of the site that owns the parent transaction settings, and the camera among that
' device's cameras. The resolved objects are cached until RaisePropertyChangedEvents clears them.
' A private flag, set by property-change notifications, tracks unsaved edits. Save writes the row
' and a system-log entry inside a database transaction. AcceptChanges or RejectChanges then
' finishes the row, the edit history and the log entries, and Refresh reloads the row from the
' data layer.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.DAL
Imports Valvivio.Enums

Public Class VideoAction
    Inherits EventAction

#Region "Fields"
    Private _camera As Camera
    Private _videoDevice As VideoDevice
    ''' <summary>
    ''' The modified state comes from this flag, not from the row state. PropertyHasChanged and the
    ''' new-item constructor set it; AcceptChanges, RejectChanges and Refresh clear or restore it.
    ''' </summary>
    Private _wasModified As Boolean

    Protected Shared ReadOnly CameraEventArgs As New PropertyChangedEventArgs(NameOf(Camera))
    Protected Shared ReadOnly VideoDeviceEventArgs As New PropertyChangedEventArgs(NameOf(VideoDevice))

    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _deletedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Each validation context targets a single member, so only that property's Required attribute
    ''' is checked.
    ''' </summary>
    Private CameraValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = NameOf(Camera)}
    Private VideoDeviceValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = NameOf(VideoDevice)}
#End Region

#Region "Protected"
    Protected ModifiedRowDeleted As Boolean
#End Region

#Region "Properties"
    <Required(ErrorMessageResourceName:="RequiredCamera", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Camera As Camera
        Get
            ' The camera is resolved only when a camera ID is stored and the device resolves.
            ' Calling the VideoDevice getter fills _videoDevice, which the next line uses. For a
            ' Deleted row the predicate rejects every camera, so the result is Nothing.
            If _camera Is Nothing AndAlso IsDBNull(_row("Camera_ID")) = False AndAlso VideoDevice IsNot Nothing Then
                _camera = _videoDevice.Cameras.FirstOrDefault(Function(x As Camera) As Boolean
                                                                  Return _row.RowState <> DataRowState.Deleted AndAlso Object.Equals(x.ID, _row("Camera_ID"))
                                                              End Function)
            End If
            Return _camera
        End Get
        Set
            ' Required rejects Nothing by throwing, which keeps the ID read on the line after the
            ' assignment from failing on a null camera.
            Validator.ValidateProperty(Value, CameraValidationContext)
            ' The getter returns the old camera, which is recorded before the field is replaced.
            _propertyHistory.Add("Camera", Camera, Me)
            _camera = Value
            _row("Camera_ID") = _camera.ID
            OnPropertyChanged(CameraEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredVideoDevice", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property VideoDevice As VideoDevice
        Get
            If _videoDevice Is Nothing Then
                ' The lookup goes from the parent transaction settings to the site that owns them.
                ' A Deleted row's current values can't be read, so the original device ID is used
                ' instead.
                _videoDevice = CType(CType(Parent, TransactionSettings).Parent, Site).VideoDevices.FirstOrDefault(Function(x As VideoDevice) As Boolean
                                                                                                                      If _row.RowState = DataRowState.Deleted Then
                                                                                                                          Return Object.Equals(x.ID, _row("VideoDevice_ID", DataRowVersion.Original))
                                                                                                                      Else
                                                                                                                          Return Object.Equals(x.ID, _row("VideoDevice_ID"))
                                                                                                                      End If
                                                                                                                  End Function)
            End If
            Return _videoDevice
        End Get
        Set
            ' Validation runs before anything is changed, so a rejected Nothing leaves the
            ' history, the cache and the row as they were.
            Validator.ValidateProperty(Value, VideoDeviceValidationContext)
            _propertyHistory.Add("VideoDevice", VideoDevice, Me)
            _videoDevice = Value
            _row("VideoDevice_ID") = _videoDevice.ID
            OnPropertyChanged(VideoDeviceEventArgs)
        End Set
    End Property

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Return MyBase.Item(propertyName)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
#End Region

#Region "Events"
    Friend Event VideoActionRejectedEvent(sender As VideoAction)
#End Region

#Region "Constructors"
    Protected Friend Sub New(row As DataRow, parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings, EventActionType.VideoAction)
        ' Any property change now marks the action modified; PropertyHasChanged filters out
        ' LastRefreshed.
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        AddHandler DAL.VideoAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    Protected Friend Sub New(parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.VideoAction.Create(), parentTransactionSettings, EventActionType.VideoAction)
        ' These defaults are set before the PropertyChanged handler is attached, so they do not
        ' set the modified flag. The explicit assignment at the end makes a new, unsaved action
        ' count as modified.
        Me.TimeZone = Valvivio.TimeZone.AllDay
        _row("DuringTimeZone") = True
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        AddHandler DAL.VideoAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        _wasModified = True
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' The log type is taken from the row state before the data-layer calls below, because those
    ''' calls can change that state.
    ''' </summary>
    Friend Overrides Sub Save(transaction As DbTransaction)
        Dim tt = New SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            tt = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            tt = SystemTransactionType.Deleted
        Else
            tt = SystemTransactionType.Updated
        End If

        ' A deleted row is not added again; only its deletion is saved.
        If _row.RowState <> DataRowState.Deleted Then DAL.VideoAction.Add(_row)
        DAL.VideoAction.Save(_row, transaction)

        ' A log entry is written only when properties were edited. It carries the grandparent and
        ' the parent's name as context.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(tt, New List(Of Object)({Me}), _propertyHistory, Parent.Parent, "", Parent.Name)
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.VideoAction.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' After AcceptChanges a deleted row becomes Detached. The handler on the shared event is then
    ''' removed, so the event stops calling into this discarded object.
    ''' </summary>
    Friend Overloads Sub AcceptChanges()
        _row.AcceptChanges()
        If _row.RowState = DataRowState.Detached Then
            RemoveHandler DAL.VideoAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        End If
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        ' A row that is already Detached was never added to a table, so there is nothing to
        ' reject; the owner is told to drop the object.
        If _row.RowState = DataRowState.Detached Then
            RemoveHandler DAL.VideoAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
            RaiseEvent VideoActionRejectedEvent(Me)
        Else
            MyBase.RejectChanges()
            ' Rejecting an added row detaches it, and that is treated the same way as a row that
            ' was already Detached.
            If _row.RowState = DataRowState.Detached Then
                RemoveHandler DAL.VideoAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
                RaiseEvent VideoActionRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If

        ' The edit history, any pending log entries and the modified flag are reset in every
        ' branch.
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Reloads this action's rows from the data layer. With keepChanges, local edits are kept and
    ''' the earlier modified flag is restored; without it, the flag is cleared.
    ''' </summary>
    Public Overloads Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        Dim previousWasModified = _wasModified
        ' The highest row version is read before reloading, so CheckForChanges can tell whether
        ' the reload brought newer data.
        Dim maxRowVersion As Int64 = DAL.VideoAction.GetMaxRowVersion(CType(Parent, TransactionSettings).ID)

        ' An edited action adds its own ID to the list of rows to keep, creating the list if
        ' needed and skipping duplicates. For example, with keepChanges True, modifiedIDs Nothing
        ' and unsaved edits, the list becomes just this ID.
        If keepChanges And WasModified Then
            If modifiedIDs Is Nothing Then
                modifiedIDs = New List(Of Guid)
                modifiedIDs.Add(ID)
            ElseIf modifiedIDs.Contains(ID) = False Then
                modifiedIDs.Add(ID)
            End If
        End If

        ' The join rows are reloaded first, then the actions of the same parent settings.
        DAL.JoinTransactionSettingsVideoActions.Populate(CType(Parent, TransactionSettings).ID, False, False)
        DAL.VideoAction.Populate(CType(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
        CheckForChanges(maxRowVersion)

        If keepChanges Then
            _wasModified = previousWasModified
        Else
            _wasModified = False
        End If
    End Sub
#End Region

    Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
        If Object.Equals(row("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub

    ''' <summary>
    ''' The cached camera and device are cleared before the notifications go out, so listeners
    ''' re-resolve them from the current row.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        _camera = Nothing
        _videoDevice = Nothing
        OnPropertyChanged(VideoDeviceEventArgs)
        OnPropertyChanged(CameraEventArgs)
    End Sub

    Private Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' A LastRefreshed update is not a user edit, so it does not mark the action modified.
        If e.PropertyName = "LastRefreshed" Then Exit Sub
        _wasModified = True
    End Sub

    Private Sub ItemHasChanged(sender As Object)
        _wasModified = True
    End Sub

    Private Sub CollectionHasChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        _wasModified = True
    End Sub
End Class
