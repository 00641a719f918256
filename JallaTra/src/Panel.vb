''' <summary>
''' A panel as the communication loop holds it: the row LoadACUList reads, the Comms object that
''' serves it, and the status flags of the last poll.
''' </summary>
Public Class Panel

    Public Sub New(parent As Comms)
        Me.Parent = parent
    End Sub

    Public ReadOnly Property Parent As Comms

    Public Property ID As Guid
    Public Property Name As String
    Public Property Number As Integer
    Public Property Type As Integer
    Public Property SubType As Integer
    Public Property Serial As String
    Public Property Password As String
    Public Property OldPass As String
    Public Property Status As Integer
    Public Property ErrorCount As Integer
    Public Property ExtendedMemory As Boolean
    Public Property FirmwareVersion As Decimal
    Public Property TimeZone As String
    Public Property TransactionLength As Integer

    Public Property Site_ID As Guid
    Public Property SiteName As String
    Public Property SiteCustomID As String

    Public Property ConnectionType As Integer
    Public Property IP As String
    Public Property Port As Integer
    Public Property PortSpeed As Integer

    ''' <summary>ECU.Floor_Number and ECU.Kiosk of a KONE or TKE panel.</summary>
    Public Property Floor_Number As Integer
    Public Property Kiosk As Integer

    Public Property GotStatusResponse As Boolean
    Public Property HasAlarms As Boolean
    Public Property HasTransactions As Boolean

    ''' <summary>
    ''' Brings the panel on line with its password (GO_ONLINE, or CYVORIA_GO_ONLINE for such a
    ''' system). True when the panel acknowledged.
    ''' </summary>
    Public Function Unlock() As Boolean
        Return Commands.Unlock(Serial, Password, Parent IsNot Nothing AndAlso Parent.IsCYVORIA)
    End Function

End Class
