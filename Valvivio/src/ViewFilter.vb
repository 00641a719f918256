' Wraps one data row as a view filter belonging to a TransactionSettings parent, exposing its
' priority, sound, text color and time zone plus a lazily built list of principals. The ID columns
' in the row are resolved to objects from the site's or application's lists on first read and
' cached in fields. Setters record the old value in the property history, write the row and raise
' PropertyChanged through the dispatcher. Those events, and changes in the user list, set the
' modified flag. Save writes the row, its users and an audit transaction. AcceptChanges or
' RejectChanges then ends the cycle and clears the history, audit transactions and modified flag.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class ViewFilter
    Inherits Base
    Implements INotifyPropertyChanged
    'Inherited Row
    'ID
    'RowVersion
    'LastRefreshed
    Private _priority As Priority
    Private _sound As Sound
    Private _timeZone As TimeZone
    ''' <summary>
    ''' Created on first read of Users, or at once for a new filter; Nothing means the users were
    ''' never touched, so Validate, Save, Delete and the refresh methods skip them.
    ''' </summary>
    Private _users As ViewFilterPrincipalList
    Private _wasModified As Boolean
    ''' <summary>
    ''' IDs of users that RefreshChildren asks the user list to keep when refreshing with
    ''' keepChanges.
    ''' </summary>
    Private _changedUsers As List(Of Guid)
    Protected ModifiedRowDeleted As Boolean
    Friend Event ViewFilterRejectedEvent(sender As ViewFilter)
    ''' <summary>
    ''' Audit entry built by Save from the property history; AcceptChanges or RejectChanges settles
    ''' it and drops it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Audit entry built once by Delete; while it is set, Save stores it instead of building one
    ''' from the property history.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Shared, immutable event arguments, reused on every raise so each change does not allocate
    ''' new ones.
    ''' </summary>
    Protected Shared ReadOnly PriorityEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Priority")
    Protected Shared ReadOnly SoundEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Sound")
    Protected Shared ReadOnly TextColorEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TextColor")
    Protected Shared ReadOnly TimeZoneEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TimeZone")

    Public Property Priority As Priority
        Get
            ' The ID is resolved against the grandparent site's priorities only while nothing is
            ' cached. A missing list or an ID with no match leaves Nothing, so the lookup is tried
            ' again on the next read.
            If _priority Is Nothing AndAlso Not IsDBNull(_row("Priority_ID")) AndAlso CType(CType(Parent, TransactionSettings).Parent, Site).Priorities IsNot Nothing Then
                _priority = CType(CType(Parent, TransactionSettings).Parent, Site).Priorities.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Priority_ID")))
            End If
            Return _priority
        End Get
        Set(value As Priority)
            ' Reading Priority here resolves the old value before the field is overwritten, so the
            ' history holds the previous object.
            _propertyHistory.Add("Priority", Priority, Me, False, "", True, Nothing)
            _priority = value
            ' Nothing is stored as DBNull so the column stays nullable.
            If _priority Is Nothing Then
                _row("Priority_ID") = DBNull.Value
            Else
                _row("Priority_ID") = _priority.ID
            End If
            OnPropertyChanged(PriorityEventArgs)
        End Set
    End Property
    Public Property Sound As Sound
        Get
            ' Resolved and cached the same way as Priority, from the site's sounds.
            If _sound Is Nothing AndAlso Not IsDBNull(_row("Sound_ID")) AndAlso CType(CType(Parent, TransactionSettings).Parent, Site).Sounds IsNot Nothing Then
                _sound = CType(CType(Parent, TransactionSettings).Parent, Site).Sounds.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Sound_ID")))
            End If
            Return _sound
        End Get
        Set(value As Sound)
            _propertyHistory.Add("Sound", Sound, Me, False, "", False, Nothing)
            _sound = value
            If _sound Is Nothing Then
                _row("Sound_ID") = DBNull.Value
            Else
                _row("Sound_ID") = _sound.ID
            End If
            OnPropertyChanged(SoundEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Built in both constructors with MemberName "TextColor"; the setter needs it before any value
    ''' is assigned.
    ''' </summary>
    Private TextColorValidationContext As Object
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredColor")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthColor")>
    <RegularExpression("#[A-F a-f 0-9]{8}", ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="TextColor")>
    Public Property TextColor As String
        Get
            Return _row("TextColor")
        End Get
        Set(value As String)
            ' ValidateProperty throws a ValidationException for a bad value, so nothing is
            ' recorded or written and no event is raised.
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, TextColorValidationContext)
            _propertyHistory.Add("TextColor", TextColor, Me, False, "", False, Nothing)
            _row("TextColor") = value
            OnPropertyChanged(TextColorEventArgs)
        End Set
    End Property
    Public Property TimeZone As TimeZone
        Get
            ' Unlike Priority and Sound, time zones come from the application-wide list, not from
            ' the site.
            If _timeZone Is Nothing AndAlso Not IsDBNull(_row("TimeZone_ID")) AndAlso ApplicationSettings.TimeZones IsNot Nothing Then
                _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
            End If
            Return _timeZone
        End Get
        Set(value As TimeZone)
            _propertyHistory.Add("TimeZone", TimeZone, Me, False, "", True, Nothing)
            _timeZone = value
            ' Only a non-Nothing time zone is validated; clearing it always writes DBNull.
            If _timeZone Is Nothing Then
                _row("TimeZone_ID") = DBNull.Value
            Else
                ' This validation runs after the history entry and the cached field have changed
                ' but before the row is written.
                Validator.ValidateProperty(value, TimeZoneValidationContext)
                _row("TimeZone_ID") = _timeZone.ID
            End If
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property
    Private TimeZoneValidationContext As Object
    Public ReadOnly Property Users As ViewFilterPrincipalList
        Get
            ' The handlers are attached once, with the list; after that, adding, removing or
            ' editing a user sets the modified flag.
            If _users Is Nothing Then
                _users = New ViewFilterPrincipalList(Me)
                AddHandler _users.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _users.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _users
        End Get
    End Property
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            'This code only works if the DataAnnotations are on the Properties, not the fields.
            Dim errorMessage = String.Empty

            'run through the Required Attributes    
            Select Case propertyName
                ' Each validation message goes on its own line. For example, two failing
                ' attributes give two lines and one failing attribute gives one line. An
                ' ArgumentException from the lookup or validation is swallowed and leaves an empty
                ' string, which means no error.
                Case "TextColor", "TimeZone"
                    Dim results = New List(Of ValidationResult)
                    Dim validationContext = New ValidationContext(Me, Nothing, Nothing) With {
                        .MemberName = propertyName
                        }
                    Try
                        ' The current value is read through the property descriptor, so the
                        ' attributes on the property are checked against what the getter returns.
                        Dim isValid As Boolean = Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), validationContext, results)
                        If results.Count > 0 Then
                            Dim builder As New Text.StringBuilder
                            For Each valResult As ValidationResult In results
                                builder.AppendLine(valResult.ErrorMessage)
                            Next
                            errorMessage = builder.ToString()
                        End If
                    Catch ex As ArgumentException
                    End Try
                    'if we already have an error message don't check the rest
                    If Not String.IsNullOrEmpty(errorMessage) Then
                        Exit Select
                    End If
                    Select Case propertyName
                        Case "Priority"
                    End Select
                ' Sound has no checks and always reports no error; Priority is not listed here, so
                ' it falls to the base class.
                Case "Sound"
                Case Else
                    errorMessage = MyBase.Item(propertyName)
            End Select

            Return errorMessage
        End Get
    End Property
    ''' <summary>
    ''' Set by the change handlers and by a new-filter constructor; cleared by AcceptChanges,
    ''' RejectChanges and Refresh.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
    Public ReadOnly Property changedUsers As List(Of Guid)
        Get
            ' Created on first use, so callers never see Nothing.
            If _changedUsers Is Nothing Then
                _changedUsers = New List(Of Guid)
            End If
            Return _changedUsers
        End Get
    End Property
    ''' <summary>
    ''' Wraps an existing row. The users list is left for lazy creation, and the filter starts
    ''' unmodified.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
        TextColorValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "TextColor"
            }
        TimeZoneValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "TimeZone"
            }
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        ' The DAL event is shared by all instances; each handler compares IDs and reacts only to
        ' its own row.
        AddHandler DAL.ViewFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub
    ''' <summary>
    ''' Creates a new row through the DAL for a filter that is not yet saved.
    ''' </summary>
    Protected Friend Sub New(parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.ViewFilter.Create(), parentTransactionSettings)
        TextColorValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "TextColor"
            }
        TimeZoneValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "TimeZone"
            }
        _users = New ViewFilterPrincipalList(Me)
        AddHandler _users.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _users.ItemChanged, AddressOf ItemHasChanged
        ' Defaults go straight into the row and fields, bypassing the setters, so they add no
        ' history entries and raise no events.
        _row("TextColor") = "#FFFF0000"
        _timeZone = TimeZone.AllDay
        _row("TimeZone_ID") = _timeZone.ID
        ' The PropertyChanged handler is attached only after the defaults are in place.
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        AddHandler DAL.ViewFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        ' A new filter counts as modified, so it is seen as unsaved before any edit.
        _wasModified = True
    End Sub
    ''' <summary>
    ''' Returns True only if the list is empty after the base and user checks, so errors already in
    ''' the list also make it False.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)
        If _users IsNot Nothing Then _users.Validate(validationErrors)
        Return validationErrors.Count = 0
    End Function
    Friend Sub Save(transaction As DbTransaction)
        ' The kind of change is read from the row state before the DAL save, which alters that
        ' state: Detached means created, Deleted means deleted, and anything else means updated.
        Dim SystemTransactionType As New Enums.SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            SystemTransactionType = Valvivio.Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            SystemTransactionType = Valvivio.Enums.SystemTransactionType.Deleted
        Else
            SystemTransactionType = Valvivio.Enums.SystemTransactionType.Updated
        End If
        If _row.RowState <> DataRowState.Deleted Then
            DAL.ViewFilter.Add(_row)
        End If 'We don't call Delete explicitly because there are possibly children that have not been added to the DAL
        DAL.ViewFilter.Save(_row, transaction)
        ' Users are saved after the filter row, and not at all for a deleted filter, whose users
        ' were handled by Delete.
        If _row.RowState <> DataRowState.Deleted AndAlso _users IsNot Nothing Then _users.Save(transaction)
        ' A pending delete audit takes precedence; with no delete and an empty history, no audit
        ' entry is written.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType, New List(Of Object)({Me}), _propertyHistory, Parent.Parent, "", Parent.Name)
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub
    Protected Friend Overrides Sub Delete()
        ' ThisRow is in the DAL.ViewFilter table
        If _deletedSystemTransaction Is Nothing Then
            ' The audit text is built before the row goes to the DAL delete, while its values can
            ' still be read. It is built only once, so calling Delete again keeps the first text.
            ' A schedule of Nothing is left out of the text.
            Dim sb As New Text.StringBuilder
            If Priority IsNot Nothing Then sb.Append("Priority: " & Priority.Name & Environment.NewLine)
            If TimeZone IsNot Nothing Then sb.AppendLine("Schedule: " & TimeZone.Name)
            If Sound IsNot Nothing Then sb.AppendLine("Sound: " & Sound.Name & Environment.NewLine)
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Parent.Parent, sb.ToString(), Parent.Name)
        End If
        ' The users are deleted before the filter's own row.
        If _users IsNot Nothing Then _users.Delete()
        DAL.ViewFilter.Delete(_row)
    End Sub
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' OriginalRowVersion is compared with the maximum row version taken before repopulating.
        ' For example, with a maximum of 10, a row now at 12 raises every property event so bound
        ' views reread it, while a row still at 10 raises none.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
        If _users IsNot Nothing Then _users.CheckForChanges()
    End Sub
    Friend Sub AcceptChanges()
        ' Called after a successful save; it commits the row and users, empties the history and
        ' settles both audit entries.
        _row.AcceptChanges()
        If _users IsNot Nothing Then _users.AcceptChanges()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges() : _savedSystemTransaction = Nothing
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.AcceptChanges() : _deletedSystemTransaction = Nothing
        _wasModified = False
    End Sub
    Public Overrides Sub RejectChanges()
        ' Clearing the cached objects makes each getter resolve them again from the restored row.
        _sound = Nothing
        _priority = Nothing
        _timeZone = Nothing
        If _users IsNot Nothing Then _users.RejectChanges()
        ' A row that was never added has nothing to restore, so the rejected event is raised
        ' instead.
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent ViewFilterRejectedEvent(Me)
        Else
            MyBase.RejectChanges()
            ' DataRow.RejectChanges detaches a row that was only added, so that case also counts
            ' as rejected; otherwise listeners are told to reread all four properties.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent ViewFilterRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges() : _savedSystemTransaction = Nothing
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.RejectChanges() : _deletedSystemTransaction = Nothing
        _wasModified = False
        ' Handlers for the events raised above run later on the dispatcher, so the reset is queued after them.
        MTDispatchHelper.BeginInvoke(New Action(Sub() _wasModified = False))
    End Sub
    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        ' The version is read before repopulating, so CheckForChanges can detect rows that the
        ' population brought in with a newer version.
        Dim rowVersion As Long = DAL.ViewFilter.GetMaxRowVersion(CType(Parent, TransactionSettings).ID)
        Dim wasModified As Boolean = _wasModified
        ' When local edits are kept, this filter's ID is added once to modifiedIDs so the DAL
        ' population keeps its row.
        If keepChanges And wasModified Then
            If modifiedIDs Is Nothing Then
                modifiedIDs = New List(Of Guid)
                modifiedIDs.Add(ID)
            ElseIf Not modifiedIDs.Contains(ID) Then
                modifiedIDs.Add(ID)
            End If 'otherwise, we already have the ID
        End If
        ' The join table is populated before the filter rows, and both before the children and the
        ' change check.
        DAL.JoinTransactionSettingsViewFilters.Populate(CType(Parent, TransactionSettings).ID, keepChanges, False)
        DAL.ViewFilter.Populate(CType(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
        RefreshChildren(keepChanges)
        CheckForChanges(rowVersion)
        If keepChanges Then
            _wasModified = wasModified
        Else
            _wasModified = False
        End If
        ' Handlers for the events raised above run later on the dispatcher, so the final value is queued after them.
        Dim refreshedModified As Boolean = _wasModified
        MTDispatchHelper.BeginInvoke(New Action(Sub() _wasModified = refreshedModified))
    End Sub
    Public Sub RefreshChildren(Optional keepChanges As Boolean = False)
        ' When keeping changes after a modified row was replaced, every current user ID is
        ' recorded once, only while the list is still empty, so the users refresh keeps them.
        If keepChanges And ModifiedRowDeleted AndAlso (_users IsNot Nothing And changedUsers.Count = 0) Then
            For Each user In _users
                changedUsers.Add(user.ID)
            Next
        End If
        If _users IsNot Nothing Then _users.Refresh(keepChanges, changedUsers)
    End Sub
    Friend Sub SystemLoggingDeleteSave(transaction As DbTransaction)
        ' Unlike Save, this writes only the delete audit entry. It expects Delete to have built
        ' that entry first, and it rejects any pending saved entry.
        Select Case _row.RowState
            Case DataRowState.Detached
            Case Else
        End Select
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _deletedSystemTransaction.Save(transaction)
    End Sub
    'Callback
    Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
        ' Only the event for this filter's ID is acted on. The old row is removed from its table
        ' and the given row replaces it as this filter's data.
        If Object.Equals(row("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub
    ''' <summary>
    ''' Raises all four property events, for callers that need every bound value read again.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(PriorityEventArgs)
        OnPropertyChanged(SoundEventArgs)
        OnPropertyChanged(TextColorEventArgs)
        OnPropertyChanged(TimeZoneEventArgs)
    End Sub
    Private Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Changes named LastRefreshed do not mark the filter as modified.
        If Not e.PropertyName = "LastRefreshed" Then _wasModified = True
    End Sub
    Private Sub ItemHasChanged(sender As Object)
        _wasModified = True
    End Sub
    Private Sub CollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        _wasModified = True
    End Sub
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        ' The local copies are captured by the lambda, so the queued call raises with this
        ' instance and argument when it runs.
        Dim captureMeLikeYourOneEyedCat = Me
        Dim captureJustTheParameter = e
        ' The event runs later on the dispatcher, not inside the setter, so _wasModified becomes
        ' True only once the queue reaches it.
        MTDispatchHelper.BeginInvoke(New Action(
            Sub() RaiseEvent PropertyChanged(captureMeLikeYourOneEyedCat, captureJustTheParameter)
            ))
    End Sub
End Class
