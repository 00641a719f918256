' Holds server, login, timeout and lock settings as public, writable fields with default values;
' nothing in this class reads or checks them.
Namespace DAL
Public Class SQLServer

    Public ServerName As String = "localhost"
    Public ServerInstance As String = "AURORA" 'Null probably instance if not specified
    Public DatabaseUsername As String = "AppDbAdmin"
    Public DatabasePassword As String = "YOUR_DATABASE_PASSWORD"
    Public DatabaseConnectionTimeout As Integer = 60
    Public DatabaseCommandTimeout As Integer = 90

    'Eplex server
    Public EPlexServer As String = "127.0.0.1"

    'ScramLock Password
    Public BestPassword As String = "YOUR_LOCK_PASSWORD"
    Public MachineKey As String = String.Empty

End Class

End Namespace
