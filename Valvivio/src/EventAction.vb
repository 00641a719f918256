' Abstract base for event actions stored in a DataRow. It exposes a time zone and a "during time
' zone" flag with validation, change history and change notification. TimeZone is looked up lazily
' from the row's TimeZone_ID in ApplicationSettings.TimeZones and cached, and
' RaisePropertyChangedEvents clears that cache. Both setters check their input, pass the current
' value to _propertyHistory.Add, write the row and then queue PropertyChanged. The indexer adds
' cross-field rules on top of the base class's errors, and subclasses persist through Save.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

Public MustInherit Class EventAction
    Inherits Base
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Each concrete subclass implements this and receives the DbTransaction to work within.
    ''' </summary>
    Friend MustOverride Sub Save(ByVal transaction As DbTransaction)

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Private _timeZone As TimeZone

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Friend EventType As Enums.EventActionType

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Shared ReadOnly DuringTimeZoneEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("DuringTimeZone")

    Protected Shared ReadOnly TimeZoneEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TimeZone")

    ''' <summary>
    ''' Built once per instance with MemberName set, so Validator.ValidateProperty checks the
    ''' attributes of DuringTimeZone; it is held as Object and cast back at each use.
    ''' </summary>
    Private DuringTimeZoneValidationContext As Object = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "DuringTimeZone"}

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Private TimeZoneValidationContext As Object = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "TimeZone"}

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    <Required(ErrorMessageResourceName:="RequiredTimeZone", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TimeZone As TimeZone
        Get
            If _timeZone Is Nothing Then
                ' If no entry matches the row's ID, Nothing stays cached, so the lookup runs again
                ' on the next read.
                _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Equals(x.ID, _row("TimeZone_ID")))
            End If
            Return _timeZone
        End Get
        Set(value As TimeZone)
            ' Nothing is rejected here with a resource message before the Required attribute is
            ' checked.
            If value Is Nothing Then Throw New ArgumentException(Utils.GetResource("RequiredTimeZone"))
            Validator.ValidateProperty(value, CType(TimeZoneValidationContext, ValidationContext))
            ' AllDay requires DuringTimeZone to be True, so a null or False flag is forced to True
            ' in the row. That write bypasses the DuringTimeZone setter, so it adds no history
            ' entry and raises no event for that flag. The IsDBNull test comes first because
            ' OrElse stops before DuringTimeZone's CBool would read a null.
            If value = TimeZone.AllDay AndAlso (IsDBNull(_row("DuringTimeZone")) OrElse Not DuringTimeZone) Then _row("DuringTimeZone") = True
            ' Me.TimeZone is read before _timeZone is replaced, so the value passed is the old
            ' one.
            _propertyHistory.Add("TimeZone", Me.TimeZone, Me, False, "", True, Nothing)
            _timeZone = value
            _row("TimeZone_ID") = _timeZone.ID
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    <Required(ErrorMessageResourceName:="RequiredDuringTimeZone", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property DuringTimeZone As Boolean
        Get
            Return CBool(_row("DuringTimeZone"))
        End Get
        Set(value As Boolean)
            ' For example, when TimeZone is AllDay, setting False throws and setting True passes.
            ' Because And does not short-circuit, Me.TimeZone is evaluated even when value is
            ' True.
            If value = False And Me.TimeZone = TimeZone.AllDay Then Throw New ArgumentException(Utils.GetResource("DuringTimeZoneHasToBeChecked"))
            Validator.ValidateProperty(value, CType(DuringTimeZoneValidationContext, ValidationContext))
            _propertyHistory.Add("DuringTimeZone", DuringTimeZone, Me, False, "", True, Nothing)
            _row("DuringTimeZone") = value
            OnPropertyChanged(DuringTimeZoneEventArgs)
        End Set
    End Property

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim errorMessage As String = ""
            ' For a deleted row the indexer returns "" without reading any fields, because a
            ' deleted DataRow's values cannot be read.
            If _row.RowState <> DataRowState.Deleted Then
                errorMessage = MyBase.Item(propertyName)
                If String.IsNullOrEmpty(errorMessage) Then
                    Select Case propertyName
                        Case "TimeZone"
                            ' At most one of these two checks can match, since a zone cannot be
                            ' both NotApplicable and AllDay.
                            If Me.TimeZone = TimeZone.NotApplicable Then errorMessage = Utils.GetResource("SelectTimeZone")
                            If DuringTimeZone = False And Me.TimeZone = TimeZone.AllDay Then errorMessage = Utils.GetResource("DuringTimeZoneHasToBeChecked")
                        Case "DuringTimeZone"
                            If DuringTimeZone = False And Me.TimeZone = TimeZone.AllDay Then errorMessage = Utils.GetResource("DuringTimeZoneHasToBeChecked")
                    End Select
                End If
            End If
            Return errorMessage
        End Get
    End Property

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings, ByVal type As Enums.EventActionType)
        MyBase.New(row, parentTransactionSettings)
        Me.EventType = type
    End Sub

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Clearing the cache makes the next TimeZone read resolve again from the row's current
        ' TimeZone_ID.
        _timeZone = Nothing
        OnPropertyChanged(DuringTimeZoneEventArgs)
        OnPropertyChanged(TimeZoneEventArgs)
    End Sub

    ' //////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' The event is queued through BeginInvoke rather than raised inline, so handlers may run
        ' after this call returns. The shared Shared args instances are reused for every raise.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub


End Class
