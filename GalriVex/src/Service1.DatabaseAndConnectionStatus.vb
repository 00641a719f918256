' Reports on the SQL Server behind the service and keeps this machine's row in the
' SoftwareConnections table current. Two shared helpers query the server: one reads the engine
' edition and one reads a data file's size, and both turn any failure into a fixed return value.
' UpdateConnectionStatus inserts, refreshes or deletes the row for this machine and application
' title. UpdateLastSeen wraps that refresh between disabling and re-enabling
' ConnectionStatusTimer.
Imports System.ServiceProcess
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Data.Common
Imports GalriVex.DAL
Imports GalriVex.SPA


Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns True only when SERVERPROPERTY('EngineEdition') reads back as 4. An empty result
    ''' leaves EngineEdition at 0, and any exception (connection, cast) yields False.
    ''' </summary>
    Public Shared Function IsSQLServerExpress() As Boolean
        Try
            Dim EngineEdition As Integer
            Using mainConnection As DbConnection = GetNewConnection(True)
                Using command As DbCommand = GetNewCommand("SELECT SERVERPROPERTY ('EngineEdition')", mainConnection)
                    mainConnection.Open()
                    Using reader As DbDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            If reader.Read() Then
                                EngineEdition = reader(0)
                            End If
                        End If
                    End Using
                    mainConnection.Close()
                End Using
            End Using
            ' If no row was read, EngineEdition is still 0 here, so the result is False.
            If EngineEdition = 4 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the size in GB of the first sys.master_files row whose logical Name matches the
    ''' database name case-insensitively. Returns 0 when there is no match and -1 on any exception,
    ''' so callers can tell a failure from an empty result.
    ''' </summary>
    Public Shared Function DatabaseSize() As Double
        Try
            Dim returnVal As Double = 0
            ' Size is counted in 8 KB pages. For example, 131072 pages × 8 = 1048576 KB, and
            ' 1048576 / (1024 × 1024) = 1.00 GB, rounded to two decimals.
            Dim Query As String = String.Format("SELECT DB_NAME(database_id) AS DatabaseName, Name, Physical_Name, CAST(Size*8/(1024.0*1024.0) AS DECIMAL(10,2)) AS SizeInGB FROM sys.master_files WHERE DB_NAME(database_id) = '{0}'", "Aurora")
            Using mainConnection As DbConnection = GetNewConnection(True)

                Using command As DbCommand = GetNewCommand(Query, mainConnection)
                    mainConnection.Open()

                    Using reader As DbDataReader = command.ExecuteReader()

                        If reader.HasRows Then

                            While reader.Read()

                                ' A database usually has several files, such as data and log. Only
                                ' the file whose logical name matches is taken, and the loop exits
                                ' at the first match.
                                If reader("Name").ToString().ToUpper() = "AURORA" Then
                                    returnVal = reader("SizeInGB")
                                    Exit While
                                End If

                            End While

                        End If

                    End Using

                    mainConnection.Close()

                End Using

            End Using

            Return returnVal
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Exceptions are not caught here, so callers must handle them. When logging in, the row keyed
    ''' by the fixed PrincipalID, the machine name and the title is updated if it exists, or
    ''' inserted otherwise. When logging out, it is deleted.
    ''' </summary>
    Public Sub UpdateConnectionStatus(ByVal loggingIn As Boolean, Optional ByVal OnStart As Boolean = False)
        Dim SQLNotEncrypted As String = Nothing
        ' Doubling single quotes lets these values sit inside SQL string literals. For example,
        ' O'Neil becomes O''Neil.
        Dim safeMachineName As String = System.Environment.MachineName.Replace("'", "''")
        Dim safeSoftwareTitle As String = My.Application.Info.Title.ToString.Replace("'", "''")
        If loggingIn Then
            Dim exists As Boolean = False
            Using mainConnection As DbConnection = GetNewConnection()
                Using mainCommand As DbCommand = GetNewCommand("SELECT Count(*) AS RCount FROM SoftwareConnections WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND MachineName = '" & safeMachineName & "' AND SoftwareName = '" & safeSoftwareTitle & "' ", mainConnection)
                    mainConnection.Open()
                    Using reader As DbDataReader = mainCommand.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                ' exists becomes True if the COUNT is at least 1, so duplicate
                                ' rows still lead to an UPDATE rather than another INSERT.
                                If reader("RCount") > 0 Then
                                    exists = True
                                End If
                            End While
                        End If
                    End Using
                    mainConnection.Close()
                End Using
            End Using

            If exists Then
                If OnStart Then
                    ' OnStart also refreshes LastLogIn and SoftwareVersion. Ordinary refreshes
                    ' touch only LastSeen. Times are written in UTC as yyyy-MM-dd HH:mm:ss.
                    SQLNotEncrypted = String.Format("UPDATE SoftwareConnections SET LastSeen = '{0}', LastLogIn = '{0}', SoftwareVersion = '{1}' WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND  MachineName = '{2}' AND SoftwareName = '{3}' ", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"), My.Application.Info.Version.ToString, safeMachineName, safeSoftwareTitle)
                Else
                    SQLNotEncrypted = String.Format("UPDATE SoftwareConnections SET LastSeen = '{0}' WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' AND  MachineName = '{1}' AND SoftwareName = '{2}' ", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"), safeMachineName, safeSoftwareTitle)
                End If
            Else
                SQLNotEncrypted = String.Format("INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion) VALUES('{0}', '{1}', '{2}', 'Valvivio System', '{3}', '{3}', '{4}')", "afcba8ca-6327-4e6b-b7a5-dc04c7df884b", safeMachineName, safeSoftwareTitle, Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"), My.Application.Info.Version.ToString)
            End If
        Else
            SQLNotEncrypted = String.Format("DELETE FROM SoftwareConnections WHERE PrincipalID = '{0}' AND MachineName = '{1}' AND SoftwareName = '{2}' ", "afcba8ca-6327-4e6b-b7a5-dc04c7df884b", safeMachineName, safeSoftwareTitle)
        End If

        If SQLNotEncrypted <> Nothing Then
            Using mainConnection As DbConnection = GetNewConnection()
                Using mainCommand As DbCommand = GetNewCommand(SQLNotEncrypted, mainConnection)
                    mainConnection.Open()
                    mainCommand.ExecuteNonQuery()
                    mainConnection.Close()
                End Using
            End Using
        End If

    End Sub


    Public Sub UpdateLastSeen()
        Try
            ' The timer is switched off while the update runs. Finally turns it back on even when
            ' the update throws, and the empty Catch discards the error.
            ConnectionStatusTimer.Enabled = False
            UpdateConnectionStatus(True)
        Catch ex As Exception
        Finally
            ConnectionStatusTimer.Enabled = True
        End Try

    End Sub

End Class
