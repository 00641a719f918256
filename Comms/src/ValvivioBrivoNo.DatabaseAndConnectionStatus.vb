' Queries the SQL Server behind the service for its edition and for the size of the Aurora
' database. It also keeps a row in SoftwareConnections that records this machine and application
' as connected. UpdateConnectionStatus first checks whether that row exists, then runs one update,
' insert or delete over a second connection. UpdateLastSeen wraps it for repeated calls and pauses
' ConnectionStatusTimer while the write runs. The two shared functions turn every failure into a
' return value, but UpdateConnectionStatus lets database errors reach its caller.
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Security.Cryptography
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.Common


Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    Private WithEvents _connectionStatusTimer As System.Timers.Timer

    ''' <summary>
    ''' Returns True only when SERVERPROPERTY('EngineEdition') reads 4. If no row comes back the
    ''' variable stays 0, and any exception gives False, so a failed query looks the same as a
    ''' non-Express server.
    ''' </summary>
    Public Shared Function IsSQLServerExpress() As Boolean
        Try
            Dim EngineEdition As Integer
            Using conn As DbConnection = DAL.Common.GetNewConnection(True)

                Using cmd As DbCommand = DAL.Common.GetNewCommand("SELECT SERVERPROPERTY ('EngineEdition')", conn)
                    conn.Open()

                    Using r As DbDataReader = cmd.ExecuteReader
                        If r.HasRows AndAlso r.Read Then
                            EngineEdition = r.Item(0)
                        End If
                    End Using

                    conn.Close()
                End Using

            End Using

            If EngineEdition = 4 Then
                'Express Edition
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

            Return False
        End Try

    End Function

    Public Shared Function DatabaseSize() As Double
        Try
            Dim SizeInGB As Double = 0
            Dim strSql As String
            ' Size in sys.master_files counts 8 KB pages, so Size*8 is kilobytes and dividing by
            ' 1024.0*1024.0 gives gigabytes: 131072 pages become 1048576 KB, which is 1.00 GB.
            strSql = String.Format("SELECT DB_NAME(database_id) AS DatabaseName, Name, Physical_Name, " &
                                    "CAST(Size*8/(1024.0*1024.0) AS DECIMAL(10,2)) AS SizeInGB FROM sys.master_files " &
                                    "WHERE DB_NAME(database_id) = '{0}'", "Aurora")

            Using conn As DbConnection = DAL.Common.GetNewConnection(True)

                Using cmd As DbCommand = DAL.Common.GetNewCommand(strSql, conn)
                    conn.Open()

                    Using r As DbDataReader = cmd.ExecuteReader
                        If r.HasRows Then
                            While r.Read
                                ' Only the file whose logical name is AURORA, in any letter case,
                                ' is taken, and the first match ends the loop. Other files of the
                                ' database are ignored, and with no match the result stays 0.
                                If r.Item("Name").ToString.ToUpper = "AURORA" Then
                                    SizeInGB = r.Item("SizeInGB")
                                    Exit While
                                End If
                            End While

                        End If
                    End Using

                    conn.Close()
                End Using

            End Using

            Return SizeInGB

        Catch ex As Exception

            ' -1 marks a failure, which keeps it apart from 0 for no matching file.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Exceptions from either query are not caught here, so callers see connection and SQL
    ''' failures.
    ''' </summary>
    Public Sub UpdateConnectionStatus(loggingIn As Boolean, Optional OnStart As Boolean = False)

        Dim sSQL As String = Nothing

        If loggingIn Then
            Dim HasRecord As Boolean = False

            Using conn As DbConnection = DAL.Common.GetNewConnection
                ' Rows are matched on the fixed PrincipalID, the machine name and the application
                ' title together. HasRecord becomes True when the count for that triple is above
                ' zero.
                Using cmd As DbCommand = DAL.Common.GetNewCommand("SELECT Count(*) AS RCount FROM SoftwareConnections WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND MachineName = '" & Environment.MachineName & "' AND SoftwareName = '" & My.Application.Info.Title.ToString & "' ", conn)
                    conn.Open()

                    Using r As DbDataReader = cmd.ExecuteReader
                        If r.HasRows Then
                            While r.Read
                                If r.Item("RCount") > 0 Then
                                    HasRecord = True
                                End If
                            End While
                        End If
                    End Using

                    conn.Close()
                End Using

            End Using

            If HasRecord = True Then

                ' On start the row also gets LastLogIn and the running version; otherwise only
                ' LastSeen moves. All times are UTC, formatted as yyyy-MM-dd HH:mm:ss.
                If OnStart Then
                    sSQL = String.Format("UPDATE SoftwareConnections SET LastSeen = '{0}', LastLogIn = '{0}', SoftwareVersion = '{1}' " &
                                "WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND " & _
                                " MachineName = '{2}' AND " & _
                                "SoftwareName = '{3}' ", Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"), My.Application.Info.Version.ToString, Environment.MachineName, My.Application.Info.Title.ToString)
                Else
                    sSQL = String.Format("UPDATE SoftwareConnections SET LastSeen = '{0}' " &
                                 "WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND " & _
                                 " MachineName = '{1}' AND " & _
                                 "SoftwareName = '{2}' ", Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"), Environment.MachineName, My.Application.Info.Title.ToString)
                End If

            Else
                sSQL = String.Format("INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion) " &
                                "VALUES('{0}', '{1}', '{2}', 'Valvivio System', '{3}', '{3}', '{4}')", "afcba8ca-6327-4e6b-b7a5-dc04c7df884b", Environment.MachineName, My.Application.Info.Title.ToString, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"), My.Application.Info.Version.ToString)
            End If
        Else

            ' Logging out removes the row for this machine and title rather than marking it as
            ' gone.
            sSQL = String.Format("DELETE FROM SoftwareConnections " &
                            "WHERE PrincipalID = '{0}' AND " & _
                            "MachineName = '{1}' AND " & _
                            "SoftwareName = '{2}' ", "afcba8ca-6327-4e6b-b7a5-dc04c7df884b", Environment.MachineName, My.Application.Info.Title.ToString)

        End If

        If sSQL <> Nothing Then

            Using conn As DbConnection = DAL.Common.GetNewConnection

                Using cmd As DbCommand = DAL.Common.GetNewCommand(sSQL, conn)
                    conn.Open()
                    cmd.ExecuteNonQuery()
                    conn.Close()
                End Using

            End Using

        End If

    End Sub

    Public Sub UpdateLastSeen()
        Try
            ' The timer is stopped while the update runs so that another tick cannot start a
            ' second write. Finally restarts it even after a failure, and errors are dropped so a
            ' database outage does not stop later ticks.
            ConnectionStatusTimer.Enabled = False

            UpdateConnectionStatus(True, False)

        Catch ex As Exception

        Finally
            ConnectionStatusTimer.Enabled = True
        End Try
    End Sub

End Class
