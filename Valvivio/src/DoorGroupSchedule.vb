' Represents one door group's schedule entry for a single time zone, with a DataRow as the stored
' form and cached fields kept in step with it. Property setters validate the value, record the
' previous value in _propertyHistory, write both field and row, then raise PropertyChanged. Save
' writes the row through the DAL inside the caller's transaction and writes an audit system
' transaction built from that history. AcceptChanges or RejectChanges must then follow to commit
' or roll back both the row and the pending audit record. CheckForChanges, ReplaceRow and
' RejectChanges resync the cached fields when the row changes underneath, and equality is by
' parent ID plus time zone ID.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.ComponentModel.DataAnnotations

Public Class DoorGroupSchedule
    Inherits UniqueBase


#Region " Member Variables "
    ''' <summary>
    ''' Pending deletion audit record; when it is set, SystemLogging saves it instead of building a
    ''' record from property history.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Audit record written by Save or SystemLogging and held until an accept or reject call
    ''' settles it alongside the row.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Private _timeZoneID As Guid
    ''' <summary>
    ''' Resolved lazily by the TimeZone getter; cleared on RejectChanges so the next read looks it
    ''' up again.
    ''' </summary>
    Private _timeZone As TimeZone

    Private _timeZoneOnMode As Enums.EPlexTimeZoneMode
    Private _passageMode As Enums.PassageMode
    ''' <summary>
    ''' Each context names the property so Validator.ValidateProperty checks that property's
    ''' Required and EnumDataType attributes.
    ''' </summary>
    Private TimeZoneOnModeValidationContext = New ValidationContext(Me) With {.MemberName = "TimeZoneOnMode"}
    Private PassageModeValidationContext = New ValidationContext(Me) With {.MemberName = "PassageMode"}
    Private TimeZoneValidationContext = New ValidationContext(Me) With {.MemberName = "TimeZone"}
#End Region

#Region " Type Declarations "
    ''' <summary>
    ''' Shared instances are reused for every notification instead of allocating new args per
    ''' change.
    ''' </summary>
    Protected Shared ReadOnly TimeZoneOnModeEventArgs As New PropertyChangedEventArgs("TimeZoneOnMode")
    Protected Shared ReadOnly PassageModeEventArgs As New PropertyChangedEventArgs("PassageMode")
    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")
#End Region

