' Holds one IPv4 TCP socket for a Comms parent, along with a host and port taken from connection
' settings using the parent's ID and a primary/secondary flag. Setting HasHeartBeat to True sends
' a fixed sequence of mask messages over that socket. First come global DOP and COP masks, each
' sent as Connected then Disconnected, then a Connected/Disconnected pair for every panel of the
' parent. The socket has to be connected before HasHeartBeat is set True, because the setter sends
' on it directly.
Imports System.Net.Sockets

Friend Class KONEConnection
    Private _parent As Comms
    Private _sock As Socket

#Region "Properties"
    Private _hasHeartBeat, _isReceiving As Boolean
    Private _host, _port As String
#End Region

#Region "Accessors"
    Public ReadOnly Property Parent() As Comms
        Get
            Return _parent
        End Get
    End Property
    Public Property Sock() As Socket
        Get
            Return _sock
        End Get
        Set(value As Socket)
            _sock = value
        End Set
    End Property
    Public Property HasHeartBeat() As Boolean
        Get
            Return _hasHeartBeat
        End Get
        Set(value As Boolean)
            ' Only a True assignment triggers the sends; False just stores the flag. The caller is
            ' blocked by a one-second pause between messages: 3 s for the global masks plus 2 s
            ' per panel, so 5 panels take 13 s before the flag is stored.
            If value Then
                ' Log On (Global Mask)
                Dim SiteID As Guid = KONE.GetSite_ID(Parent.ID)
                ' An empty site ID skips every send, but the flag is still stored below.
                If Not Object.Equals(SiteID, Guid.Empty) Then
                    Dim tmpALO As Byte() = KONE.Global_Mask(SiteID, Enums.MaskType.DOP, Enums.[State].Connected)
                    Sock.Send(tmpALO)
                    Threading.Thread.Sleep(1000)
                    tmpALO = KONE.Global_Mask(SiteID, Enums.MaskType.DOP, Enums.[State].Disconnected)
                    Sock.Send(tmpALO)
                    Threading.Thread.Sleep(1000)
                    tmpALO = KONE.Global_Mask(SiteID, Enums.MaskType.COP, Enums.[State].Connected)
                    Sock.Send(tmpALO)
                    Threading.Thread.Sleep(1000)
                    tmpALO = KONE.Global_Mask(SiteID, Enums.MaskType.COP, Enums.[State].Disconnected)
                    Sock.Send(tmpALO)

                    Dim panels As List(Of Panel) = KONE.GetAllKONEPanels(Parent)
                    For Each p In panels
                        Threading.Thread.Sleep(1000)
                        tmpALO = KONE.Specific_Mask(p, Enums.[State].Connected)
                        Sock.Send(tmpALO)
                        Threading.Thread.Sleep(1000)
                        tmpALO = KONE.Specific_Mask(p, Enums.[State].Disconnected)
                        Sock.Send(tmpALO)
                    Next
                End If
            End If
            ' Stored after the sends, so if any Send throws, the flag keeps its previous value.
            _hasHeartBeat = value
        End Set
    End Property
    Public Property IsReceiving() As Boolean
        Get
            Return _isReceiving
        End Get
        Set(value As Boolean)
            _isReceiving = value
        End Set
    End Property
    Public ReadOnly Property Host() As String
        Get
            Return _host
        End Get
    End Property
    Public ReadOnly Property Port As String
        Get
            Return _port
        End Get
    End Property
#End Region

    Public Sub New(ByRef parent As Comms, IsPrimary As Boolean)
        _parent = parent

        ' The socket is not connected here; receives give up after 1 s and sends after 5 s.
        _sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {
            .ReceiveTimeout = 1000,
            .SendTimeout = 5000
        }

        ' _host and _port are assigned nowhere else in this class, so whatever they hold comes
        ' from this call.
        CommsSettings.GetKONEConnectionSettings(parent.ID, IsPrimary, _host, _port)
    End Sub
End Class
