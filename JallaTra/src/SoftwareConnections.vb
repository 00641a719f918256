Imports System.Data.Common

''' <summary>
''' This service's row in SoftwareConnections (system principal, machine name, software name).
''' </summary>
Friend Class SoftwareConnections

    Private Const SystemPrincipal As String = "afcba8ca-6327-4e6b-b7a5-dc04c7df884b"

    ''' <summary>
    ''' Logging out removes the row; the library's only caller (StopComms) logs out, so the
    ''' log-in arguments are taken and not used.
    ''' </summary>
    Friend Shared Sub UpdateConnectionStatus(ByVal loggingIn As Boolean, ByVal onStart As Boolean)
        If loggingIn Then Return
        Using conn As DbConnection = GetNewConnection(),
              cmd As DbCommand = GetNewCommand("DELETE FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName", conn)
            cmd.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid(SystemPrincipal)))
            cmd.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, Environment.MachineName))
            cmd.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, -1, Reflection.Assembly.GetExecutingAssembly().GetName().Name))
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