#Region " Properties "
    <Required(ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
      EnumDataType(GetType(Enums.EPlexTimeZoneMode), ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TimeZoneOnMode As Enums.EPlexTimeZoneMode
        Get
            Return _timeZoneOnMode
        End Get
        Set(value As Enums.EPlexTimeZoneMode)
            ' Throws ValidationException before any state is touched, so a rejected value leaves
            ' history, field and row unchanged.
            Validator.ValidateProperty(value, TimeZoneOnModeValidationContext)

            ' Logs the row's current, pre-change value as text, read before the row is overwritten
            ' below.
            _propertyHistory.Add("TimeZoneOnMode", DirectCast(_row.Item("TimeZoneOnMode"), Enums.EPlexTimeZoneMode).ToString)

            _timeZoneOnMode = value
            _row.Item("TimeZoneOnMode") = value
            OnPropertyChanged(TimeZoneOnModeEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredPassageMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
       EnumDataType(GetType(Enums.PassageMode), ErrorMessageResourceName:="RequiredPassageMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property PassageMode As Enums.PassageMode
        Get
            Return _passageMode
        End Get
        Set(value As Enums.PassageMode)
            Validator.ValidateProperty(value, PassageModeValidationContext)
            ' Example: if TimeZone is TimeZone.Always, setting Auto or FirstAuthorizedPassage
            ' throws here. Other modes pass. The check runs before history is recorded.
            If Object.Equals(Me.TimeZone, TimeZone.Always) AndAlso
                    (value = Enums.PassageMode.Auto OrElse value = Enums.PassageMode.FirstAuthorizedPassage) Then
                Throw New ValidationException($"{value.ToString} {Utils.GetDataValidationResource("PassageModeNotAvailable")}")
            End If

            _propertyHistory.Add("PassageMode", DirectCast(_row.Item("PassageMode"), Enums.PassageMode).ToString)

            _passageMode = value
            _row.Item("PassageMode") = value
            OnPropertyChanged(PassageModeEventArgs)
        End Set
    End Property

    Friend ReadOnly Property TimeZoneID As Guid
        Get
            Return _timeZoneID
        End Get
    End Property

    Public Property TimeZone As TimeZone
        Get
            If _timeZone Is Nothing AndAlso Not IsDBNull(_row.Item("TimeZone_ID")) Then
                ' Matches the row's TimeZone_ID against the application's time zone list. If none
                ' matches, Nothing is returned and the lookup repeats on the next read.
                _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row.Item("TimeZone_ID")))
            End If

            Return _timeZone
        End Get
        Set(value As TimeZone)
            ' Reading Me.TimeZone here forces the lazy lookup, so the logged old value is the
            ' resolved object.
            _propertyHistory.Add("TimeZone", Me.TimeZone)

            _timeZone = value
            ' value must not be Nothing, because its ID is read directly.
            _timeZoneID = value.ID
            _row.Item("TimeZone_ID") = Me.TimeZone.ID
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Added, Modified, Deleted and Detached rows all count as modified.
            Return Not _row.RowState = DataRowState.Unchanged
        End Get
    End Property
#End Region

#Region " Constructors / Initializers "
    ''' <summary>
    ''' Loads an existing row and caches its values without going through the setters, so nothing is
    ''' logged or raised.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As DoorGroup)

        MyBase.New(row, parent)

        _timeZoneOnMode = CType(_row.Item("TimeZoneOnMode"), Enums.EPlexTimeZoneMode)
        _passageMode = CType(_row.Item("PassageMode"), Enums.PassageMode)

        _timeZoneID = _row.Item("TimeZone_ID")
    End Sub

    ''' <summary>
    ''' Creates a new row through the DAL for the given parent and time zone. The defaults are set
    ''' on the fields directly, so no history entry or event is produced.
    ''' </summary>
    Protected Friend Sub New(ByVal parentGroup As DoorGroup,
                             ByVal tz As TimeZone)
        MyBase.New(DAL.DoorGroupSchedule.Create(parentGroup.ID, tz.ID))

        Parent = parentGroup
        _timeZone = tz
        _timeZoneID = tz.ID
        _timeZoneOnMode = Enums.EPlexTimeZoneMode.CardOnly
        _passageMode = Enums.PassageMode.None
    End Sub
#End Region

#Region " Methods "
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        ' Forces an Unchanged row to Modified so the DAL save writes it. After this line, only the
        ' Detached, Deleted or other branches below can apply.
        If _row.RowState = DataRowState.Unchanged Then _row.SetModified()

        Dim SystemTransactionType As New Enums.SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            SystemTransactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            SystemTransactionType = Enums.SystemTransactionType.Deleted
        Else
            SystemTransactionType = Enums.SystemTransactionType.Updated
        End If

        ' Discards any audit record left from an earlier Save, so a repeated save does not leave
        ' two pending records.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' Deleted rows are already in the DAL table. Other rows go through PreSave and are added
        ' before saving.
        If _row.RowState <> DataRowState.Deleted Then
            MyBase.PreSave()
            DAL.[DoorGroupSchedule].Add(_row)
        End If

        DAL.[DoorGroupSchedule].Save(_row, transaction)

        ' An audit record is written only when at least one property change was logged.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType, New List(Of Object)({Me}), _propertyHistory)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Friend Sub AcceptChanges()
        ' A detached row is not held by the DAL, so there is nothing to accept there.
        If Me._row.RowState <> DataRowState.Detached Then
            DAL.[DoorGroupSchedule].AcceptChanges(_row)
        End If

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Marks the row through the DAL. A later Save then sees the Deleted state and logs a Deleted
    ''' transaction.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.[DoorGroupSchedule].Delete(_row)
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()

        ' The base call restores the row first. The history and pending audit are then dropped to
        ' match it.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        'if the row was rejected to the detached state we dont need to reset the properites'
        If Me._row.RowState <> DataRowState.Detached Then
            ' Re-reads the cache from the restored row. Clearing _timeZone makes the getter look
            ' the time zone up again by the restored ID.
            _timeZoneOnMode = CType(_row.Item("TimeZoneOnMode"), Enums.EPlexTimeZoneMode)
            _passageMode = CType(_row.Item("PassageMode"), Enums.PassageMode)

            _timeZoneID = _row.Item("TimeZone_ID")
            _timeZone = Nothing

            RaisePropertyChangedEvents()
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            ' When the stored row version is newer than maxRowVersion, every property is announced
            ' as changed.
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
                MyBase.RaisePropertyChangedEvents()
                OnPropertyChanged(TimeZoneOnModeEventArgs)
                OnPropertyChanged(PassageModeEventArgs)
                OnPropertyChanged(TimeZoneEventArgs)
            End If
            ' Only the two mode fields are compared and resynced here. TimeZone is not refreshed
            ' by this method.
            If _row.RowState <> DataRowState.Deleted AndAlso _row.HasVersion(DataRowVersion.Original) Then
                If _timeZoneOnMode <> _row.Item("TimeZoneOnMode") Then
                    _timeZoneOnMode = CType(_row.Item("TimeZoneOnMode"), Enums.EPlexTimeZoneMode)
                    OnPropertyChanged(TimeZoneOnModeEventArgs)
                End If

                If _passageMode <> _row.Item("PassageMode") Then
                    _passageMode = CType(_row.Item("PassageMode"), Enums.PassageMode)
                    OnPropertyChanged(PassageModeEventArgs)
                End If
            End If
        Catch ex As VersionNotFoundException
            'Dont worry about it we know the object is not unchanged or deleted which are the states in which this is thrown'
        End Try
    End Sub

    ''' <summary>
    ''' Returns False if the list already held errors before the call, not only when the base adds
    ''' new ones.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Same Created, Deleted or Updated choice as Save, but only the audit record is written, not
    ''' the row. A pending deletion record takes precedence over the property history.
    ''' </summary>
    Friend Sub SystemLogging(ByVal transaction As DbTransaction)
        Dim SystemTransactionType As New Enums.SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            SystemTransactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            SystemTransactionType = Enums.SystemTransactionType.Deleted
        Else
            SystemTransactionType = Enums.SystemTransactionType.Updated
        End If

        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType, New List(Of Object)({Me}), _propertyHistory)
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Commits whichever audit records were saved and clears the history so the next edit starts a
    ''' fresh log.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rolls back both pending audit records and drops the history, leaving nothing to resave.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' With keepChanges, the cached mode values are copied into the new row where they differ. For
    ''' example, cached PassageMode Auto with row None sets the row to Auto, while without
    ''' keepChanges the cache becomes None.
    ''' </summary>
    Friend Sub ReplaceRow(ByVal row As DataRow, keepChanges As Boolean)
        If keepChanges Then
            If _passageMode <> row.Item("PassageMode") Then row.Item("PassageMode") = _passageMode
            If _timeZoneOnMode <> row.Item("TimeZoneOnMode") Then row.Item("TimeZoneOnMode") = _timeZoneOnMode

        End If

        ' The cache is reloaded from the incoming row either way. The time zone fields are not
        ' carried over or refreshed.
        _passageMode = CType(row.Item("PassageMode"), Enums.PassageMode)
        _timeZoneOnMode = CType(row.Item("TimeZoneOnMode"), Enums.EPlexTimeZoneMode)

        _row = row
    End Sub

    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        ' Swaps in r only when its ID matches, after removing the current row from its table.
        If Object.Equals(r.Item("ID"), Me.ID) Then
            _row.Table.Rows.Remove(_row)
            _row = r
        End If
    End Sub

    ''' <summary>
    ''' Raises the base notifications plus all three of this class's properties, for use after bulk
    ''' reloads.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TimeZoneOnModeEventArgs)
        OnPropertyChanged(PassageModeEventArgs)
        OnPropertyChanged(TimeZoneEventArgs)
    End Sub
#End Region

#Region " Equals "
    Public Overloads Function Equals(ByVal other As DoorGroupSchedule) As Boolean
        If other Is Nothing Then
            Return False
        Else
            ' Both Parent and TimeZone must be set on each side, because their IDs are read
            ' directly.
            Return Object.Equals(Me.Parent.id, other.Parent.id) AndAlso
                Object.Equals(Me.TimeZone.ID, other.TimeZone.ID)
        End If
    End Function

    Public Overrides Function Equals(other As Base) As Boolean
        If Not TypeOf other Is DoorGroupSchedule Then Return False
        Dim sc As DoorGroupSchedule = DirectCast(other, DoorGroupSchedule)
        Return Object.Equals(Me.Parent.id, sc.Parent.id) AndAlso
                Object.Equals(Me.TimeZone.ID, sc.TimeZone.ID)
    End Function

    Public Overrides Function Equals(ByVal other As Object) As Boolean
        If Not TypeOf other Is DoorGroupSchedule Then
            Return False
        Else
            Dim sc As DoorGroupSchedule = DirectCast(other, DoorGroupSchedule)
            Return Object.Equals(Me.Parent.id, sc.Parent.id) AndAlso
                Object.Equals(Me.TimeZone.ID, sc.TimeZone.ID)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Built from the same two IDs that Equals compares, so equal schedules hash alike.
        Return Me.TimeZone.ID.GetHashCode Xor Me.Parent.ID.GetHashCode
    End Function

    Public Shared Operator =(ByVal base1 As DoorGroupSchedule, base2 As DoorGroupSchedule) As Boolean
        ' base1 must not be Nothing, because Equals is called on it.
        Return base1.Equals(base2)
    End Operator

    Public Shared Operator <>(ByVal base1 As DoorGroupSchedule, base2 As DoorGroupSchedule) As Boolean
        Return Not base1.Equals(base2)
    End Operator
#End Region

#Region " Event Handlers "
    Protected Overrides Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' Forwards unchanged to the base notification.
        MyBase.OnPropertyChanged(e)
    End Sub
#End Region

End Class
