' Links one schedule (TimeZone) to a Site through a join row handled by DAL.JoinSiteTimeZones, and
' tracks whether that link, its schedule or its first-person-in reader list has changed. A link is
' built from a stored row or from a schedule, site and number. It resolves its schedule lazily
' from ApplicationSettings.TimeZones and listens to the schedule, its schedules collection and the
' reader list, so that their changes set _wasModified and are re-announced as PropertyChanged.
' Delete prepares a deletion record, and Save numbers the row through PreSave, saves the children
' and the row, then writes a history record. AcceptChanges or RejectChanges then finalises or
' rolls back that work, while the all-day, N/A and always schedules are skipped by numbering,
' saving and deletion history.
Imports Valvivio.Enums

<System.Runtime.Serialization.DataContract()> _
Public Class TimeZoneSettingsBySite : Inherits Base
    Implements IEquatable(Of TimeZoneSettingsBySite), IComparable(Of TimeZoneSettingsBySite), IComparable(Of Integer)
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Raised by RejectChanges when the join row is detached, either at the start or after the base
    ''' reject, so the owner can drop a link that never reached the data set.
    ''' </summary>
    Public Event TimeZoneSettingsBySiteRejected(ByVal tzSettings As TimeZoneSettingsBySite)

    ''' <summary>
    ''' _tzID and _siteID are set in both constructors and form the identity used by Equals,
    ''' GetHashCode and WasDeleted; later edits to the row do not change them.
    ''' </summary>
    Private _tzID As Guid
    Private _siteID As Guid
    ''' <summary>
    ''' Cached schedule, either given to the second constructor or found by the TimeZone getter; its
    ''' handlers are attached only at the moment it is assigned.
    ''' </summary>
    Private _tz As TimeZone
    ''' <summary>
    ''' Created on first read of FirstPersonIn; Save, Delete, AcceptChanges and RefreshChildren test
    ''' this field instead of the property, so they do not create a list that was never loaded.
    ''' </summary>
    Private _fpi As ReaderList
    ''' <summary>
    ''' Set by the change handlers and by the second constructor for ordinary schedules; cleared by
    ''' AcceptChanges, RejectChanges and by a refresh that does not keep changes.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' True only while RejectChanges runs; OnPropertyChanged reads it so that events raised during
    ''' a rollback do not leave the link flagged as modified.
    ''' </summary>
    Private _rejecting As Boolean

    ''' <summary>
    ''' Built by Delete; while it is pending, Save saves it instead of creating a new history
    ''' record, and AcceptChanges uses it to trigger the parent site refreshes.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Record created by the last Save; a later Save rejects it before it may create a replacement.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Public Shadows Event PropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' These shared arguments are reused for every notification, and each name matches the property
    ''' it announces.
    ''' </summary>
    Protected Shared ReadOnly FirstPersonInEventArgs As New ComponentModel.PropertyChangedEventArgs("FirstPersonIn")
    Protected Shared ReadOnly TimeZoneEventArgs As New ComponentModel.PropertyChangedEventArgs("TimeZone")
    Protected Shared ReadOnly HasFirstPersonInEventArgs As New ComponentModel.PropertyChangedEventArgs("HasFirstPersonIn")

    Public Shadows ReadOnly Property ID As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The list is owned by this link and its parent site and shares this object's property
    ''' history; its collection changes are routed to FPIChanged.
    ''' </summary>
    Public ReadOnly Property FirstPersonIn As ReaderList
        Get
            If _fpi Is Nothing Then
                _fpi = New ReaderList(Me, Parent)
                _fpi.Name = "First Person In"
                _fpi._propertyHistory = _propertyHistory
                AddHandler _fpi.CollectionChanged, AddressOf FPIChanged
            End If
            Return _fpi
        End Get
    End Property

    Public ReadOnly Property HasFirstPersonIn As Boolean
        Get
            Return TimeZone.HasFirstPersonIn(TimeZone.ID)
        End Get
    End Property

    ''' <summary>
    ''' A null TimeZoneNumber reads as 0, and the value drives both CompareTo overloads; e.g. an
    ''' unsaved link holding -1 sorts before a link holding 0 or 3.
    ''' </summary>
    Public ReadOnly Property Number() As Integer
        Get
            Return If(IsDBNull(_row("TimeZoneNumber")), 0, _row("TimeZoneNumber"))
        End Get
    End Property

    <System.Runtime.Serialization.DataMember(Name:="Schedule")> _
    Public Shadows Property TimeZone As TimeZone
        Get
            ' The schedule is looked up by the row's TimeZone_ID; on a miss, the application-wide
            ' list is refreshed once and searched again. If it is still missing, Nothing is
            ' returned and the lookup repeats on the next read.
            If _tz Is Nothing AndAlso Not IsDBNull(_row("TimeZone_ID")) Then
                _tz = ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) Object.Equals(tz.ID, _row("TimeZone_ID")))
                If _tz Is Nothing Then
                    ApplicationSettings.TimeZones.Refresh()
                    _tz = ApplicationSettings.TimeZones.FirstOrDefault(Function(tz) Object.Equals(tz.ID, _row("TimeZone_ID")))
                End If
                ' Handlers are attached only when a schedule was found; because _tz is then
                ' cached, this block runs at most once per instance.
                If _tz IsNot Nothing Then
                    AddHandler _tz.PropertyChanged, AddressOf TimeZonePropertyChanged
                    AddHandler _tz.Schedules.CollectionChanged, AddressOf TimeZoneSchedulesChanged
                End If
            End If
            Return _tz
        End Get
        Private Set(value As TimeZone)
            'Does Nothing
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public Overrides ReadOnly Property IsNew As Boolean
        Get
            ' Links to the three built-in schedules never count as new, whatever the base reports;
            ' for example, a link to AlwaysTimeZoneID reports False, so WasDeleted still queries
            ' the database for it.
            Return If(Equals(TimeZone.ID, DAL.TimeZone.AllDayTimeZoneID) OrElse Equals(TimeZone.ID, DAL.TimeZone.NATimeZoneID) OrElse Equals(TimeZone.ID, DAL.TimeZone.AlwaysTimeZoneID), False, MyBase.IsNew)
        End Get
    End Property

    'Note this method is called when getting the objects using the select statement to multiple tables
    Protected Friend Sub New(ByVal row As System.Data.DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
        _tzID = _row("TimeZone_ID")
        _siteID = _row("Site_ID")
        ' This object listens to its own PropertyChanged, so every property it announces can mark
        ' it modified through PropertyWasChanged.
        AddHandler PropertyChanged, AddressOf PropertyWasChanged
    End Sub

    Protected Friend Sub New(ByVal timeZone As TimeZone, ByVal site As Site, ByVal number As Integer)
        ' A fresh join row for this site, schedule and number comes from the DAL. Handlers are
        ' attached here directly because _tz is set without going through the getter.
        MyBase.New(DAL.JoinSiteTimeZones.Create(site.ID, timeZone.ID, number), site)
        _tz = timeZone
        AddHandler _tz.PropertyChanged, AddressOf TimeZonePropertyChanged
        AddHandler _tz.Schedules.CollectionChanged, AddressOf TimeZoneSchedulesChanged
        ' The link keeps the number passed in. PreSave assigns the next free number only to a link
        ' left unnumbered (-1), as a refresh that keeps changes leaves an unsaved one.
        _row("TimeZoneNumber") = number

        _tzID = timeZone.ID
        _siteID = site.ID

        ' Built-in schedules are added and accepted at once, so their row is unchanged and the
        ' link is not flagged. Any other schedule starts out modified, and its row is left for
        ' PreSave to add.
        If Equals(timeZone.ID, DAL.TimeZone.NATimeZoneID) OrElse Equals(timeZone.ID, DAL.TimeZone.AllDayTimeZoneID) OrElse Equals(timeZone.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
            DAL.JoinSiteTimeZones.Add(_row)
            DAL.JoinSiteTimeZones.AcceptChanges(_row)
        Else
            _wasModified = True
        End If

        AddHandler PropertyChanged, AddressOf PropertyWasChanged
    End Sub

    Protected Friend Sub PreSave()
        ' Numbering and adding the row apply only to ordinary schedules. For example, a row
        ' holding -1 gets the DAL's next number for this site and schedule type, such as 7. A
        ' result of 0 or less means no number is free, so it throws with the ReachedMaxSchedules
        ' message and leaves the row unnumbered.
        If TimeZone.ID <> DAL.TimeZone.AllDayTimeZoneID And TimeZone.ID <> DAL.TimeZone.NATimeZoneID AndAlso TimeZone.ID <> DAL.TimeZone.AlwaysTimeZoneID Then
            If IsDBNull(_row("TimeZoneNumber")) OrElse _row("TimeZoneNumber") < 0 Then
                Dim nextNum = DAL.JoinSiteTimeZones.GetNextTimeZoneNumber(_siteID, TimeZone.Type)
                If nextNum > 0 Then
                    _row("TimeZoneNumber") = nextNum
                Else
                    Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", Utils.GetResource("ReachedMaxSchedules"), 510))
                End If
            End If

            'added because when new schedule always is created, row state is modified because 
            'parent site is later deleted.
            DAL.JoinSiteTimeZones.Add(_row)
        End If
    End Sub

    Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        If (TimeZone.ID <> DAL.TimeZone.AllDayTimeZoneID And TimeZone.ID <> DAL.TimeZone.NATimeZoneID) AndAlso TimeZone.ID <> DAL.TimeZone.AlwaysTimeZoneID Then
            ' Any record left by an earlier Save is rolled back first, so a repeated Save does not
            ' leave two pending records.
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If
            Dim transType As SystemTransactionType = Nothing
            ' The record type is read from the row state before PreSave adds the row. A new link's
            ' row reads as Created here, even though it is Added by the time it is saved.
            If _row.RowState = DataRowState.Detached Then
                transType = SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                transType = SystemTransactionType.Deleted
            Else
                transType = SystemTransactionType.Updated
            End If

            ' Deleted rows skip numbering and re-adding.
            If _row.RowState <> DataRowState.Deleted Then
                PreSave()
            End If

            ' Only a schedule already loaded is saved. If its save throws ItemAlreadyDeleted, Save
            ' returns at once: no reader list, join row or history record is saved.
            If _tz IsNot Nothing Then
                Try
                    _tz.Save(transaction)
                Catch ex As ItemAlreadyDeleted
                    Exit Sub
                End Try
            End If
            If _fpi IsNot Nothing Then
                _fpi.Save(transaction)
            End If

            DAL.JoinSiteTimeZones.Save(_row, transaction)
            ' If the row is still not unchanged after the DAL save and no deletion is pending, a
            ' record of the chosen type is created with this object's history. If a deletion is
            ' pending, its record is saved instead.
            If _row.RowState <> DataRowState.Unchanged AndAlso _deletedSystemTransaction Is Nothing Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transType, New List(Of Object)({Me}), _propertyHistory, Parent, "", "")
                _savedSystemTransaction.Save(transaction)
            ElseIf _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes only the deleted row and its pending deletion record, and leaves the schedule and
    ''' reader list untouched.
    ''' </summary>
    Friend Sub CommitDelete(ByVal transaction As System.Data.Common.DbTransaction)
        If _row.RowState = DataRowState.Deleted Then
            DAL.JoinSiteTimeZones.Save(_row, transaction)
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Rows that are already deleted or detached are ignored. For ordinary schedules, the
        ' deletion record is built once, with no property history, and a loaded reader list is
        ' emptied. The row is deleted for built-in schedules too.
        If _row.RowState <> DataRowState.Deleted And _row.RowState <> DataRowState.Detached Then

            If CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AllDayTimeZoneID And CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.NATimeZoneID AndAlso CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AlwaysTimeZoneID Then
                If _deletedSystemTransaction Is Nothing Then
                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, _
                                                                                       New List(Of Object)({Me}), _
                                                                                       Nothing, _
                                                                                       Parent, _
                                                                                       "", _
                                                                                       "")
                End If
                If _fpi IsNot Nothing Then
                    _fpi.DeleteAllItems()
                End If
            End If
            DAL.JoinSiteTimeZones.Delete(_row)
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' History and pending records are rolled back first, so no saved or deleted record
        ' survives a reject.
        _rejecting = True
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _row.RowState <> DataRowState.Detached Then
            ' For a row in the data set, the schedule and reader list are rolled back when the row
            ' is deleted or the schedule is ordinary. FirstPersonIn creates the list here if it
            ' was never loaded.
            If _row.RowState = DataRowState.Deleted OrElse ((CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AllDayTimeZoneID And CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.NATimeZoneID) AndAlso CType(_row("TimeZone_ID"), Guid) <> DAL.TimeZone.AlwaysTimeZoneID) Then
                If _tz IsNot Nothing Then
                    _tz.RejectChanges()
                End If
                FirstPersonIn.RejectChanges()
                ' The base reject runs only for a changed row. If that leaves the row detached,
                ' the link is reported as rejected; otherwise HasFirstPersonIn is announced again.
                If _row.RowState <> DataRowState.Unchanged Then
                    If _row.RowState <> DataRowState.Detached Then
                        'This base version of this would raise all changed events, but the object is still detached on reject changes because
                        'it is still never added to the database collection so the rowstate just swaps between unchanged and modified if done
                        'from the RejectChanges of this class
                        MyBase.RejectChanges()
                        If _row.RowState = DataRowState.Detached Then
                            RaiseEvent TimeZoneSettingsBySiteRejected(Me)
                        Else
                            RaisePropertyChangedEvents()
                        End If
                    Else
                        RaiseEvent TimeZoneSettingsBySiteRejected(Me)
                    End If
                End If
            End If
        Else
            ' A detached row never entered the data set, so the owner is told before the schedule
            ' is rolled back.
            RaiseEvent TimeZoneSettingsBySiteRejected(Me)
            If _tz IsNot Nothing Then
                _tz.RejectChanges()
            End If
        End If
        _wasModified = False
        _rejecting = False
    End Sub

    Protected Friend Sub AcceptChanges()
        ' The join row is accepted only while it sits in the data set with changes. The schedule
        ' is accepted both on itself and in the application-wide list.
        If _row.RowState <> DataRowState.Unchanged AndAlso _row.RowState <> DataRowState.Detached Then
            DAL.JoinSiteTimeZones.AcceptChanges(_row)
        End If
        If _fpi IsNot Nothing Then
            _fpi.AcceptChanges()
        End If
        If _tz IsNot Nothing Then
            _tz.AcceptChanges()
            ApplicationSettings.TimeZones.AcceptChanges(_tz)
        End If

        _propertyHistory.Clear()
        ' Accepting a pending deletion clears it and refreshes the site's transaction settings,
        ' schedule statuses, panels, door and elevator group access levels and elevator banks.
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing

            CType(Parent, Site).RefreshTransactionSettings()
            CType(Parent, Site).RefreshTimeZoneStatuses()
            CType(Parent, Site).RefreshPanels()
            CType(Parent, Site).RefreshDoorGroupAccessLevels()
            CType(Parent, Site).RefreshElevatorGroupAccessLevels()
            CType(Parent, Site).RefreshElevatorBanks()
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        _wasModified = False
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        'no update privilege for this object
    End Sub

    Public Overrides Function ToString() As String
        Return TimeZone.Name
    End Function

    ''' <summary>
    ''' For a stored link, this checks whether the join row was deleted and, if not, whether the
    ''' schedule itself was. A new link returns False without querying.
    ''' </summary>
    Public Function WasDeleted() As Boolean
        Dim returnValue As Boolean = False
        If Not IsNew Then
            returnValue = DAL.JoinSiteTimeZones.TimeZoneSettingHasBeenDeleted(_tzID, _siteID)
            If Not returnValue Then
                returnValue = DAL.TimeZone.TimeZoneHasBeenDeleted(_tzID)
            End If
        End If
        Return returnValue
    End Function

    Friend Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        ' IsRefreshing stops the change handlers from flagging the link while the children reload.
        ' The flag is then restored when keepChanges is set and cleared otherwise.
        IsRefreshing = True

        Dim oldWasModified As Boolean = _wasModified
        TimeZone.Refresh(keepChanges)
        ' The reader list is refreshed only if it was loaded.
        If _fpi IsNot Nothing Then
            FirstPersonIn.Refresh(keepChanges, Nothing)
        End If

        If keepChanges Then
            _wasModified = oldWasModified
        Else
            _wasModified = False
        End If
        IsRefreshing = False
    End Sub

    Private Sub TimeZonePropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
        ' References and LastRefreshed changes are ignored. Any other schedule change is
        ' re-announced as TimeZone, and it marks the link modified unless this link or its
        ' schedule is refreshing.
        If e.PropertyName <> "References" AndAlso e.PropertyName <> "LastRefreshed" Then
            OnPropertyChanged(TimeZoneEventArgs)
            If Not IsRefreshing AndAlso Not TimeZone.IsRefreshing Then _wasModified = True
        End If
    End Sub

    Private Sub TimeZoneSchedulesChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged(TimeZoneEventArgs)
        If Not IsRefreshing AndAlso Not TimeZone.IsRefreshing Then _wasModified = True
    End Sub

    Private Sub FPIChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        ' A reader list change announces both FirstPersonIn and HasFirstPersonIn, since either may
        ' be bound.
        OnPropertyChanged(FirstPersonInEventArgs)
        OnPropertyChanged(HasFirstPersonInEventArgs)
        If Not IsRefreshing AndAlso Not TimeZone.IsRefreshing Then _wasModified = True
    End Sub

    Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
        ' Events raised through OnPropertyChanged also reach this handler, so during a reject or
        ' refresh OnPropertyChanged restores the flag afterwards.
        If e.PropertyName <> "References" AndAlso e.PropertyName <> "LastRefreshed" AndAlso Not IsRefreshing AndAlso Not TimeZone.IsRefreshing Then _wasModified = True
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Called by RejectChanges after the base reject leaves the row attached.
        OnPropertyChanged(HasFirstPersonInEventArgs)
    End Sub

    Public Function CompareTo(ByVal other As TimeZoneSettingsBySite) As Integer Implements IComparable(Of TimeZoneSettingsBySite).CompareTo
        ' Orders by Number, with a null number treated as 0.
        Return Number.CompareTo(other.Number)
    End Function

    Public Function CompareTo(ByVal other As Integer) As Integer Implements System.IComparable(Of Integer).CompareTo
        Return Number.CompareTo(other)
    End Function

    ''' <summary>
    ''' Checks for Equality
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns>Returns True if ID's are equal</returns>
    ''' <remarks>Returns False if ID's are both null</remarks>
    Public Overloads Function Equals(ByVal other As TimeZoneSettingsBySite) As Boolean Implements IEquatable(Of TimeZoneSettingsBySite).Equals
        If other Is Nothing Then
            Return False
        Else
            ' Two links are equal when they have the same site and schedule IDs captured at
            ' construction, whatever the rows currently hold.
            Return Object.Equals(_siteID, other._siteID) And Object.Equals(_tzID, other._tzID)
        End If
    End Function

    Public Overrides Function Equals(ByVal other As Base) As Boolean
        If Not TypeOf other Is TimeZoneSettingsBySite Then
            Return False
        Else
            Return Object.Equals(_siteID, CType(other, TimeZoneSettingsBySite)._siteID) And Object.Equals(_tzID, CType(other, TimeZoneSettingsBySite)._tzID)
        End If
    End Function

    Public Overrides Function Equals(ByVal other As Guid) As Boolean
        ' Always False: links are matched only by the site and schedule pair.
        Return False
    End Function

    Public Overrides Function Equals(ByVal other As Object) As Boolean
        If Not TypeOf other Is TimeZoneSettingsBySite Then
            Return False
        Else
            Return Object.Equals(_siteID, CType(other, TimeZoneSettingsBySite)._siteID) And Object.Equals(_tzID, CType(other, TimeZoneSettingsBySite)._tzID)
        End If
    End Function

    Public Overloads Function Equals(ByVal other As DataRow) As Boolean
        ' Nothing or detached rows never match. The Original version is used when present, because
        ' a deleted row has no current values, and an edited row still matches by its stored IDs.
        If other Is Nothing OrElse other.RowState = DataRowState.Detached Then
            Return False
        Else
            Return Object.Equals(_siteID, other.Field(Of Guid)("Site_ID", If(other.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Default))) AndAlso _
                      Object.Equals(_tzID, other.Field(Of Guid)("TimeZone_ID", If(other.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Default)))
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Combines the same two IDs that Equals compares, so equal links hash alike.
        Return _siteID.GetHashCode() Xor _tzID.GetHashCode()
    End Function

    Public Overloads Shared Operator =(ByVal base1 As TimeZoneSettingsBySite, ByVal base2 As TimeZoneSettingsBySite) As Boolean
        ' Delegates to the typed Equals of base1.
        Return base1.Equals(base2)
    End Operator

    Public Overloads Shared Operator <>(ByVal base1 As TimeZoneSettingsBySite, ByVal base2 As TimeZoneSettingsBySite) As Boolean
        Return Not base1.Equals(base2)
    End Operator

    Protected Sub OnPropertyChanged(ByVal e As ComponentModel.PropertyChangedEventArgs)
        ' The reset state is captured now, because the event runs later through the dispatcher. If
        ' it was raised during a reject or refresh, _wasModified is put back after the handlers,
        ' including PropertyWasChanged, have run.
        Dim raisedWhileResetting As Boolean = _rejecting OrElse IsRefreshing OrElse (_tz IsNot Nothing AndAlso _tz.IsRefreshing)
        MTDispatchHelper.BeginInvoke(New Action(Sub()
                                                    Dim oldWasModified As Boolean = _wasModified
                                                    RaiseEvent PropertyChanged(Me, e)
                                                    If raisedWhileResetting Then _wasModified = oldWasModified
                                                End Sub))
    End Sub
End Class
