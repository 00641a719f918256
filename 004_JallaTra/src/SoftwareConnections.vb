Imports System.Data.Common

''' <summary>
''' This service's row in SoftwareConnections (system principal, machine name, software name).
''' </summary>
Friend Class SoftwareConnections

    Private Const SystemPrincipal As String = "afcba8ca-6327-4e6b-b7a5-dc04c7df884b"

    ''' <summary>
    ''' Logging in refreshes LastSeen (and on start LastLogIn and the version); logging out removes
    ''' the row.
    ''' </summary>
    Friend Shared Sub UpdateConnectionStatus(ByVal loggingIn As Boolean, ByVal onStart As Boolean)
        Dim name = Reflection.Assembly.GetExecutingAssembly().GetName()
        Dim where As String = " WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"
        Dim sql As String
        If Not loggingIn Then
            sql = "DELETE FROM SoftwareConnections" & where
        Else
            sql = $"UPDATE SoftwareConnections SET LastSeen = @Now{If(onStart, ", LastLogIn = @Now, SoftwareVersion = @Version", "")}{where}"
        End If
        Using conn As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand(sql, conn)
            cmd.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid(SystemPrincipal)))
            cmd.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, Environment.MachineName))
            cmd.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, -1, name.Name))
            cmd.Parameters.Add(CreateParameterWithValue("@Now", DbDataType.DateTime, 8, Date.UtcNow))
            cmd.Parameters.Add(CreateParameterWithValue("@Version", DbDataType.NVarChar, -1, name.Version.ToString))
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
