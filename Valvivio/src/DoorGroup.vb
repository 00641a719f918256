' Represents a door group that belongs to a Site, wrapping the DataRow held by the base class plus
' two lists created on first use: the assigned doors and the schedules. Edits to the name, to
' either list or to any list item set a modified flag, and schedule edits also set a sync flag so
' that Save marks the group's doors dirty for the devices. Save and Delete check the current
' principal's roles, then write the row, the child lists and an audit SystemTransaction inside one
' database transaction; on success they call AcceptChanges and then Refresh. Refresh reloads
' through the DAL while IsRefreshing stops change tracking. The remaining methods send wireless
' commands for the doors and record attempt audits.
Imports Valvivio.DAL
Imports System.Collections.Specialized
Imports System.ComponentModel.DataAnnotations
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security
Imports System.Security.Principal
Imports System.Threading
Imports Telerik.Reporting
Imports Valvivio.Enums

Public Class DoorGroup
    Inherits UniqueBase

#Region " Events "
    ''' <summary>
    ''' Raised by RejectChanges only while the group is still new, so whoever holds the unsaved
    ''' group can discard it.
    ''' </summary>
    Friend Event RejectNewDoorGroup(ByVal sender As DoorGroup)
#End Region

#Region " Fields "

    ''' <summary>
    ''' Shared argument objects are reused for every notification; OnPropertyChanged checks for the
    ''' "WasModified" name to avoid raising itself again.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New ComponentModel.PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly AssignedDoorsEventArgs As New ComponentModel.PropertyChangedEventArgs("AssignedDoors")
    Protected Shared ReadOnly SchedulesEventArgs As New ComponentModel.PropertyChangedEventArgs("Schedules")
    Protected Shared ReadOnly WasModifiedEventArgs As New ComponentModel.PropertyChangedEventArgs("WasModified")

    ''' <summary>
    ''' Created only through the AssignedDoors and Schedules properties; Save, AcceptChanges,
    ''' RejectChanges, Refresh and DeleteDoorGroup read the fields directly and skip a list that was
    ''' never loaded.
    ''' </summary>
    Private _assignedDoors As EPlexDoorList
    Private _schedules As DoorGroupScheduleList
    ''' <summary>
    ''' Set by the change handlers and by the new-group constructor; cleared by AcceptChanges,
    ''' RejectChanges and DeleteDoorGroup.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Set when the schedule list or a schedule item changes; while true, Save calls
    ''' MarkDoorGroupDoorsDirty in the same transaction.
    ''' </summary>
    Private _syncRequired As Boolean
    ''' <summary>
    ''' Both audit records stay pending until AcceptChanges or RejectChanges settles them and sets
    ''' the field back to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built in each constructor with MemberName "Name", so Validator.ValidateProperty applies the
    ''' Required and StringLength(50) attributes on Name.
    ''' </summary>
    Private NameValidationContext As Object
#End Region

