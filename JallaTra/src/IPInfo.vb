Imports System.Net.Sockets
''' <summary>
''' Per-connection record that ties a remote endpoint and its socket to its own encryption handle
''' and its encrypt and decrypt IV buffers.
''' </summary>
Public Class IPInfo

    Public Property IP As String
    Public Property Port As Integer

    Public Property IPencHandle As Integer

    Public Property DecryptVector As Byte()
    Public Property EncryptVector As Byte()

    Public Property Socket As Socket
    Public Property Site_ID As Guid
    Public Property MasterSerial As String
    Public Property Master_ID As Guid
End Class
