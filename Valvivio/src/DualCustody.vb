Imports System.ComponentModel

''' <summary>
''' The dual custody settings of a door, kept in the door's own row (DualCustodyTimeZone_ID,
''' DualCustodyTimeOut, DualCustodyOnMode, DualCustodyOffMode), with the master, supervisor and
''' any-card group ranges.
''' </summary>
Public Class DualCustody
    Inherits UniqueBase

    Private Const MasterRangeType As Integer = 0
    Private Const SupervisorRangeType As Integer = 1
    Private Const AnyCardRangeType As Integer = 2

    Private _masterRange As GroupRange
    Private _supervisorRange As GroupRange
    Private _anyCardRange As GroupRange
    Private _wasModified As Boolean

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Door)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' The settings of a new door.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Door, ByVal timeout As Integer, ByVal timeZone As Base, ByVal onMode As Enums.DualCustodyMode, ByVal offMode As Enums.DualCustodyMode)
        MyBase.New(row, parent)
        _row("DualCustodyTimeOut") = timeout
        _row("DualCustodyTimeZone_ID") = TimeZoneID(timeZone)
        _row("DualCustodyOnMode") = CInt(onMode)
        _row("DualCustodyOffMode") = CInt(offMode)
    End Sub

    Public Shadows ReadOnly Property Parent As Door
        Get
            Return CType(MyBase.Parent, Door)
        End Get
    End Property

    Private Shared Function TimeZoneID(timeZone As Base) As Object
        If TypeOf timeZone Is TimeZoneSettingsBySite Then Return CType(timeZone, TimeZoneSettingsBySite).TimeZone.ID
        If timeZone Is Nothing Then Return DBNull.Value
        Return timeZone.ID
    End Function

    Private Function Value(column As String) As Object
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), Nothing, v)
    End Function

    Private Sub SetValue(column As String, propertyName As String, oldValue As Object, newValue As Object)
        _propertyHistory.Add(propertyName, oldValue, Me)
        _row(column) = newValue
        _wasModified = True
        OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>Seconds allowed between the two cards.</summary>
    Public Property Timeout As Integer
        Get
            Return If(Value("DualCustodyTimeOut"), 0)
        End Get
        Set(value As Integer)
            SetValue("DualCustodyTimeOut", "Timeout", Timeout, value)
        End Set
    End Property

    Public Property OnMode As Enums.DualCustodyMode
        Get
            Return CType(If(Value("DualCustodyOnMode"), 0), Enums.DualCustodyMode)
        End Get
        Set(value As Enums.DualCustodyMode)
            SetValue("DualCustodyOnMode", "OnMode", OnMode, CInt(value))
        End Set
    End Property

    Public Property OffMode As Enums.DualCustodyMode
        Get
            Return CType(If(Value("DualCustodyOffMode"), 0), Enums.DualCustodyMode)
        End Get
        Set(value As Enums.DualCustodyMode)
            SetValue("DualCustodyOffMode", "OffMode", OffMode, CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' When dual custody is on: TimeZone.NotApplicable (never), TimeZone.AllDay (always) or one of
    ''' the site's time zones (its TimeZoneSettingsBySite).
    ''' </summary>
    Public Property DualCustodyTimeZone As Base
        Get
            Dim id = Value("DualCustodyTimeZone_ID")
            If id Is Nothing OrElse Object.Equals(id, TimeZone.NotApplicable.ID) Then Return TimeZone.NotApplicable
            If Object.Equals(id, TimeZone.AllDay.ID) Then Return TimeZone.AllDay
            Dim site = TryCast(Parent.Parent.Parent, Site)
            If site Is Nothing Then Return Nothing
            Return site.TimeZones.FirstOrDefault(Function(t) t.TimeZone IsNot Nothing AndAlso Object.Equals(t.TimeZone.ID, id))
        End Get
        Set(value As Base)
            SetValue("DualCustodyTimeZone_ID", "DualCustodyTimeZone", DualCustodyTimeZone, TimeZoneID(value))
        End Set
    End Property

    Public ReadOnly Property MasterRange As GroupRange
        Get
            If _masterRange Is Nothing Then _masterRange = New GroupRange(Me, MasterRangeType)
            Return _masterRange
        End Get
    End Property

    Public ReadOnly Property SupervisorRange As GroupRange
        Get
            If _supervisorRange Is Nothing Then _supervisorRange = New GroupRange(Me, SupervisorRangeType)
            Return _supervisorRange
        End Get
    End Property

    Public ReadOnly Property AnyCardRange As GroupRange
        Get
            If _anyCardRange Is Nothing Then _anyCardRange = New GroupRange(Me, AnyCardRangeType)
            Return _anyCardRange
        End Get
    End Property

    Private Iterator Function LoadedRanges() As IEnumerable(Of GroupRange)
        If _masterRange IsNot Nothing Then Yield _masterRange
        If _supervisorRange IsNot Nothing Then Yield _supervisorRange
        If _anyCardRange IsNot Nothing Then Yield _anyCardRange
    End Function

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified OrElse LoadedRanges.Any(Function(r) CBool(r.WasModified))
        End Get
    End Property

    ''' <summary>
    ''' Saves the group ranges; the settings themselves are written with the door's row.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each range In LoadedRanges()
            range.Save(transaction)
        Next
    End Sub

    Protected Friend Overrides Sub Delete()
        For Each range In LoadedRanges()
            range.Delete()
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each range In LoadedRanges()
            range.AcceptChanges()
        Next
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        For Each range In LoadedRanges()
            range.RejectChanges()
        Next
        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

    Friend Sub Refresh(ByVal keepChanges As Boolean)
        For Each range In LoadedRanges()
            range.Refresh(keepChanges)
        Next
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        For Each propertyName In {"Timeout", "OnMode", "OffMode", "DualCustodyTimeZone"}
            OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
        Next
    End Sub

End Class
