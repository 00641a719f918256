' Event data giving the database's availability and whether any connection ever succeeded.
Namespace DAL
Public Class DatabaseStateChangedEventArgs

    Inherits EventArgs

    Public Enum DatabaseState

        Available

        Unavailable

    End Enum

    Public Property HasEverConnected As Boolean

    Public Property CurrentState As DatabaseState

End Class
End Namespace
