''' <summary>
''' A site, panel, wireless door or schedule of a lockdown, and whether the lockdown switches it on
''' or off (table LockdownDevice).
''' </summary>
Public Class LockdownDevice
    Inherits UniqueBase

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Friend Sub New(ByVal parent As Lockdown, ByVal deviceID As Guid, ByVal siteID As Guid, ByVal type As Enums.LockdownDeviceType, ByVal name As String, ByVal toggleOn As Boolean)
        MyBase.New(DAL.LockdownDevice.Create, parent)
        _row("Lockdown_ID") = parent.ID
        _row("Device_ID") = deviceID
        _row("Site_ID") = siteID
        _row("DeviceType") = CInt(type)
        _row("Name") = name
        _row("ToggleOn") = toggleOn
    End Sub

    Private Function Value(column As String) As Object
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), Nothing, v)
    End Function

    Public ReadOnly Property Name As String
        Get
            Return CStr(If(Value("Name"), String.Empty))
        End Get
    End Property

    Public ReadOnly Property DeviceType As Enums.LockdownDeviceType
        Get
            Return CType(CInt(If(Value("DeviceType"), 0)), Enums.LockdownDeviceType)
        End Get
    End Property

    Public ReadOnly Property Device_ID As Guid
        Get
            Return CType(Value("Device_ID"), Guid)
        End Get
    End Property

    Public ReadOnly Property Site_ID As Guid
        Get
            Return CType(If(Value("Site_ID"), Guid.Empty), Guid)
        End Get
    End Property

    Public ReadOnly Property ToggleOn As Boolean
        Get
            Return CBool(If(Value("ToggleOn"), False))
        End Get
    End Property

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        If _row.RowState = DataRowState.Detached Then DAL.LockdownDevice.Add(_row)
        DAL.LockdownDevice.Save(_row, transaction)
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.LockdownDevice.AcceptChanges(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.LockdownDevice.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
