Imports System.ComponentModel

''' <summary>
''' A wireless gateway: the network device that carries the routers and wireless locks. Its network
''' settings are sent to it when it is configured.
''' </summary>
Public Class Gateway
    Inherits TogglableDevice

    Private _routers As RouterList
    Private _savedSystemTransaction As SystemTransaction
    Private _deletedSystemTransaction As SystemTransaction

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row, Nothing)
    End Sub

    ''' <summary>
    ''' A new gateway, numbered after the highest gateway number in use.
    ''' </summary>
    Protected Friend Sub New(ByVal gatewayType As Enums.GatewayType)
        MyBase.New(DAL.Gateway.Create, Nothing, If(ApplicationSettings.Gateways.Count = 0, 1, ApplicationSettings.Gateways.Max(Function(g) g.Number) + 1))
        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("Gateway"), Number)
        _row("ConnectionType") = CInt(gatewayType)
        _row("DHCP") = True
        _row("IsGateway") = True
        _row("ServerListeningPort") = 0
        _row("Channels") = 0
    End Sub

    Private Function Text(column As String) As String
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), String.Empty, CStr(v))
    End Function

    Private Function IntValue(column As String) As Integer
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), 0, CInt(v))
    End Function

    Private Sub SetValue(column As String, propertyName As String, oldValue As Object, newValue As Object)
        _propertyHistory.Add(propertyName, oldValue, Me)
        _row(column) = newValue
        OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property MACAddress As String
        Get
            Return Text("MACAddress")
        End Get
        Set(value As String)
            SetValue("MACAddress", "MACAddress", MACAddress, value)
        End Set
    End Property

    Public Property IP As String
        Get
            Return Text("IPAddress")
        End Get
        Set(value As String)
            SetValue("IPAddress", "IP", IP, value)
        End Set
    End Property

    Public Property SubnetMask As String
        Get
            Return Text("SubnetMask")
        End Get
        Set(value As String)
            SetValue("SubnetMask", "SubnetMask", SubnetMask, value)
        End Set
    End Property

    Public Property DefaultGateway As String
        Get
            Return Text("DefaultGateway")
        End Get
        Set(value As String)
            SetValue("DefaultGateway", "DefaultGateway", DefaultGateway, value)
        End Set
    End Property

    Public Property DNSServer As String
        Get
            Return Text("DNSServer")
        End Get
        Set(value As String)
            SetValue("DNSServer", "DNSServer", DNSServer, value)
        End Set
    End Property

    Public Property DHCP As Boolean
        Get
            Return IntValue("DHCP") <> 0
        End Get
        Set(value As Boolean)
            SetValue("DHCP", "DHCP", DHCP, value)
        End Set
    End Property

    Public Property ServerIP As String
        Get
            Return Text("ServerIP")
        End Get
        Set(value As String)
            SetValue("ServerIP", "ServerIP", ServerIP, value)
        End Set
    End Property

    Public Property ServerName As String
        Get
            Return Text("ServerName")
        End Get
        Set(value As String)
            SetValue("ServerName", "ServerName", ServerName, value)
        End Set
    End Property

    Public Property ServerListeningPort As Integer
        Get
            Return IntValue("ServerListeningPort")
        End Get
        Set(value As Integer)
            SetValue("ServerListeningPort", "ServerListeningPort", ServerListeningPort, value)
        End Set
    End Property

    ''' <summary>The radio channel mask.</summary>
    Public Property Channels As Integer
        Get
            Return IntValue("Channels")
        End Get
        Set(value As Integer)
            SetValue("Channels", "Channels", Channels, value)
        End Set
    End Property

    Public Property ConnectionType As Integer
        Get
            Return IntValue("ConnectionType")
        End Get
        Set(value As Integer)
            SetValue("ConnectionType", "ConnectionType", ConnectionType, value)
        End Set
    End Property

    ''' <summary>True for a gateway of the older kind, which takes the legacy configuration.</summary>
    Public ReadOnly Property IsLegacy As Boolean
        Get
            Return _row.Table.Columns.Contains("IsLegacy") AndAlso IntValue("IsLegacy") <> 0
        End Get
    End Property

    Public ReadOnly Property IsGateway As Boolean
        Get
            Return IntValue("IsGateway") <> 0
        End Get
    End Property

    Public ReadOnly Property Routers As RouterList
        Get
            If _routers Is Nothing Then _routers = New RouterList(Me)
            Return _routers
        End Get
    End Property

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        PreSave()
        Dim type = If(_row.RowState = DataRowState.Detached, Enums.SystemTransactionType.Created, If(_row.RowState = DataRowState.Deleted, Enums.SystemTransactionType.Deleted, Enums.SystemTransactionType.Updated))
        If _row.RowState = DataRowState.Detached Then DAL.Gateway.Add(_row)
        DAL.Gateway.Save(_row, transaction)
        SaveStatusRow(transaction)
        If _routers IsNot Nothing AndAlso _row.RowState <> DataRowState.Deleted Then _routers.Save(transaction)
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        ElseIf _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), _propertyHistory)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing)
        MyBase.Delete()
        DAL.Gateway.Delete(_row)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.Gateway.AcceptChanges(_row)
        If _routers IsNot Nothing Then _routers.AcceptChanges()
        SystemLoggingAccept()
    End Sub

    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
    End Sub

    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
    End Sub

    ''' <summary>
    ''' The wireless doors that use this gateway: the unassigned ones and those of the door groups of
    ''' the operator's sites.
    ''' </summary>
    Public ReadOnly Property AssignedDoors As List(Of EPlexDoor)
        Get
            Dim doors As IEnumerable(Of EPlexDoor) = ApplicationSettings.UnassignedEPlexDoors
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If principal IsNot Nothing Then
                doors = doors.Concat(From s In principal.Sites From g In s.DoorGroups From d In g.AssignedDoors.OfType(Of EPlexDoor)() Select d)
            End If
            Return doors.Where(Function(d) d.Gateway IsNot Nothing AndAlso Object.Equals(d.Gateway.ID, ID)).Distinct().ToList()
        End Get
    End Property

    ''' <summary>True while a door or router still uses the gateway, so it may not be deleted.</summary>
    Public Function IsAssigned() As Boolean
        Return DAL.Gateway.IsAssigned(ID)
    End Function

    ''' <summary>Sends the gateway its settings (EPlexIntegration.ConfigureGateway); True on success.</summary>
    Public Function Configure() As Boolean
        Return EPlexIntegration.ConfigureGateway(Threading.Thread.CurrentPrincipal, Me)
    End Function

    ''' <summary>
    ''' The radio channels 11 to 25 the gateway may use, each a bit of Channels (bit N for channel N).
    ''' </summary>
    Private Function ChannelSelected(ByVal channel As Integer) As Boolean
        Return (Channels And (1 << channel)) <> 0
    End Function

    Private Sub SelectChannel(ByVal channel As Integer, ByVal selected As Boolean)
        Channels = If(selected, Channels Or (1 << channel), Channels And Not (1 << channel))
        OnPropertyChanged(New PropertyChangedEventArgs("Channel" & channel))
    End Sub

    Public Sub ChangeAllChannelSelection(ByVal selected As Boolean)
        For channel As Integer = 11 To 25
            SelectChannel(channel, selected)
        Next
    End Sub

    Public Property Channel11 As Boolean
        Get
            Return ChannelSelected(11)
        End Get
        Set(value As Boolean)
            SelectChannel(11, value)
        End Set
    End Property

    Public Property Channel12 As Boolean
        Get
            Return ChannelSelected(12)
        End Get
        Set(value As Boolean)
            SelectChannel(12, value)
        End Set
    End Property

    Public Property Channel13 As Boolean
        Get
            Return ChannelSelected(13)
        End Get
        Set(value As Boolean)
            SelectChannel(13, value)
        End Set
    End Property

    Public Property Channel14 As Boolean
        Get
            Return ChannelSelected(14)
        End Get
        Set(value As Boolean)
            SelectChannel(14, value)
        End Set
    End Property

    Public Property Channel15 As Boolean
        Get
            Return ChannelSelected(15)
        End Get
        Set(value As Boolean)
            SelectChannel(15, value)
        End Set
    End Property

    Public Property Channel16 As Boolean
        Get
            Return ChannelSelected(16)
        End Get
        Set(value As Boolean)
            SelectChannel(16, value)
        End Set
    End Property

    Public Property Channel17 As Boolean
        Get
            Return ChannelSelected(17)
        End Get
        Set(value As Boolean)
            SelectChannel(17, value)
        End Set
    End Property

    Public Property Channel18 As Boolean
        Get
            Return ChannelSelected(18)
        End Get
        Set(value As Boolean)
            SelectChannel(18, value)
        End Set
    End Property

    Public Property Channel19 As Boolean
        Get
            Return ChannelSelected(19)
        End Get
        Set(value As Boolean)
            SelectChannel(19, value)
        End Set
    End Property

    Public Property Channel20 As Boolean
        Get
            Return ChannelSelected(20)
        End Get
        Set(value As Boolean)
            SelectChannel(20, value)
        End Set
    End Property

    Public Property Channel21 As Boolean
        Get
            Return ChannelSelected(21)
        End Get
        Set(value As Boolean)
            SelectChannel(21, value)
        End Set
    End Property

    Public Property Channel22 As Boolean
        Get
            Return ChannelSelected(22)
        End Get
        Set(value As Boolean)
            SelectChannel(22, value)
        End Set
    End Property

    Public Property Channel23 As Boolean
        Get
            Return ChannelSelected(23)
        End Get
        Set(value As Boolean)
            SelectChannel(23, value)
        End Set
    End Property

    Public Property Channel24 As Boolean
        Get
            Return ChannelSelected(24)
        End Get
        Set(value As Boolean)
            SelectChannel(24, value)
        End Set
    End Property

    Public Property Channel25 As Boolean
        Get
            Return ChannelSelected(25)
        End Get
        Set(value As Boolean)
            SelectChannel(25, value)
        End Set
    End Property

End Class
