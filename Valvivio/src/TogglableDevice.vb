' Defines a base for devices whose status row carries an armed state, a reason, an update time and
' a timed-unlock time. The status getters read those columns and cache the raw values in private
' fields. RefreshStatus compares the row against those caches and raises a change event only for
' columns that differ. AssignedTimeZone resolves lazily from the row's TimeZone_ID and is cleared
' again when a newer row version arrives. ToggleArmedStatus and RevertToTimeZoneAssignedStatus
' dispatch on the concrete runtime type to subclass commands that return a Guid.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Text
Imports Valvivio.Enums


<DataContract>
Public MustInherit Class TogglableDevice
    Inherits Device

#Region " Statics "

    ''' <summary>
    ''' Shared, so every notification for a property reuses one args instance.
    ''' </summary>
    Protected Shared ReadOnly AssignedTimeZoneEventArgs As New PropertyChangedEventArgs("AssignedTimeZone")
    Protected Shared ReadOnly ArmedStatusEventArgs As New PropertyChangedEventArgs("ArmedStatus")
    Protected Shared ReadOnly ArmedStatusLastUpdateEventArgs As New PropertyChangedEventArgs("ArmedStatusLastUpdate")
    Protected Shared ReadOnly ArmedStatusReasonEventArgs As New PropertyChangedEventArgs("ArmedStatusReason")
    Protected Shared ReadOnly TimedUnlockUntilEventArgs As New PropertyChangedEventArgs("TimedUnlockUntil")

#End Region

#Region " Property Interface "

    Private _assignedTimeZone As TimeZone
    Private _armedStatusLastUpdateBy As ValvivioPrincipal
    ''' <summary>
    ''' Raw values last seen by the getters below, which RefreshStatus compares against. Until a
    ''' getter has run, these hold 0 or Date.MinValue.
    ''' </summary>
    Private _armedStatus As Integer
    Private _armedStatusLastUpdate As Date
    Private _armedStatusReason As Integer
    Private _timedUnlock As Date


    ''' <summary>
    ''' Returns Object because the enum depends on the exact runtime type. A Gateway whose raw value
    ''' is 1 yields JoinMode 1, and an IntrusionZone yields IntrusionZoneStatus 1. Select Case on
    ''' GetType matches exact types only, so a subclass of these types falls to ArmedStatus. Callers
    ''' compare the result by its ToString name.
    ''' </summary>
    Public Overridable ReadOnly Property ArmedStatus As Object
        Get
            If StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                ' The raw integer is cached before conversion, so RefreshStatus compares like with
                ' like.
                _armedStatus = CInt(StatusRow("ArmedStatus"))
                Select Case Me.GetType()
                    Case GetType(IntrusionPartition)
                        Return CType(StatusRow("ArmedStatus"), IntrusionPartitionStatus)
                    Case GetType(IntrusionZone)
                        Return CType(StatusRow("ArmedStatus"), IntrusionZoneStatus)
                    Case GetType(Gateway)
                        Return CType(StatusRow("ArmedStatus"), JoinMode)
                    Case Else
                        Return CType(StatusRow("ArmedStatus"), Enums.ArmedStatus)
                End Select
            Else
                Return Enums.ArmedStatus.Unknown
            End If
        End Get
    End Property

    Private ArmedStatusValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ArmedStatus"}

    Public ReadOnly Property ArmedStatusReason As ArmedStatusReason
        Get
            If StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _armedStatusReason = CInt(StatusRow("ArmedStatusReason"))
                Return CType(StatusRow("ArmedStatusReason"), Enums.ArmedStatusReason)
            Else
                Return Enums.ArmedStatusReason.Unknown
            End If
        End Get
    End Property

    Private ArmedStatusReasonValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ArmedStatusReason"}

    Public ReadOnly Property ArmedStatusLastUpdate As Date
        Get
            ' The DBNull guard returns Nothing, which is Date.MinValue, when no update time is
            ' stored.
            If StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(StatusRow("ArmedStatusUpdateOn")) Then
                ' The cache keeps the raw UTC value, while the caller gets the converted local
                ' time.
                _armedStatusLastUpdate = CDate(StatusRow("ArmedStatusUpdateOn"))
                Return Utils.ConvertDateFromUTCDate(CDate(StatusRow("ArmedStatusUpdateOn")))
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Lazily resolves the zone by matching the row's TimeZone_ID against the application's time
    ''' zones. On a miss it refreshes that list once and retries. It falls back to
    ''' TimeZone.NotApplicable when still unmatched or when the column is DBNull.
    ''' </summary>
    Public Property AssignedTimeZone As TimeZone
        Get
            If _assignedTimeZone Is Nothing Then
                If Not IsDBNull(_row("TimeZone_ID")) Then
                    ' Object.Equals compares the boxed values, so the ID type must match the
                    ' column's type for a hit.
                    _assignedTimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
                    If _assignedTimeZone Is Nothing Then
                        ' This should never happen anymore with TimeZoneUsage.
                        ApplicationSettings.TimeZones.Refresh(True)
                        _assignedTimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
                        If _assignedTimeZone Is Nothing Then
                            _assignedTimeZone = TimeZone.NotApplicable
                        End If
                    End If
                Else
                    _assignedTimeZone = TimeZone.NotApplicable
                End If
            End If

            Return _assignedTimeZone
        End Get
        Set(ByVal value As TimeZone)
            ' Parent.Parent must be a Site. A value outside that site's collection throws before
            ' anything changes.
            If Not DirectCast(Parent.Parent, Site).TimeZones.Contains(value) Then
                Throw New ArgumentOutOfRangeException(Nothing, Utils.GetResource("NoTimeZonesInSite"))
            End If

            ' The getter is read before the field is replaced, so history records the previous
            ' zone, resolving it first if needed.
            _propertyHistory.Add(NameOf(AssignedTimeZone), AssignedTimeZone, Me, False, "", True, Nothing)
            _assignedTimeZone = value
            If _assignedTimeZone Is Nothing Then
                ' Nothing is stored as the not-applicable ID rather than DBNull.
                _row("TimeZone_ID") = Valvivio.DAL.TimeZone.NATimeZoneID
            Else
                _row("TimeZone_ID") = AssignedTimeZone.ID
            End If
            ' A Reader set to NotApplicable has both its on and off modes forced to CardOrKeypad.
            If Object.Equals(AssignedTimeZone, TimeZone.NotApplicable) AndAlso TypeOf Me Is Reader Then
                DirectCast(Me, Reader).TimeZoneOffMode = TimeZoneMode.CardOrKeypad
                DirectCast(Me, Reader).TimeZoneOnMode = TimeZoneMode.CardOrKeypad
            End If
            OnPropertyChanged(AssignedTimeZoneEventArgs)
        End Set
    End Property
    Public ReadOnly Property TimedUnlockUntil As Date
        Get
            ' The raw UTC value, or Nothing when DBNull, is cached for RefreshStatus. With no
            ' status row, or a deleted one, Nothing is returned and the cache is left unchanged.
            If StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _timedUnlock = CDate(If(IsDBNull(StatusRow("TimedUnlock")), Nothing, StatusRow("TimedUnlock")))
                If Not IsDBNull(StatusRow("TimedUnlock")) Then Return Utils.ConvertDateFromUTCDate(DirectCast(StatusRow("TimedUnlock"), Date))
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Validation indexer. For the five listed names, it validates the property's current value,
    ''' fetched through TypeDescriptor, against its data annotations. It joins the messages one per
    ''' line. An ArgumentException leaves the empty string. All other names go to the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName

                Case "ArmedStatusLastUpdateBy",
                     NameOf(ArmedStatusLastUpdate),
                     NameOf(AssignedTimeZone),
                     NameOf(ArmedStatusReason),
                     NameOf(ArmedStatus)
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim Context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(propertyName)
                        Validator.TryValidateProperty(If(prop IsNot Nothing, prop.GetValue(Me), Nothing), Context, results)
                        If results.Count > 0 Then
                            Dim Errors As New StringBuilder
                            For Each entry In results
                                Errors.AppendLine(entry.ErrorMessage)
                            Next
                            result = Errors.ToString
                        End If
                    Catch ex As ArgumentException
                    End Try
                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property


