' Wraps one BEST door group's DataRow, held by UniqueBase, in an editable object. Property setters
' update private fields and raise change notifications. PreSave later copies those fields back
' into the row and records the old values in _propertyHistory. Save checks the caller's role,
' validates, runs PreSave, then writes the row, any door, schedule and card-format lists already
' loaded, and a system transaction inside one database transaction; AcceptChanges and Refresh then
' resync with the database. Delete takes the same transaction path after DeleteDoorGroup marks
' everything deleted, and change tracking runs through the overridden OnPropertyChanged, which
' sets _wasModified unless IsRefreshing is set.
Imports System.ComponentModel.DataAnnotations

Public Class BestDoorGroup
    Inherits UniqueBase

    ''' <summary>
    ''' Raised by RejectChanges only while the group is still new, so whoever holds the unsaved
    ''' group can drop it.
    ''' </summary>
    Friend Event RejectNewDoorGroup(ByVal sender As BestDoorGroup)
    ''' <summary>
    ''' One shared PropertyChangedEventArgs per notified property is reused for every notification.
    ''' OnPropertyChanged inspects PropertyName, so the "WasModified" text of the last instance is
    ''' what stops its recursion.
    ''' </summary>
    Protected Shared ReadOnly EnableDaylightSavingsEventArgs As New System.ComponentModel.PropertyChangedEventArgs("UseDaylightSavings")
    Protected Shared ReadOnly PasswordEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Password")
    Protected Shared ReadOnly RegionalTimeZoneEventArgs As New System.ComponentModel.PropertyChangedEventArgs("RegionalTimeZone")
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly NumberEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Number")
    Protected Shared ReadOnly AssignedDoorsEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AssignedDoors")
    Protected Shared ReadOnly SchedulesEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Schedules")
    Protected Shared ReadOnly HolidaysEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Holidays")
    Protected Shared ReadOnly CardFormatsEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardFormats")
    Protected Shared ReadOnly WasModifiedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("WasModified")

    Private _name As String
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(33, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' The value is stored and announced before validation, so a rejected name still sits
            ' in _name and has already marked the group modified when the exception is thrown.
            _name = value
            OnPropertyChanged(NameEventArgs)
            ' ValidateProperty throws ValidationException when the Required or StringLength
            ' attribute fails, e.g. for a 34-character name against the limit of 33.
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, NameValidationContext)
        End Set
    End Property

    ''' <summary>
    ''' Nothing means the password has not been loaded yet. The getter and setter fetch it from the
    ''' database on first use, and RejectChanges resets it to Nothing so the next read reloads it.
    ''' </summary>
    Private _password As Security.SecureString
    ''' <summary>
    ''' Gets or sets the BEST Door Group Password.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(21, ErrorMessageResourceName:="LengthBestDoorGroupPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Password As Security.SecureString
        Get
            If _password Is Nothing Then
                _password = DAL.BestDoorGroup.GetPassword(ID)
            End If
            Return _password
        End Get
        Set(value As Security.SecureString)
            ' Loading the stored password before comparing means that assigning the value already
            ' in the database leaves _passwordChanged false and raises no notification.
            If _password Is Nothing Then
                _password = DAL.BestDoorGroup.GetPassword(ID)
            End If
            If _password.SecureStringEquals(value) = False Then
                _password = value
                _passwordChanged = True
                OnPropertyChanged(PasswordEventArgs)
                ' The length check runs after the value is stored and flagged. A 22-character
                ' password stays assigned and marked changed while the exception reports it, and
                ' the indexer reports it again during Validate.
                If _password.Length > 21 Then
                    Throw New ValidationException(Utils.GetDataValidationResource("LengthBestDoorGroupPassword"))
                End If
            End If
        End Set
    End Property

    Private _regionalTimeZone As TimeZoneInfo
    Public Property RegionalTimeZone As TimeZoneInfo
        Get
            Return _regionalTimeZone
        End Get
        Set(ByVal value As TimeZoneInfo)
            _regionalTimeZone = value
            OnPropertyChanged(RegionalTimeZoneEventArgs)
            ' Changing the zone always overwrites the daylight-saving flag with the zone's own
            ' SupportsDaylightSavingTime. Because UseDaylightSavings has a private setter, this is
            ' how outside code changes it.
            UseDaylightSavings = RegionalTimeZone.SupportsDaylightSavingTime
        End Set
    End Property

    Private _useDaylightSavings As Boolean
    Public Property UseDaylightSavings As Boolean
        Get
            Return _useDaylightSavings
        End Get
        Private Set(ByVal value As Boolean)
            _useDaylightSavings = value
            OnPropertyChanged(EnableDaylightSavingsEventArgs)
        End Set
    End Property

    Private _lockType As Enums.DoorGroupType
    Public ReadOnly Property LockType As Enums.DoorGroupType
        Get
            Return _lockType
        End Get
    End Property

    ''' <summary>
    ''' Holds the row's Site_ID as read by InitializeInnerMembers.
    ''' </summary>
    Private _parentID As Guid
    Public Shadows ReadOnly Property Parent As Site
        Get
            ' Narrows the base parent to Site; DirectCast throws InvalidCastException if the base
            ' parent is some other type.
            Return DirectCast(MyBase.Parent, Site)
        End Get
    End Property

    ''' <summary>
    ''' Set when a different password is assigned or a new group is created. It makes PreSave add a
    ''' history entry and Save write the plaintext into the row, and AcceptChanges and RejectChanges
    ''' clear it.
    ''' </summary>
    Private _passwordChanged As Boolean


    Private _readerModes As List(Of Object)

    ''' <summary>
    ''' Each child list is created on first access. Later methods test the field rather than the
    ''' property, so lists never touched are skipped by save, validate, refresh and delete instead
    ''' of being created.
    ''' </summary>
    Private _cardFormats As CardFormatList
    Public ReadOnly Property CardFormats As CardFormatList
        Get
            If _cardFormats Is Nothing Then
                _cardFormats = New CardFormatList(Me)
            End If
            Return _cardFormats
        End Get
    End Property

    Private _assignedDoors As BestDoorList
    Public ReadOnly Property AssignedDoors As BestDoorList
        Get
            If _assignedDoors Is Nothing Then
                _assignedDoors = New BestDoorList(Me)
                ' Collection changes and edits inside a door both feed the group's modified flag
                ' through these handlers.
                AddHandler _assignedDoors.CollectionChanged, AddressOf DoorAssignmentChanged
                AddHandler _assignedDoors.ItemChanged, AddressOf ItemWasChanged
            End If
            Return _assignedDoors
        End Get
    End Property

    Private _wasModified As Boolean
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' The flag is sticky. Once true it stays true until AcceptChanges, RejectChanges,
            ' DeleteDoorGroup or Refresh resets it. While it is false, each read reruns
            ' CheckWasModified.
            If Not _wasModified Then
                _wasModified = CheckWasModified()
            End If
            Return _wasModified
        End Get
    End Property

    Private Function CheckWasModified() As Boolean

        ' Returns true at the first difference found: an added or modified row state, a field that
        ' no longer matches its row column, a pending password, or a loaded child list that
        ' reports changes. Lists never loaded count as unchanged.
        If (_row.RowState = DataRowState.Added) OrElse (_row.RowState = DataRowState.Modified) Then
            Return True
        ElseIf _row("Name") <> _name Then
            Return True
        ElseIf _row("RegionalTimeZone") <> _regionalTimeZone.Id Then
            Return True
        ElseIf _row("UseDaylightSavings") <> _useDaylightSavings Then
            Return True
        ElseIf _row("DoorGroupType") <> _lockType Then
            Return True
        ElseIf _passwordChanged Then
            Return True
        ElseIf _schedules IsNot Nothing AndAlso _schedules.WasModified Then
            Return True
        ElseIf _assignedDoors IsNot Nothing AndAlso _assignedDoors.WasModified Then
            Return True
        ElseIf _cardFormats IsNot Nothing AndAlso _cardFormats.WasModified Then
            Return True
        Else
            Return False
        End If
    End Function

    Private _schedules As BestDoorGroupScheduleModeList
    Public ReadOnly Property Schedules As BestDoorGroupScheduleModeList
        Get
            If _schedules Is Nothing Then
                _schedules = New BestDoorGroupScheduleModeList(Me)
                AddHandler _schedules.CollectionChanged, AddressOf SchedulesChanged
                AddHandler _schedules.ItemChanged, AddressOf ItemWasChanged
            End If
            Return _schedules
        End Get
    End Property

    ''' <summary>
    ''' Built by DeleteDoorGroup and Save, written in the same database transaction as the row, then
    ''' settled and cleared by AcceptChanges or RejectChanges.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Protected Friend Sub New(row As DataRow, parent As Site)
        MyBase.New(row, parent)


        ' Every instance subscribes to this event, and ModifiedRowDeleted filters by ID, so only
        ' the matching group swaps its row.
        AddHandler DAL.BestDoorGroup.RemovedFromDatabase, AddressOf ModifiedRowDeleted
        InitializeInnerMembers()
    End Sub

    Protected Friend Sub New(parent As Site, type As Enums.DoorGroupType)
        ' Fills a fresh row with defaults before the fields are read from it. For example, a site
        ' with two groups gets the resource text followed by " # 3". The local time zone and its
        ' daylight-saving support are used, plus the given type.
        MyBase.New(DAL.BestDoorGroup.Create, parent)

        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("BestDoorGroup"), parent.BestDoorGroups.Count + 1)
        _row("Site_ID") = parent.ID
        _row("RegionalTimeZone") = TimeZoneInfo.Local.Id
        _row("UseDaylightSavings") = TimeZoneInfo.Local.SupportsDaylightSavingTime
        _row("DoorGroupType") = type

        'Defects #3483, set the password to "BEST" instead of "PASS"
        _password = "BEST".ToSecureString
        ' Must run after the row columns are filled, because it reads every field back from the
        ' row.
        InitializeInnerMembers()
        _passwordChanged = True 'To set the column after new BestGroup creation occurs, a must for BEST objects.
        ' Forced true so a brand-new group reports changes before any edit.
        _wasModified = True


        ' Bug #6356 - Created DB functions to create default schedules when a BEST group is created.
        Schedules.Create(TimeZone.AllDay, True)

        AddHandler DAL.BestDoorGroup.RemovedFromDatabase, AddressOf ModifiedRowDeleted

    End Sub
    Private Sub InitializeInnerMembers()
        _name = _row("Name")
        _parentID = _row("Site_ID")

        ' FindSystemTimeZoneById throws when the stored id is not a zone known on this machine.
        _regionalTimeZone = TimeZoneInfo.FindSystemTimeZoneById(_row("RegionalTimeZone"))
        _useDaylightSavings = _row("UseDaylightSavings")
        _lockType = CType(_row("DoorGroupType"), Enums.DoorGroupType)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The principal must be a ValvivioPrincipal holding the Delete-Hardware role; any other
        ' principal is refused.
        If TypeOf (System.Threading.Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-Hardware") = False Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        ' When the database is flagged unreachable, Delete returns without doing anything.
        If DAL.DatabaseState.CanConnect Then
            Dim success = False

            Try
                ' The row and the loaded child items are marked deleted before the connection
                ' opens; inside the transaction only the group row and the deletion transaction
                ' are written.
                DeleteDoorGroup()
                Using conn = DAL.Common.GetNewConnection
                    conn.Open()
                    Using tran = conn.BeginTransaction

                        Try
                            DAL.BestDoorGroup.Save(_row, tran)
                            _deletedSystemTransaction.Save(tran)
                            tran.Commit()
                            success = True
                        Catch ex As DBConcurrencyException
                            ' A concurrency conflict still counts as success, so a row already
                            ' changed or removed elsewhere goes on to AcceptChanges and Refresh as
                            ' deleted.
                            success = True
                        Catch ex As Exception
                            tran.Rollback()
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
                        End Try
                    End Using
                End Using

            Catch ex As SqlClient.SqlException
                ' Only errors outside the inner Try reach here, such as opening the connection,
                ' because the inner catch rethrows everything as a plain Exception. The database
                ' is flagged unreachable and the row is left in its deleted state, without
                ' AcceptChanges.
                ErrorManagement.LogError(ex.ToString)
                DAL.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            If success Then
                If ApplicationSettings.AppSettings IsNot Nothing Then
                    ApplicationSettings.AppSettings.CheckBestVisibility()
                End If
                AcceptChanges()
                Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only child lists already loaded are emptied. The deletion transaction is created once and
    ''' reused on repeated calls, and _wasModified is cleared because the pending change is now the
    ''' deletion itself.
    ''' </summary>
    Public Sub DeleteDoorGroup()

        If _assignedDoors IsNot Nothing Then _assignedDoors.DeleteAllItems()
        If _schedules IsNot Nothing Then _schedules.DeleteAllItems()
        If _cardFormats IsNot Nothing Then _cardFormats.DeleteAllItems()

        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, Parent, String.Empty, String.Empty)
        End If
        DAL.BestDoorGroup.Delete(_row)
        _wasModified = False
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)

        ' Groups that were never saved are skipped. In Refresh the version captured before the
        ' reload is passed in, so the events fire only when the reload brought a newer row.
        If IsNew = False Then
            If OriginalRowVersion > maxRowVersion Then
                'Something changed.
                RaisePropertyChangedEvents()
            End If
        End If
    End Sub

    Public Sub Save()

        ' Only a ValvivioPrincipal is accepted. Edit-Doors allows any save, while Add-Hardware
        ' alone only allows saving a group that is still new.
        If TypeOf (System.Threading.Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Doors") Then
            If Not System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Hardware") OrElse Not IsNew Then
                Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
            End If
        End If
        ' When the database is flagged unreachable, Save returns without validating or writing.
        If DAL.DatabaseState.CanConnect Then
            ' The list is reused and cleared, so Validate's result reflects only this attempt, and
            ' the exception carries every message collected.
            If _validationErrors Is Nothing Then
                _validationErrors = New List(Of ValvivioValidationError)
            Else
                _validationErrors.Clear()
            End If

            If Not Validate(_validationErrors) Then
                Throw New ValvivioValidationException(_validationErrors)
            End If
            ' A change made only to child lists or held in fields can leave the row Unchanged;
            ' SetModified makes the data layer write it.
            If WasModified AndAlso _row.RowState = DataRowState.Unchanged Then
                _row.SetModified()
            End If
            ' PreSave must run before the row state is read below, because it copies the fields
            ' into the row and fills _propertyHistory.
            PreSave()

            Dim success = False

            Try
                Using conn = DAL.Common.GetNewConnection
                    conn.Open()
                    Using tran = conn.BeginTransaction
                        Try
                            ' The system transaction type follows the row state. Detached becomes
                            ' Created and Deleted becomes Deleted; any other state, including
                            ' Added and Modified, becomes Updated.
                            Dim changeType As Enums.SystemTransactionType = Nothing
                            If _row.RowState = DataRowState.Detached Then
                                changeType = Enums.SystemTransactionType.Created
                            ElseIf _row.RowState = DataRowState.Deleted Then
                                changeType = Enums.SystemTransactionType.Deleted
                            Else
                                changeType = Enums.SystemTransactionType.Updated
                            End If
                            If _passwordChanged Then
                                ' The plaintext password goes into the row only for this write,
                                ' and AcceptChanges blanks the column again afterwards.
                                _row("Password") = Password.ToUnsecureString
                            End If

                            ' The group row is written first, then the loaded child lists, then
                            ' the history transaction. All share tran, so any failure rolls back
                            ' the whole set.
                            DAL.BestDoorGroup.Save(_row, tran)
                            If _assignedDoors IsNot Nothing Then _assignedDoors.Save(tran)
                            If _schedules IsNot Nothing Then _schedules.Save(tran)
                            If _cardFormats IsNot Nothing Then _cardFormats.Save(tran)
                            ' A history transaction is recorded only when PreSave captured at
                            ' least one change.
                            If _propertyHistory.Count > 0 Then
                                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(changeType, New List(Of Object) From {Me}, _propertyHistory, Parent.Parent, "", "")
                                _savedSystemTransaction.Save(tran)
                            End If
                            tran.Commit()
                            success = True

                        Catch ex As DBConcurrencyException
                            tran.Rollback()

                            Throw New ValvivioConcurrencyException

                        Catch ex As SqlClient.SqlException
                            tran.Rollback()
                            ' The three listed error numbers are reported as a concurrency
                            ' conflict like the one above; any other SQL error is logged and
                            ' wrapped with the saving message.
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                'Unique constraint error
                                Throw New ValvivioConcurrencyException
                            Else
                                ErrorManagement.LogError(ex.ToString)
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As Exception
                            tran.Rollback()
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' Reached only for failures outside the inner Try, since that catch converts every
                ' exception. The database is flagged unreachable and nothing is accepted, so the
                ' pending changes remain.
                ErrorManagement.LogError(ex.ToString)
                DAL.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            If success Then
                ' IsNew still reflects the state before AcceptChanges here, so only the first save
                ' of a group can trigger the visibility check, and only while BEST is hidden.
                If IsNew AndAlso ApplicationSettings.AppSettings IsNot Nothing AndAlso Not ApplicationSettings.AppSettings.BestVisible Then
                    ApplicationSettings.AppSettings.CheckBestVisibility()
                End If
                ' Captured before AcceptChanges resets the list's state, so the check below still
                ' knows the schedules had changed.
                Dim previousScheduleChanges = _schedules IsNot Nothing AndAlso _schedules.WasModified
                AcceptChanges()


                'Get the latest DoorGroup information.
                If (_assignedDoors IsNot Nothing AndAlso _assignedDoors.FirstOrDefault(Function(d) d.IsNew) IsNot Nothing) OrElse (Not _schedules Is Nothing AndAlso previousScheduleChanges) Then
                    Parent.RefreshBestGroupAccessLevels(Me, True)
                End If

                Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ensures all data is saved to the DataTable
    ''' </summary>
    Friend Overrides Sub PreSave()
        ' Added rows start as modified. For each field that differs from its column, the old
        ' column value goes into history and the column is overwritten. For example, renaming a
        ' group records the previous name and then stores the new one.
        Dim modified = _row.RowState = DataRowState.Added
        If _row("Name") <> _name Then
            _propertyHistory.Add("Name", _row("Name"), Me, False, "", True, Nothing)
            _row("Name") = _name
            modified = True
        End If
        If _row("RegionalTimeZone") <> _regionalTimeZone.Id Then
            ' The old zone is recorded as a TimeZoneInfo rebuilt from the stored id, not as the id
            ' string.
            _propertyHistory.Add("RegionalTimeZone", TimeZoneInfo.FindSystemTimeZoneById(_row("RegionalTimeZone")), Me, False, "", True, Nothing)
            _row("RegionalTimeZone") = _regionalTimeZone.Id
            modified = True
        End If
        If _row("UseDaylightSavings") <> _useDaylightSavings Then
            _propertyHistory.Add("UseDaylightSavings", _row("UseDaylightSavings"), Me, False, "", True, Nothing)
            _row("UseDaylightSavings") = _useDaylightSavings
            modified = True
        End If



        If _row("DoorGroupType") <> _lockType Then
            _propertyHistory.Add("LockType", _row("DoorGroupType"), Me, False, "", True, Nothing)
            _row("DoorGroupType") = _lockType
            modified = True
        End If
        If _passwordChanged Then
            ' The password entry passes the current password object instead of an old row value,
            ' with flag arguments different from the other entries.
            _propertyHistory.Add("Password", Password, Me, True, String.Empty, False, Nothing)
        End If

        If _assignedDoors IsNot Nothing Then _assignedDoors.PreSave()
        ' Doors are pre-saved whenever they are loaded, but schedules only when they report
        ' changes.
        If _schedules IsNot Nothing AndAlso _schedules.WasModified Then _schedules.PreSave()

        ' This can raise the flag but never clears it.
        If Not _wasModified Then
            _wasModified = modified
        End If

        MyBase.PreSave()
    End Sub

    ''' <summary>
    ''' Called after a successful save or delete. It settles the loaded child lists, clears the
    ''' password flag, blanks the plaintext password column before accepting the row, settles both
    ''' system transactions and empties history.
    ''' </summary>
    Friend Sub AcceptChanges()

        If _assignedDoors IsNot Nothing Then _assignedDoors.AcceptChanges()
        If _schedules IsNot Nothing Then _schedules.AcceptChanges()
        If _cardFormats IsNot Nothing Then _cardFormats.AcceptChanges()
        _passwordChanged = False
        ' Detached rows have nothing to accept. Deleted rows cannot be written, so the password
        ' blanking is skipped for them.
        If _row.RowState <> DataRowState.Detached Then
            If _row.RowState <> DataRowState.Deleted Then
                _row("Password") = String.Empty
            End If
            DAL.BestDoorGroup.AcceptChanges(_row)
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

        ' The password column is blanked and accepted first, and the cached password is disposed
        ' so the next read loads it fresh from the database.
        If _row.RowState <> DataRowState.Detached Then
            If _row.RowState <> DataRowState.Deleted Then
                _row("Password") = String.Empty
            End If
            DAL.BestDoorGroup.AcceptChanges(_row)
        End If
        If _password IsNot Nothing Then _password.Dispose()
        _password = Nothing

        MyBase.RejectChanges()
        If _assignedDoors IsNot Nothing Then _assignedDoors.RejectChanges()
        If _schedules IsNot Nothing Then _schedules.RejectChanges()
        If _cardFormats IsNot Nothing Then _cardFormats.RejectChanges()

        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        ' Fields are reloaded from the row only while it is still attached, and the change events
        ' then tell listeners about the restored values.
        If _row.RowState <> DataRowState.Detached Then
            InitializeInnerMembers()

            RaisePropertyChangedEvents()
        End If

        If IsNew Then
            ' IsNew is tested after the base reset; listeners can use this event to discard a
            ' group that was never saved.
            RaiseEvent RejectNewDoorGroup(Me)
        End If
        ' Both flags are cleared last, because every notification raised above sets _wasModified
        ' again when the group is not refreshing.
        _wasModified = False
        _passwordChanged = False
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)

        ' IsRefreshing stops setters and child handlers from marking the group modified while data
        ' is reloaded. The flag is restored from previousWasModified afterwards, and a negative
        ' original row version clears it instead.
        IsRefreshing = True
        Dim previousWasModified = _wasModified
        Dim origRowVer = OriginalRowVersion
        DAL.BestDoorGroup.Refresh(ID, keepChanges)
        CheckForChanges(origRowVer)
        If _assignedDoors IsNot Nothing Then _assignedDoors.Refresh(keepChanges, Nothing)
        If _schedules IsNot Nothing Then _schedules.Refresh(keepChanges)
        If _cardFormats IsNot Nothing Then _cardFormats.Refresh(keepChanges)

        _wasModified = previousWasModified
        If origRowVer < 0 Then
            _wasModified = False
        End If

        ' Without keepChanges, fields that differ from the reloaded row are pushed through the
        ' public setters so bindings see the new values, while IsRefreshing keeps those setters
        ' from marking the group modified.
        If keepChanges = False Then
            If _row.RowState <> DataRowState.Detached Then
                If String.Compare(_row("Name"), _name) <> 0 Then
                    Name = _row("Name")
                End If
                ' Setting RegionalTimeZone also resets UseDaylightSavings from the zone, so the
                ' next check compares the row's flag against that derived value.
                If (_row("RegionalTimeZone") <> _regionalTimeZone.Id) Then
                    RegionalTimeZone = TimeZoneInfo.FindSystemTimeZoneById(_row("RegionalTimeZone"))
                End If
                If (_row("UseDaylightSavings") <> _useDaylightSavings) Then
                    UseDaylightSavings = CBool(_row("UseDaylightSavings"))
                End If
            End If
            ' The password is compared only if it was already loaded. A different database value
            ' replaces and disposes the cached one; an identical value is disposed at once.
            If _password IsNot Nothing Then
                Dim pw = DAL.BestDoorGroup.GetPassword(ID)
                If String.Compare(pw.ToUnsecureString(), _password.ToUnsecureString) <> 0 Then
                    _password.Dispose()
                    _password = pw
                    OnPropertyChanged(PasswordEventArgs)
                Else
                    pw.Dispose()
                End If
            End If
        End If
        IsRefreshing = False

    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Extends the base notifications with Name, RegionalTimeZone and WasModified, the
        ' properties whose display can change after a reload or reject.
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(RegionalTimeZoneEventArgs)
        OnPropertyChanged(WasModifiedEventArgs)
    End Sub


    Public Overrides Function [Validate](validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' Runs the full validation and discards the guest-range conflict flag.
        Dim ignore = False
        Return Validate(validationErrors, ignore)
    End Function

    Public Overloads Function [Validate](validationErrors As List(Of ValvivioValidationError), ByRef guestRangeConflicts As Boolean) As Boolean
        ' The result is true only when the list ends up empty, including entries already in it on
        ' entry. Save clears the list before calling.
        MyBase.Validate(validationErrors)
        ' Me("Password") runs the default indexer below, which returns the password message or an
        ' empty string.
        Dim msg = Me("Password")
        If String.IsNullOrEmpty(msg) = False Then validationErrors.Add(New ValvivioValidationError(Me, {"Password"}, msg))

        If _assignedDoors IsNot Nothing Then
            Dim count = validationErrors.Count
            Dim doorsModified As Boolean
            For Each door In AssignedDoors
                If door.WasModified Then
                    doorsModified = True
                    door.Validate(validationErrors)
                End If
            Next
            ' The guest overlap check runs only when the door checks added no errors and at least
            ' one door changed. CheckGuestOverlap fills c, which is placed in the message.
            If validationErrors.Count = count And doorsModified Then
                Dim c As Integer
                Dim msg1 = DAL.BestDoor.CheckGuestOverlap(Parent.ID, Me, _assignedDoors.ToList, c)
                If String.IsNullOrEmpty(msg1) = False Then
                    guestRangeConflicts = True
                    validationErrors.Add(New ValvivioValidationError(Me, {"AssignedDoors"}, String.Format(Utils.GetDataValidationResource("BESTGuestRangeOverlapFound"), c)))

                End If
            End If
        End If
        If _schedules IsNot Nothing Then _schedules.Validate(validationErrors)
        If _cardFormats IsNot Nothing Then _cardFormats.Validate(validationErrors)

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Validates every loaded door, changed or not, and returns the overlap text only when none
    ''' fails. If doors were never loaded or any door has an error, it returns an empty string.
    ''' </summary>
    Public Function GetGuestRangeConflictDetails() As String
        Dim validationErrors As New List(Of ValvivioValidationError)
        If _assignedDoors IsNot Nothing Then
            For Each door In AssignedDoors
                door.Validate(validationErrors)
            Next
            If validationErrors.Count = 0 Then
                Dim c As Integer
                Return DAL.BestDoor.CheckGuestOverlap(Parent.ID, Me, _assignedDoors.ToList, c)
            End If
        End If
        Return String.Empty
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Returns the value of the next guest card which can be used when creating a BEST Door in this group.
    ''' The new door will have the number 1 greater than this card start number.
    ''' </summary>
    Public Function GetNextGuestStartNumber() As Integer
        ' Takes the larger of the database value and one above the highest in-memory
        ' GuestCardNumberStop. For example, doors ending at 100 and 250 with a database value of
        ' 200 give 251, and a database value of 300 gives 300. With no loaded doors the database
        ' value is returned unchanged.
        Dim databaseId = DAL.BestDoor.GetNextBESTCardStart(_row("Site_ID"))
        Dim localId = 0
        Dim loadedId = If(AssignedDoors.Count > 0, AssignedDoors.Max(Function(x) x.GuestCardNumberStop), 0)

        'Find the highest ID assigned in memory.
        If loadedId > localId Then localId = loadedId + 1

        'Find the highest ID assigned in the database.  Take the higher of the DB and the memory.
        If localId < databaseId Then localId = CInt(databaseId)

        Return localId
    End Function

    Public Shared Function SystemHasGSeriesLocks() As Boolean
        ' Asks the database directly and uses no instance state.
        Return DAL.BestDoorGroup.HasBestGSeriesDoorGroups
    End Function

#Region "Events"
    Private Sub DoorAssignmentChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' The notification goes through the OnPropertyChanged override below, which also marks the
        ' group modified unless it is refreshing.
        OnPropertyChanged(AssignedDoorsEventArgs)
        If Not IsRefreshing Then
            _wasModified = True
        End If
    End Sub

    Private Sub SchedulesChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        OnPropertyChanged(SchedulesEventArgs)
        If Not IsRefreshing Then
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)

        End If
    End Sub

    Private Sub HolidaysChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        ' Same pattern as SchedulesChanged, applied to holiday collection events.
        OnPropertyChanged(HolidaysEventArgs)
        If Not IsRefreshing Then
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)
        End If
    End Sub

    Private Sub CardFormatsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        OnPropertyChanged(CardFormatsEventArgs)
        If Not IsRefreshing Then
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Raised by a door or schedule list when an item inside it changes, so nested edits also count
    ''' as changes to the group.
    ''' </summary>
    Private Sub ItemWasChanged(sender As Object)
        If Not IsRefreshing Then
            _wasModified = True
            OnPropertyChanged(WasModifiedEventArgs)
        End If
    End Sub

    Private Sub ModifiedRowDeleted(row As DataRow)
        ' Only the group whose ID matches the delivered row removes its current row from the table
        ' and adopts the delivered one.
        If Object.Equals(row("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If

    End Sub

    Protected Overrides Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)

        ' Any property other than WasModified marks the group modified and announces WasModified.
        ' Skipping WasModified itself stops the nested call from recursing, and nothing is marked
        ' while IsRefreshing is set.
        If Not e.PropertyName.Contains("WasModified") Then 'Avoid infinite loop
            If Not IsRefreshing Then
                _wasModified = True
                OnPropertyChanged(WasModifiedEventArgs)
            End If
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

#End Region

    ''' <summary>
    ''' Built once per instance during field initialisation; the Name setter passes
    ''' NameValidationContext to ValidateProperty.
    ''' </summary>
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private PasswordValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Password"}

    Default Public Overloads Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            ' Validates the named property against its attributes through reflection and joins the
            ' messages with line breaks. For example, a 40-character name returns the length
            ' message. Password rules are checked only when no message was found, and the base
            ' indexer is consulted last.
            Dim result = String.Empty
            Try
                Dim results = New List(Of ValidationResult)()
                Dim context = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                ' An unknown property name yields Nothing, so validation runs against Nothing for
                ' it.
                Dim prop = Me.GetType().GetProperty(propertyName)
                Validator.TryValidateProperty(If(prop IsNot Nothing, prop.GetValue(Me, Nothing), Nothing), context, results)

                If results.Count > 0 Then
                    Dim compositeResults As New System.Text.StringBuilder

                    For Each validationResult In results
                        compositeResults.AppendLine(validationResult.ErrorMessage)
                    Next

                    result = compositeResults.ToString()
                End If

            Catch ex As ArgumentException
                'ignore invalidarg exception, it is because the programmer missed something
            Catch ex As InvalidCastException
                'the string length attribute cannot read a SecureString; the password is checked below
            Catch ex As Reflection.AmbiguousMatchException
                'a shadowed property has no single value to validate
            End Try

            If String.IsNullOrEmpty(result) Then
                Select Case propertyName
                    Case "Password"
                        ' Checked only while a new password is pending. An empty value gives the
                        ' required message; more than 21 characters gives the length message.
                        If _passwordChanged Then
                            If String.IsNullOrEmpty(_password.ToUnsecureString) Then
                                result = Utils.GetDataValidationResource("PasswordRequired")
                            ElseIf _password.Length > 21 Then
                                result = Utils.GetDataValidationResource("LengthBestDoorGroupPassword")
                            End If
                        End If
                End Select
            End If

            ' The base indexer is consulted only when this class found no problem.
            If String.IsNullOrEmpty(result) Then
                result = MyBase.Item(propertyName)
            End If

            Return result
        End Get
    End Property

End Class
