' One panel as LoadACUList reads it for a pass of the comms loop.
Friend Structure ACUListType
    Dim ID As Guid
    Dim Site_ID As Guid
    Dim Name As String
    Dim Number As Integer
    Dim SiteName As String
    Dim SiteCustomID As String
    Dim RegionalTimeZone As String
    Dim Serial As String
    Dim Password As String
    Dim OldPass As String
    Dim ACUType As Integer
    Dim ACUConnectionType As Integer
    Dim ACUPort As Integer
    Dim ACUIP As String
    Dim ACUPortSpeed As Integer
    Dim ACUStatus As Integer
    Dim CommsErrorCount As Integer
    Dim TransactionLength As Integer
    Dim HasAlarms As Boolean
    Dim HasTransactions As Boolean
    Dim GotStatusResponse As Boolean
End Structure

' One panel connection that came in to the reverse-networking listener, with the encryption state
' its Process thread carries from pass to pass.
Friend Class IPListType
    Public ACUIP As String
    Public ACUPort As Integer
    Public ACUSocket As Chilkat.Socket
    Public Site_ID As Guid
    Public Master_ID As Guid
    Public MasterSerial As String
    Public IPencHandle As Integer
    Public encryptVector() As Byte
    Public decryptVector() As Byte
End Class

' Panel types that GetReaderJumperSettings polls at 1522 instead of 962.
Friend Enum ACUType
    EP4502 = 4
    AURORA = 5
End Enum

' Send and receive results of the poll routines: FAIL until a send succeeds, COMERROR when the
' link reports an error.
Friend Enum E_SYSTEM
    FAIL = 0
    COMERROR = -3
End Enum