#End Region

#Region " Constructors "

    ''' <summary>
    ''' Wraps an existing row without touching TimeZone_ID.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' Used when creating a numbered device. It initialises TimeZone_ID to the not-applicable ID.
    ''' </summary>
    Protected Sub New(ByVal row As DataRow, ByVal parent As Object, ByVal number As Integer)

        MyBase.New(row, parent, number)

        ' TypeOf also matches subclasses. Intrusion partitions, zones and areas and gateways,
        ' including their subclasses, keep whatever TimeZone_ID the row already holds.
        If Not TypeOf Me Is IntrusionPartition AndAlso Not TypeOf Me Is IntrusionZone AndAlso Not TypeOf Me Is IntrusionArea AndAlso Not TypeOf Me Is Gateway Then

            _row("TimeZone_ID") = Valvivio.DAL.TimeZone.NATimeZoneID

        End If

    End Sub


#End Region

#Region " Methods "

    ''' <summary>
    ''' Raises events only when the loaded version is positive and newer than maxRowVersion. For
    ''' example, 120 against 100 raises, while 0 never does.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub


    ''' <summary>
    ''' Issues the command that flips the device's current state and returns that command's Guid.
    ''' Paths that reach no Return yield Guid.Empty.
    ''' </summary>
    Public Function ToggleArmedStatus() As Guid
        If Me.GetType() = GetType(IntrusionZone) Then
            ' Zones toggle bypass only on DSCMaxsys panels. Zones on other panel types fall
            ' through.
            If DirectCast(Me, IntrusionZone).Parent.PanelType = PanelType.DSCMaxsys Then
                If Status.ToString = IntrusionZoneStatus.ZoneBypass.ToString Then
                    Return DirectCast(Me, IntrusionZone).Unbypass
                Else
                    Return DirectCast(Me, IntrusionZone).Bypass
                End If
            End If
        Else
            ' Names are compared rather than values, because ArmedStatus may be any of several
            ' enums. An Input shunts in both the armed and the disarmed state.
            Select Case ArmedStatus.ToString
                Case Enums.ArmedStatus.Armed.ToString
                    Select Case Me.GetType()
                        Case GetType(Door), GetType(EPlexDoor)
                            Return DirectCast(Me, IDoor).Unlock
                        Case GetType(Input)
                            Return DirectCast(Me, Input).Shunt
                        Case GetType(AuxiliaryOutput)
                            Return DirectCast(Me, AuxiliaryOutput).FlipRelay
                        Case GetType(IOCB)
                            Return DirectCast(Me, IOCB).Toggle
                        Case GetType(Floor)
                            DirectCast(Me, Floor).Unsecure()
                        Case GetType(IntrusionArea)
                            Return DirectCast(Me, IntrusionArea).Disarm
                    End Select
                Case Enums.ArmedStatus.Disarmed.ToString
                    Select Case Me.GetType()
                        Case GetType(Door), GetType(EPlexDoor)
                            Return DirectCast(Me, IDoor).Lock
                        Case GetType(Input)
                            Return DirectCast(Me, Input).Shunt
                        Case GetType(AuxiliaryOutput)
                            Return DirectCast(Me, AuxiliaryOutput).FlipRelay
                        Case GetType(IOCB)
                            Return DirectCast(Me, IOCB).Toggle
                        Case GetType(Floor)
                            DirectCast(Me, Floor).Secure()
                        Case GetType(IntrusionPartition)
                            If DirectCast(Me, IntrusionPartition).Number <= 8 Then Return DirectCast(Me, IntrusionPartition).Arm(False) ' We can't arm FIRE partition.
                        Case GetType(IntrusionArea)
                            Return DirectCast(Me, IntrusionArea).Arm
                    End Select
                ' Partitions armed in the SystemArmed state are disarmed only when their Number is
                ' 8 or below.
                Case IntrusionPartitionStatus.SystemArmed.ToString
                    If Me.GetType() = GetType(IntrusionPartition) Then
                        If DirectCast(Me, IntrusionPartition).Number <= 8 Then
                            Return DirectCast(Me, IntrusionPartition).Disarm()
                        End If
                    End If

            End Select
        End If

    End Function

    ''' <summary>
    ''' Before delegating, this refreshes the time-zone status of the parent controller, so the
    ''' revert works from current data. A Floor uses the first ECU of its Bank and skips the refresh
    ''' when there is none. An EPlexDoor calls its revert without any refresh.
    ''' </summary>
    Public Function RevertToTimeZoneAssignedStatus() As Guid
        Select Case Me.GetType()
            Case GetType(Door)
                Parent.TimeZonesStatus.RefreshStatus()
                Return DirectCast(Me, Door).RevertToTimeZoneAssigned
            Case GetType(Input)
                Parent.TimeZonesStatus.RefreshStatus()
                Return DirectCast(Me, Input).RevertToTimeZoneAssigned
            Case GetType(AuxiliaryOutput)
                Parent.TimeZonesStatus.RefreshStatus()
                Return DirectCast(Me, AuxiliaryOutput).RevertToTimeZoneAssigned
            Case GetType(IOCB)
                Parent.TimeZonesStatus.RefreshStatus()
                Return DirectCast(Me, IOCB).RevertToTimeZoneAssigned
            Case GetType(Floor)
                If DirectCast(Parent, Bank).ECUs.Count > 0 Then
                    DirectCast(Parent, Bank).ECUs(0).TimeZonesStatus.RefreshStatus()
                End If
                DirectCast(Me, Floor).RevertToTimeZoneAssigned()
            Case GetType(Reader)
                Parent.TimeZonesStatus.RefreshStatus()
                Return DirectCast(Me, Reader).RevertToTimeZoneAssigned
            Case GetType(EPlexDoor)
                DirectCast(Me, EPlexDoor).RevertToTimeZoneAssigned()
        End Select
    End Function
    Protected Overridable Sub PreSave()
        MyBase.PreSave()
    End Sub
    ''' <summary>
    ''' The base refresh runs first and may replace StatusRow. Each column is then compared with the
    ''' value cached at the last getter read.
    ''' </summary>
    Public Overrides Sub RefreshStatus()

        MyBase.RefreshStatus()

        ' For example, if the cache is still 0 because ArmedStatus was never read and the row
        ' holds 2, the event is raised.
        If StatusRow IsNot Nothing AndAlso StatusRow("ArmedStatus") <> _armedStatus Then OnPropertyChanged(ArmedStatusEventArgs)
        If StatusRow IsNot Nothing AndAlso StatusRow("ArmedStatusReason") <> _armedStatusReason Then OnPropertyChanged(ArmedStatusReasonEventArgs)
        ' When the column is DBNull, an event fires only if a non-empty time was cached. Otherwise
        ' the raw UTC values are compared.
        If StatusRow IsNot Nothing AndAlso If(IsDBNull(StatusRow("ArmedStatusUpdateOn")), _armedStatusLastUpdate <> Nothing, StatusRow("ArmedStatusUpdateOn") <> _armedStatusLastUpdate) Then OnPropertyChanged(ArmedStatusLastUpdateEventArgs)
        If StatusRow IsNot Nothing AndAlso If(IsDBNull(StatusRow("TimedUnlock")), _timedUnlock <> Nothing, StatusRow("TimedUnlock") <> _timedUnlock) Then OnPropertyChanged(TimedUnlockUntilEventArgs)

    End Sub

    ''' <summary>
    ''' Clearing the cached zone makes the next AssignedTimeZone read resolve it again from the row
    ''' before listeners re-read it.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()

        MyBase.RaisePropertyChangedEvents()
        _assignedTimeZone = Nothing
        OnPropertyChanged(AssignedTimeZoneEventArgs)

    End Sub

#End Region

End Class
