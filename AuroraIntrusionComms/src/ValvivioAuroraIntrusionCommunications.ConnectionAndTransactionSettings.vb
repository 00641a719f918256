' Reads and writes the service's database state: the Aurora database file size, this machine's
' SoftwareConnections row, and the transaction settings and logging filter that apply to a device
' event. Each method opens its own connection from DAL.Common, builds its SQL as text, and
' disposes the connection before returning. updateLastSeen is the timer-driven path into
' UpdateConnectionStatus. GetTransactionSettings and GetTransSettingsLoggingFileter both work on
' TransactionSettings IDs. The logging-filter lookup hands the choice between "on" and "off"
' logging settings to ScheduleOn and GetLoggingSettings.
Imports System
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Timers
Imports System.ServiceProcess
Imports System.Data.Common
Imports Chilkat
Imports System.Math
Imports AuroraIntrusionComms.KeyConst

Partial Friend Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns the size in GB of the file whose logical name is Aurora, returning 0.0 if no such
    ''' file is listed and -1 on any exception. sys.master_files stores size as a count of 8 KB
    ''' pages, so Size*8 gives KB and dividing by 1024*1024 gives GB. For example, 131072 pages
    ''' gives 1048576 KB, which is 1.00 GB after the DECIMAL(10,2) cast.
    ''' </summary>
    Public Shared Function DatabaseSize() As Double

        Try

            Dim DBSize As Double = 0.0
            Dim strSql As String = String.Format("SELECT DB_NAME(database_id) AS DatabaseName, Name, Physical_Name, CAST(Size*8/(1024.0*1024.0) AS DECIMAL(10,2)) AS SizeInGB FROM sys.master_files WHERE DB_NAME(database_id) = '{0}'", "Aurora")

            Using con As DbConnection = DAL.Common.GetNewConnection(True)

                Using Cmd As DbCommand = DAL.Common.GetNewCommand(strSql, con)

                    con.Open()

                    Using dr As DbDataReader = Cmd.ExecuteReader()
                        If dr.HasRows Then
                            Do While dr.Read
                                ' The name comparison is case-insensitive. Other files of the same
                                ' database with a different logical name are skipped, so the
                                ' result is one file's size, not a total.
                                If dr.Item("Name").ToString.ToUpper = "AURORA" Then
                                    DBSize = CType(dr.Item("SizeInGB"), Double)
                                    Exit Do
                                End If
                            Loop
                        End If
                    End Using

                    con.Close()

                End Using

            End Using

            Return DBSize

        Catch ex As Exception

            ' -1D is a Decimal literal widened to the Double -1, which lets callers tell a failure
            ' apart from the 0.0 no-match result.
            Return -1D

        End Try

    End Function

    ''' <summary>
    ''' When logging in, counts rows for the fixed principal ID, this machine name and the
    ''' application title, then updates the row if one exists or inserts it otherwise. When logging
    ''' out, the row is deleted. Exceptions are not caught here and reach the caller.
    ''' </summary>
    Public Sub UpdateConnectionStatus(ByVal loggingIn As Boolean, Optional ByVal OnStart As Boolean = False)

        Dim sSql As String = Nothing

        If loggingIn Then

            Dim RecordExists As Boolean = False
            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                Using Cmd As DbCommand = DAL.Common.GetNewCommand("SELECT Count(*) AS RCount FROM SoftwareConnections" &
                                               " WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b'" &
                                               " AND MachineName = '" & Environment.MachineName & "'" &
                                               " AND SoftwareName = '" & My.Application.Info.Title.ToString & "' ", dbConn)
                    dbConn.Open()
                    Using dr As DbDataReader = Cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                ' COUNT(*) always yields one row, so this loop runs once. The
                                ' Object value from dr.Item is compared to 0 through late binding.
                                If dr.Item("RCount") > 0 Then
                                    RecordExists = True
                                End If
                            Loop
                        End If
                    End Using
                    dbConn.Close()
                End Using
            End Using
            ' The insert path writes PrincipalName 'Valvivio System' and sets LastSeen and
            ' LastLogIn to the same UTC time.
            If RecordExists Then
                'Update
                If OnStart Then
                    ' On start, LastLogIn and SoftwareVersion are refreshed along with LastSeen.
                    ' Times are UTC in 24-hour yyyy-MM-dd HH:mm:ss text.
                    sSql = String.Format("UPDATE SoftwareConnections SET LastSeen = '{0}', LastLogIn = '{0}', SoftwareVersion = '{1}'" &
                                         " WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b'" &
                                         " AND  MachineName = '{2}'" &
                                         " AND SoftwareName = '{3}' ",
                                         Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"),
                                         My.Application.Info.Version.ToString,
                                         Environment.MachineName,
                                         My.Application.Info.Title.ToString
                                        )
                Else
                    ' Periodic calls only move LastSeen forward, leaving LastLogIn at the last
                    ' start.
                    sSql = String.Format("UPDATE SoftwareConnections SET LastSeen = '{0}' " &
                                         "WHERE PrincipalID = 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b'" &
                                         " AND  MachineName = '{1}'" &
                                         " AND SoftwareName = '{2}' ",
                                         Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"),
                                         Environment.MachineName,
                                         My.Application.Info.Title.ToString
                                        )
                End If

            Else
                'Insert 
                sSql = String.Format("INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion)" &
                                     " VALUES('{0}', '{1}', '{2}', 'Valvivio System', '{3}', '{3}', '{4}')",
                                     "afcba8ca-6327-4e6b-b7a5-dc04c7df884b",
                                     Environment.MachineName,
                                     My.Application.Info.Title.ToString,
                                     Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"),
                                     My.Application.Info.Version.ToString
                                    )
            End If

        Else

            ' Removes this machine and application's row, so the service no longer appears
            ' connected.
            sSql = String.Format("DELETE FROM SoftwareConnections WHERE PrincipalID = '{0}'" &
                                 " AND MachineName = '{1}'" &
                                 " AND SoftwareName = '{2}' ",
                                 "afcba8ca-6327-4e6b-b7a5-dc04c7df884b",
                                 Environment.MachineName,
                                 My.Application.Info.Title.ToString
                                )

        End If

        'now Execute the Query
        If sSql <> Nothing Then

            Using dbConn As DbConnection = DAL.Common.GetNewConnection
                Using Cmd As DbCommand = DAL.Common.GetNewCommand(sSql, dbConn)
                    dbConn.Open()

                    Cmd.ExecuteNonQuery()

                    dbConn.Close()
                    ' Leaving the Sub from inside both Using blocks still disposes the command and
                    ' connection.
                    Exit Sub
                End Using
            End Using

        End If

    End Sub

    ''' <summary>
    ''' Disables ConnectionStatusTimer while the update runs so the next tick cannot start another
    ''' one. Finally re-enables it whether or not the database was reachable. Errors are swallowed,
    ''' so a failed update is simply retried on the next tick.
    ''' </summary>
    Public Sub updateLastSeen()
        Try
            ConnectionStatusTimer.Enabled = False

            UpdateConnectionStatus(True)

        Catch ex As Exception
            'we probably cant update database right now.
        Finally
            ConnectionStatusTimer.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first active TransactionSettings_ID linked to the device for this transaction
    ''' type, or Guid.Empty when none match.
    ''' </summary>
    Public Shared Function GetTransactionSettings(ByVal Device_ID As Guid, ByVal TransType As Integer) As Guid

        Dim TransSettingsGUID As Guid = Nothing
        Using dbConn As DbConnection = DAL.Common.GetNewConnection
            Dim sSql As String = Nothing
            Select Case TransType
                ' For these types, Device_ID is treated as a reader ID and mapped to its door
                ' through DoorReaders; settings are then looked up against the door. For example,
                ' TransType 26 falls in 24 To 30, so the door's settings are used, while TransType
                ' 31 uses Device_ID directly. The = subquery expects a reader to map to at most
                ' one door.
                Case 1, 2, 24 To 30, 39, 61, 79, 80 To 83, 158
                    sSql = "SELECT DeviceTransaction.TransactionSettings_ID" &
                                                                  " FROM DeviceTransaction" &
                                                                  " INNER JOIN TransactionSettings ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID" &
                                                                  " WHERE DeviceTransaction.Device_ID = (SELECT Door.ID FROM Door" &
                                                                  " INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID" &
                                                                  " INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID" &
                                                                  " WHERE Reader.ID = '" & Device_ID.ToString & "' )" &
                                                                  " AND DeviceTransaction.TransactionType = '" & TransType & "'" &
                                                                  " AND TransactionSettings.Active = 1 "
                Case Else
                    sSql = "SELECT DeviceTransaction.TransactionSettings_ID" &
                                                                  " FROM DeviceTransaction" &
                                                                  " INNER JOIN TransactionSettings ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID" &
                                                                  " WHERE DeviceTransaction.Device_ID = '" & Device_ID.ToString & "'" &
                                                                  " AND DeviceTransaction.TransactionType = '" & TransType & "'" &
                                                                  " AND TransactionSettings.Active = 1 "
            End Select

            Using Cmd As DbCommand = DAL.Common.GetNewCommand(sSql, dbConn)
                dbConn.Open()
                Using dr As DbDataReader = Cmd.ExecuteReader
                    If dr.HasRows Then
                        Do While dr.Read
                            Dim temp = dr.Item("TransactionSettings_ID")
                            TransSettingsGUID = CType(temp, Guid)
                            ' The method returns on the first row read. With several active
                            ' settings there is no ORDER BY, so the database's row order decides
                            ' which one wins.
                            Return TransSettingsGUID
                        Loop
                    End If
                End Using
                dbConn.Close()
            End Using
        End Using

        ' Nothing in a Guid function yields Guid.Empty, the same value callers get when no row
        ' matched.
        Return Nothing

    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object: either whatever GetLoggingSettings
    ''' returns or the string "N" when no usable filter exists. If several LoggingFilter rows match,
    ''' each pass overwrites the three IDs, so the last row read is used.
    ''' </summary>
    Public Shared Function GetTransSettingsLoggingFileter(ByVal TransSetting_ID As Guid, ByVal TransDate As DateTime, ByVal Site_ID As Guid)

        Dim FilterTimeZone_ID As Guid = Nothing
        Dim FilterLoggingSettingsOn_ID As Guid = Nothing
        Dim FilterLoggingSettingsOff_ID As Guid = Nothing

        Using dbConn As DbConnection = DAL.Common.GetNewConnection
            Using Cmd As DbCommand = DAL.Common.GetNewCommand("SELECT LoggingFilter.TimeZone_ID, LoggingFilter.LoggingSettingsOn_ID, LoggingFilter.LoggingSettingsOff_ID" &
                                                                  " FROM LoggingFilter" &
                                                                  " WHERE LoggingFilter.TransactionSettings_ID = '" & TransSetting_ID.ToString & "' ", dbConn)
                dbConn.Open()
                Using dr As DbDataReader = Cmd.ExecuteReader
                    If dr.HasRows Then
                        Do While dr.Read
                            ' Each column comes back as Object and is cast to Guid.
                            Dim temp1 = dr.Item("TimeZone_ID")
                            FilterTimeZone_ID = CType(temp1, Guid)

                            Dim temp2 = dr.Item("LoggingSettingsOn_ID")
                            FilterLoggingSettingsOn_ID = CType(temp2, Guid)

                            Dim temp3 = dr.Item("LoggingSettingsOff_ID")
                            FilterLoggingSettingsOff_ID = CType(temp3, Guid)
                        Loop
                    End If
                End Using
                dbConn.Close()
            End Using
        End Using
        ' Comparing with Nothing tests against Guid.Empty, so a missing filter row skips straight
        ' to returning "N".
        If FilterTimeZone_ID <> Nothing Then

            ' This specific time zone ID selects the "on" logging settings directly, without
            ' consulting ScheduleOn.
            If FilterTimeZone_ID = New Guid("846E966E-2400-2400-2400-2400846E966E") Then
                Return GetLoggingSettings(FilterLoggingSettingsOn_ID)
            Else

                ' ScheduleOn is given the transaction time and site. True picks the "on" settings,
                ' and False picks the "off" settings.
                If ScheduleOn(FilterTimeZone_ID, TransDate, Site_ID) Then
                    Return GetLoggingSettings(FilterLoggingSettingsOn_ID)
                Else
                    Return GetLoggingSettings(FilterLoggingSettingsOff_ID)
                End If

            End If
        End If

        ' "N" is returned when no filter row was found or its time zone ID was empty.
        Return "N"

    End Function

End Class
