Imports System.Data.Common

''' <summary>
''' This communication server's row of CommunicationServers.
''' </summary>
Friend Class CommsSettings

    ''' <summary>
    ''' The ID of the row named after this machine; a new row (listen port 3001) when there is none.
    ''' </summary>
    Friend Shared Function GetCommunicationServerID() As Guid
        Using conn As DbConnection = GetNewConnection()
            conn.Open()
            Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 ID FROM CommunicationServers WHERE Name = @Name", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, Environment.MachineName))
                Dim id = cmd.ExecuteScalar()
                If id IsNot Nothing AndAlso Not IsDBNull(id) Then Return CType(id, Guid)
            End Using
            Dim newID As Guid = Guid.NewGuid()
            Using cmd As DbCommand = GetNewCommand("INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (@ID, @Name, @Port)", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, newID))
                cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, Environment.MachineName))
                cmd.Parameters.Add(CreateParameterWithValue("@Port", DbDataType.Int, 4, 3001))
                cmd.ExecuteNonQuery()
            End Using
            Return newID
        End Using
    End Function

    ''' <summary>
    ''' KONEPrimaryHost/Port, or KONEBackupHost/Port when IsPrimary is False. Empty when not set.
    ''' </summary>
    Friend Shared Sub GetKONEConnectionSettings(ByVal ID As Guid, ByVal IsPrimary As Boolean, ByRef Host As String, ByRef Port As String)
        Dim prefix As String = If(IsPrimary, "KONEPrimary", "KONEBackup")
        Using conn As DbConnection = GetNewConnection(),
              cmd As DbCommand = GetNewCommand($"SELECT {prefix}Host AS Host, {prefix}Port AS Port FROM CommunicationServers WHERE ID = @ID", conn)
            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
            conn.Open()
            Using r As DbDataReader = cmd.ExecuteReader()
                If r.Read() Then
                    Host = If(IsDBNull(r("Host")), String.Empty, CStr(r("Host")))
                    Port = If(IsDBNull(r("Port")), String.Empty, CStr(r("Port")))
                End If
            End Using
        End Using
    End Sub

    Friend Shared Function GetTKEHost(ByVal ID As Guid) As String
        Using conn As DbConnection = GetNewConnection(),
              cmd As DbCommand = GetNewCommand("SELECT thyssenkruppHost FROM CommunicationServers WHERE ID = @ID", conn)
            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
            conn.Open()
            Dim host = cmd.ExecuteScalar()
            Return If(host Is Nothing OrElse IsDBNull(host), String.Empty, CStr(host))
        End Using
    End Function

End Class