#Region " Properties "

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name() As String
        Get
            ' ADO.NET does not allow current values to be read from a deleted row, so an empty
            ' name is returned instead; ToString relies on this as well.
            If (_row.RowState = DataRowState.Deleted) Then
                Return String.Empty
            End If

            Return _row("Name").ToString()
        End Get
        Set(ByVal value As String)
            ' Validation runs before anything is recorded; an invalid value throws
            ' ValidationException and leaves both the row and the history unchanged.
            Validator.ValidateProperty(value, NameValidationContext)
            ' The getter still returns the old value here, so the history records the previous
            ' name; Save writes an audit record only when this history has entries.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            ' The overridden OnPropertyChanged also sets _wasModified unless a refresh is in
            ' progress.
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Hides the base Parent to return it typed as Site; DirectCast throws if the parent is some
    ''' other type.
    ''' </summary>
    Public Shadows ReadOnly Property Parent() As Site
        Get
            Return DirectCast(MyBase.Parent, Site)
        End Get
    End Property

    Public ReadOnly Property AssignedDoors() As EPlexDoorList
        Get
            ' The handlers are attached once, when the list is first created.
            If (_assignedDoors Is Nothing) Then
                _assignedDoors = New EPlexDoorList(Me)
                AddHandler _assignedDoors.CollectionChanged, AddressOf DoorAssignmentChanged
                AddHandler _assignedDoors.ItemChanged, AddressOf ItemWasChanged
            End If

            Return _assignedDoors
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public ReadOnly Property Schedules() As DoorGroupScheduleList
        Get
            If (_schedules Is Nothing) Then
                _schedules = New DoorGroupScheduleList(Me)
                AddHandler _schedules.CollectionChanged, AddressOf SchedulesChanged
                AddHandler _schedules.ItemChanged, AddressOf ItemWasChanged
            End If

            Return _schedules
        End Get
    End Property

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Wraps an existing row and subscribes to the DAL's row-removed and gateway-changed events.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)

        With Me
            .NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        End With

        AddHandler DAL.DoorGroup.RemovedFromDatabase, AddressOf ModifiedRowDeleted
        AddHandler DAL.EPlexDoor.GatewayChanged, AddressOf GatewayChanged
    End Sub

    ''' <summary>
    ''' Builds a brand-new group with a fresh DAL row and a default schedule on TimeZone.Always.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site)
        MyBase.New(DAL.DoorGroup.Create(), parent)

        With Me
            .NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        End With

        Schedules.Create(TimeZone.Always, True)
        ' The fields are written to the row directly, bypassing the Name setter's validation and
        ' history. For example, if the site already has 3 groups, the name becomes the resource
        ' text followed by " # 4".
        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("EPlexDoorGroup"), parent.DoorGroups.Count + 1)
        _row("Site_ID") = parent.ID
        _row("Number") = 0
        ' Marks a fresh group as modified, so it counts as changed before the user edits anything.
        _wasModified = True

        AddHandler DAL.DoorGroup.RemovedFromDatabase, AddressOf ModifiedRowDeleted
        AddHandler DAL.EPlexDoor.GatewayChanged, AddressOf GatewayChanged
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Deletion needs a ValvivioPrincipal with the Delete-Hardware role, and it is refused while
    ''' any of the group's doors are still assigned to a gateway.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        ' Needed for auditing.
        If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        ' Needed for database.
        If Not (Thread.CurrentPrincipal.IsInRole("Delete-Hardware")) Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If

        If (DAL.DoorGroup.HasDoorsAssignedToGateway(Me)) Then
            Throw New InvalidOperationException(Utils.GetDataValidationResource("PutDoorsOutOfService"))
        End If

        Dim successful As Boolean = False

        ' When the database is marked unreachable, nothing is deleted or written, and success
        ' stays false, so AcceptChanges never runs.
        If (DatabaseState.CanConnect) Then
            Try
                ' Runs before the connection opens, so the in-memory row and the loaded child
                ' lists are already marked deleted when the save begins.
                DeleteDoorGroup()

                Using connection As DbConnection = DAL.Common.GetNewConnection()
                    connection.Open()

                    Using transaction As DbTransaction = connection.BeginTransaction()
                        Try
                            DAL.DoorGroup.Save(_row, transaction)
                            _deletedSystemTransaction.Save(transaction)

                            transaction.Commit()
                            successful = True
                        Catch ex As DBConcurrencyException
                            ' Failed due to deleting an already deleted DoorGroup. Silently ignore, as the user does not care at this point.
                            successful = True
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ' The inner catch-all rethrows any error from inside the transaction as a plain
                ' Exception, so this handler sees only SqlExceptions raised outside it, such as
                ' one from opening the connection; it marks the database unreachable and returns
                ' without throwing.
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
        End If

        ' AcceptChanges commits the pending row and audit state locally; Refresh(False) then
        ' reloads without keeping local edits.
        If successful Then
            If Not ApplicationSettings.AppSettings Is Nothing Then
                ApplicationSettings.AppSettings.CheckEplexVisibility()
            End If

            AcceptChanges()
            Refresh(False)
        End If
    End Sub

    ''' <summary>
    ''' Used to delete a DoorGroup.
    ''' </summary>
    Public Sub DeleteDoorGroup()
        ' Only lists that were actually loaded are cleared; a list never accessed is left alone.
        If (_assignedDoors IsNot Nothing) Then
            _assignedDoors.DeleteAllItems()
        End If
        If (_schedules IsNot Nothing) Then
            _schedules.DeleteAllItems()
        End If

        ' An existing pending audit is reused, so calling this again before AcceptChanges does not
        ' create a second Deleted record.
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, Parent, String.Empty, String.Empty)
        End If

        DAL.DoorGroup.Delete(_row)
        ' Both flags are cleared so that a deleted group is not reported as modified or needing
        ' sync.
        _syncRequired = False
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Raises change events only for a stored group whose row version has moved past the given one.
    ''' For example, Refresh passes the version from before the reload: if that was 10 and the
    ''' reloaded OriginalRowVersion is 12, the events fire; if it is still 10, nothing fires.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Sub Save()
        ' Needed for database.
        If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        ' Edit-Doors allows saving any group, while Add-Hardware alone is enough only while the
        ' group is new; for instance, a user holding only Add-Hardware cannot save the group after
        ' its first save.
        If Not (Thread.CurrentPrincipal.IsInRole("Edit-Doors")) AndAlso Not (Thread.CurrentPrincipal.IsInRole("Add-Hardware") AndAlso IsNew) Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If

        If (_validationErrors Is Nothing) Then
            _validationErrors = New List(Of ValvivioValidationError)
        End If

        If Not (Validate(_validationErrors)) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        ' A group changed only through its lists or flags still has an Unchanged row; SetModified
        ' makes the DAL save treat the row as modified.
        If WasModified AndAlso _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        End If

        MyBase.PreSave()

        Dim successful As Boolean = False

        ' Make the changes.
        If (DatabaseState.CanConnect) Then
            Try
                Using connection As DbConnection = DAL.Common.GetNewConnection()
                    connection.Open()

                    Using transaction As DbTransaction = connection.BeginTransaction()
                        Try
                            ' The audit type is chosen before DAL.DoorGroup.Save, so it reflects
                            ' the row state before the write: Detached means Created, Deleted
                            ' means Deleted, and anything else means Updated.
                            Dim transactionType As SystemTransactionType = Nothing
                            If _row.RowState = DataRowState.Detached Then
                                transactionType = SystemTransactionType.Created
                            Else
                                If _row.RowState = DataRowState.Deleted Then
                                    transactionType = SystemTransactionType.Deleted
                                Else
                                    transactionType = SystemTransactionType.Updated
                                End If
                            End If

                            DAL.DoorGroup.Save(_row, transaction)

                            ' The child lists and the device dirty marking share the same
                            ' transaction, so a failure at any step rolls everything back.
                            If Not _assignedDoors Is Nothing Then _assignedDoors.Save(transaction)
                            If Not _schedules Is Nothing Then _schedules.Save(transaction)
                            If _syncRequired Then DAL.DeviceStatus.MarkDoorGroupDoorsDirty(Me, transaction)

                            ' A save with no recorded property history writes no audit record.
                            If _propertyHistory.Count > 0 Then
                                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, Parent, "", "")
                                _savedSystemTransaction.Save(transaction)
                            End If

                            transaction.Commit()
                            successful = True
                        Catch ex As DBConcurrencyException
                            ' A row-version conflict surfaces as ValvivioConcurrencyException
                            ' after the rollback.
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException()
                        Catch ex As SqlException
                            transaction.Rollback()

                            If (ex.Number = 2627 Or ' Cannot insert duplicate key row. (unique constraint failure)
                                ex.Number = 2601 Or ' Cannot insert duplicate row in object with unique index. 
                                ex.Number = 547) Then ' Foreign Key violation.
                                ' Probably a conflict in the Name.
                                Throw New ValvivioConcurrencyException()
                            Else
                                ErrorManagement.LogError(ex.ToString())
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ' The same outer handling as in Delete: the database is marked unreachable and the
                ' method returns without reporting success.
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' Post-save work runs only after a commit, and only inside the connected branch.
            If successful Then
                If (IsNew) Then
                    If (Not ApplicationSettings.AppSettings Is Nothing AndAlso Not ApplicationSettings.AppSettings.EPlexVisible) Then
                        ApplicationSettings.AppSettings.CheckEplexVisibility()
                    End If
                End If

                ' Whether any assigned door is new has to be read before AcceptChanges runs on the
                ' door list.
                Dim assignedDoorsIsNew As Boolean
                If _assignedDoors IsNot Nothing Then
                    assignedDoorsIsNew = _assignedDoors.FirstOrDefault(Function(ByVal d As EPlexDoor) d.IsNew) IsNot Nothing
                Else
                    assignedDoorsIsNew = False
                End If

                AcceptChanges()

                ' When new doors were added, the site's access levels for this group are accepted
                ' and then refreshed.
                If assignedDoorsIsNew Then
                    Parent.AcceptChangesEPlexGroupAccessLevels(Me)
                    Parent.RefreshEPlexGroupAccessLevels(Me, True)
                End If

                Refresh(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Children are accepted first, then the row; a Detached row has nothing in its table to
    ''' accept, so the DAL call is skipped for it.
    ''' </summary>
    Friend Sub AcceptChanges()
        If Not _assignedDoors Is Nothing Then _assignedDoors.AcceptChanges()
        If Not _schedules Is Nothing Then _schedules.AcceptChanges()
        If (_row.RowState <> DataRowState.Detached) Then DAL.DoorGroup.AcceptChanges(_row)
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        _syncRequired = False
        _wasModified = False
    End Sub

    ''' <summary>
    ''' The base row is restored first and the child lists after it; then the pending audits are
    ''' rejected and released.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If Not _assignedDoors Is Nothing Then _assignedDoors.RejectChanges()
        If Not _schedules Is Nothing Then _schedules.RejectChanges()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        ' Raising these events goes through the overridden OnPropertyChanged, which sets
        ' _wasModified, so the flags must be cleared after this call rather than before it.
        RaisePropertyChangedEvents()
        If (IsNew) Then
            RaiseEvent RejectNewDoorGroup(Me)
        End If
        _syncRequired = False
        _wasModified = False
    End Sub

    ''' <summary>
    ''' IsRefreshing stops the change handlers and OnPropertyChanged from marking the group modified
    ''' while the reloaded data arrives.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        IsRefreshing = True
        Dim savedWasModified As Boolean = _wasModified
        ' The version is captured before the DAL reload so that CheckForChanges can tell whether
        ' the row changed in the database.
        Dim newVersion As Long = OriginalRowVersion

        DAL.DoorGroup.Refresh(ID, keepChanges)
        CheckForChanges(newVersion)

        If Not _assignedDoors Is Nothing Then _assignedDoors.Refresh(keepChanges, Nothing)
        If Not _schedules Is Nothing Then _schedules.Refresh(keepChanges)

        ' Restores the modified state the caller had, so a reload with keepChanges does not alter
        ' it.
        _wasModified = savedWasModified

        ' When the captured version is below zero, both flags are cleared.
        If (newVersion < 0) Then
            _syncRequired = False
            _wasModified = False
        End If
        IsRefreshing = False
    End Sub

    ''' <summary>
    ''' Adds Name and WasModified to the base notifications so that bound views reread them.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(WasModifiedEventArgs)
    End Sub

    ''' <summary>
    ''' Only the role for the requested direction is checked: CanDisarm to unlock, CanArm to arm.
    ''' </summary>
    Public Sub EPlexArmedStatusAll(ByVal UnlockAll As Boolean)   ' To arm or unlock all the doors of the EPlexDoorGroup at once.
        Dim ePlexPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Returns silently, without throwing, when the principal is not a ValvivioPrincipal.
        If ePlexPrincipal Is Nothing Then Exit Sub
        If UnlockAll Then
            ' Needed for database.
            If Not ePlexPrincipal.IsInRole("CanDisarm") Then
                Throw New SecurityException(Utils.GetResource("CanDisarm"))
            End If
        Else
            ' Needed for database.
            If Not ePlexPrincipal.IsInRole("CanArm") Then
                Throw New SecurityException(Utils.GetResource("CanArm"))
            End If
        End If

        ' Make changes.
        If Not DatabaseState.CanConnect Then Exit Sub
        For Each door As EPlexDoor In AssignedDoors
            ' Only doors in the opposite state are toggled. With UnlockAll True, armed doors are
            ' toggled and disarmed doors are left as they are; with False, the reverse applies.
            If Object.Equals(door.ArmedStatus, ArmedStatus.Armed) AndAlso UnlockAll Then
                door.ToggleArmedStatus()
            ElseIf Object.Equals(door.ArmedStatus, ArmedStatus.Disarmed) AndAlso Not UnlockAll Then
                door.ToggleArmedStatus()
            End If
        Next

        ' Audit.
        Dim uploadTransaction As New SystemTransaction(SystemTransactionType.Attempt, Utils.GetEnumResource(If(UnlockAll, PackageType.DoorUnlockAll, PackageType.DoorLockAll)), New System.Collections.Generic.List(Of Object) From {Me}, Parent, "", Nothing)
        uploadTransaction.Save()
    End Sub

    ''' <summary>
    ''' Reading AssignedDoors creates the list if it was never loaded. The result is True only when
    ''' the list is empty after validation, so errors already present on entry also cause False.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        For Each door As EPlexDoor In AssignedDoors
            door.Validate(validationErrors)
        Next

        Return validationErrors.Count = 0
    End Function

    Public Sub SyncAll()
        ' Needed for Database/Wireless.
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master")) Then
            Throw New SecurityException()
        End If

        ' Sends the download-all-packages command for the entire group, then records a single
        ' FullUpload attempt audit.
        EPlexIntegration.SendDoorGroupCommand(Thread.CurrentPrincipal, Symelor.Wireless.BLayer.WirelessTools.eWirelessCommandType.DownloadAllPackages, Me, 1)

        ' Audit.
        Dim uploadTransaction As New SystemTransaction(SystemTransactionType.Attempt, Utils.GetEnumResource(UploadType.FullUpload), New System.Collections.Generic.List(Of Object) From {Me}, Parent, "", Nothing)
        uploadTransaction.Save()
    End Sub


    Public Sub MultiSync(ByVal Doors As List(Of EPlexDoor), ByVal SyncType As EPlexSyncTypes, ByVal Timeout As Integer)
        ' Needed for Database/Wireless.
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master")) Then
            Throw New SecurityException()
        End If

        ' Full sync is requested only for EPlexSyncTypes.Full. CUShort throws OverflowException
        ' when Timeout is outside 0 to 65535, before any audit is written.
        EPlexIntegration.SendMultiSyncCommand(Thread.CurrentPrincipal, Doors, SyncType = EPlexSyncTypes.Full, CUShort(Timeout))

        For Each door As EPlexDoor In Doors
            ' Writes one audit per door, filed under the door's Parent.Parent.
            Dim uploadTransaction As New SystemTransaction(SystemTransactionType.Attempt, Utils.GetEnumResource(UploadType.FullUpload), New System.Collections.Generic.List(Of Object) From {door}, door.Parent.Parent, "", Nothing)
            uploadTransaction.Save()
        Next
    End Sub
    Public Sub RefreshAssignedDoorsStatus()
        ' Needed for Database/Wireless.
        If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse Not (Thread.CurrentPrincipal.IsInRole("View-DoorStatus")) Then
            Throw New SecurityException()
        End If

        EPlexIntegration.SendDoorGroupCommand(Thread.CurrentPrincipal, Symelor.Wireless.BLayer.WirelessTools.eWirelessCommandType.GetDoorGroupDoorStatus, Me, 1)
        ' No audit.
    End Sub
    Public Overrides Function ToString() As String
        ' A deleted row yields an empty string through the Name getter.
        Return Name
    End Function

#Region " Event Handlers "

    ''' <summary>
    ''' Raising AssignedDoors through the overridden OnPropertyChanged also raises WasModified
    ''' unless a refresh is in progress.
    ''' </summary>
    Private Sub DoorAssignmentChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        OnPropertyChanged(AssignedDoorsEventArgs)

        If Not IsRefreshing Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Adding or removing a schedule also requires a device sync, but only outside a refresh.
    ''' </summary>
    Private Sub SchedulesChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        OnPropertyChanged(SchedulesEventArgs)

        If Not IsRefreshing Then
            _syncRequired = True
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Any item change marks the group modified; only a changed schedule item also requires a sync,
    ''' while a changed door does not.
    ''' </summary>
    Private Sub ItemWasChanged(ByVal sender As Object)
        If Not IsRefreshing Then
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)

            If TypeOf sender Is DoorGroupSchedule Then
                _syncRequired = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the DAL reports a removed row with this group's ID, the current row is taken out of its
    ''' table and replaced by the reported row.
    ''' </summary>
    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        If Object.Equals(r("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = r
        End If
    End Sub

    Private Sub GatewayChanged(ByVal row As DataRow)
        ' FindIndex returns -1 when no assigned door has the row's ID, and that case is skipped;
        ' reading AssignedDoors creates the list if it was never loaded.
        Dim doorIndex = AssignedDoors.ToList.FindIndex(Function(x) Object.Equals(x.ID, row("ID")))
        If (doorIndex >= 0 And doorIndex < AssignedDoors.Count) Then
            AssignedDoors(doorIndex).MyGatewayChanged()
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Any property other than WasModified marks the group modified; the name check stops the
        ' WasModified notification from calling itself again. During a refresh, the event is only
        ' forwarded to the base class.
        If Not e.PropertyName.Contains("WasModified") AndAlso Not IsRefreshing Then
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)
        End If

        MyBase.OnPropertyChanged(e)
    End Sub

#End Region

#End Region

End Class
