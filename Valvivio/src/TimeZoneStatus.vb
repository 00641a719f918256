Imports System.ComponentModel

''' <summary>
''' Whether one of the site's time zones is currently active on a panel (table TimeZoneStatus,
''' keyed by Panel_ID and TimeZone_ID).
''' </summary>
Public Class TimeZoneStatus
    Inherits UniqueBase

    Private _timeZoneSetting As TimeZoneSettingsBySite

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Panel)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>A new status row for a time zone of the panel's site; it starts inactive.</summary>
    Protected Friend Sub New(ByVal parent As Panel, ByVal timeZoneID As Guid)
        MyBase.New(If(DAL.TimeZoneStatus.Create(timeZoneID, parent.ID), DAL.TimeZoneStatus.Find(parent.ID, timeZoneID)), parent)
    End Sub

    Public ReadOnly Property TimeZone_ID As Guid
        Get
            Return CType(_row("TimeZone_ID", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), Guid)
        End Get
    End Property

    Public ReadOnly Property Panel_ID As Guid
        Get
            Return CType(_row("Panel_ID", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), Guid)
        End Get
    End Property

    ''' <summary>True while the time zone is active on the panel.</summary>
    Public ReadOnly Property Status As Boolean
        Get
            Dim v = _row("Status", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
            Return Not IsDBNull(v) AndAlso CBool(v)
        End Get
    End Property

    ''' <summary>The site's setting of this time zone.</summary>
    Public ReadOnly Property TimeZoneSetting As TimeZoneSettingsBySite
        Get
            If _timeZoneSetting Is Nothing Then
                Dim site = TryCast(CType(Parent, Panel).Parent, Site)
                If site IsNot Nothing Then _timeZoneSetting = site.TimeZones.FirstOrDefault(Function(t) t.TimeZone IsNot Nothing AndAlso t.TimeZone.ID = TimeZone_ID)
            End If
            Return _timeZoneSetting
        End Get
    End Property

    ''' <summary>The number of the time zone on the panel.</summary>
    Public ReadOnly Property Number As Integer
        Get
            Return If(TimeZoneSetting Is Nothing, 0, TimeZoneSetting.Number)
        End Get
    End Property

    Public ReadOnly Property TimeZoneNumber As Integer
        Get
            Return Number
        End Get
    End Property

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        If _row.RowState = DataRowState.Detached Then DAL.TimeZoneStatus.Add(_row)
        DAL.TimeZoneStatus.Save(_row, transaction)
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.TimeZoneStatus.AcceptChanges(_row)
    End Sub

    ''' <summary>Tells the views that the status may have changed.</summary>
    Friend Sub RaiseStatusChangedEvents()
        _timeZoneSetting = Nothing
        OnPropertyChanged(New PropertyChangedEventArgs("Status"))
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.TimeZoneStatus.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        RaiseStatusChangedEvents()
    End Sub

End Class
