Imports System.Data.Common
Imports System.Threading
Imports Valvivio.Enums

''' <summary>
''' The scheduled work of the agent service, run from its timers, and the calls the clients
''' make to it (IsAgentRunning, SetManualBackupToRun, ManualBackupStatus). The agent registers
''' itself in SoftwareConnections under AgentSoftwareName; only one agent may run at a time.
''' </summary>
Public NotInheritable Class Agent

    Public Const AgentSoftwareName As String = "Valvivio Aurora Agent"
    ''' <summary>An agent whose LastSeen is older than this many seconds counts as stopped.</summary>
    Public Const AgentTimeoutSeconds As Integer = 120
    ''' <summary>ScheduledTaskLastRun.RunStatus of the manual backup: 1 asked for, 2 done, 3 failed.</summary>
    Public Const BackupRequested As Integer = 1
    Public Const BackupFailed As Integer = 3

    Private Shared ReadOnly _escalated As New HashSet(Of String)
    Private Shared ReadOnly _alarmWatchRun As New Dictionary(Of Guid, Date)
    Private Shared _alarmWatchSeeding As Boolean

    Private Sub New()
    End Sub

#Region "Connection status"

    ''' <summary>
    ''' Registers (loggingIn) or removes this machine's agent in SoftwareConnections. On start, an
    ''' agent seen on another machine within AgentTimeoutSeconds gives Disallowed.
    ''' </summary>
    Public Shared Function UpdateConnectionStatus(loggingIn As Boolean, onStart As Boolean) As ReturnStatus
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return ReturnStatus.NoDatabaseConnection
            If Not loggingIn Then
                Execute(conn, "DELETE FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName")
                Return ReturnStatus.Success
            End If
            If onStart AndAlso CInt(Scalar(conn, "SELECT COUNT(*) FROM SoftwareConnections WHERE SoftwareName = @SoftwareName AND MachineName <> @MachineName AND LastSeen > @Since")) > 0 Then
                Return ReturnStatus.Disallowed
            End If
            Dim sql As String = If(onStart, "UPDATE SoftwareConnections SET LastSeen = @Now, LastLogIn = @Now, SoftwareVersion = @Version",
                                            "UPDATE SoftwareConnections SET LastSeen = @Now") &
                                " WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"
            If Execute(conn, sql) = 0 Then
                Execute(conn, "INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion) VALUES (@PrincipalID, @MachineName, @SoftwareName, 'Valvivio System', @Now, @Now, @Version)")
            End If
        End Using
        Return ReturnStatus.Success
    End Function

    ''' <summary>Moves the agent's LastSeen forward; IsAgentRunning reads it.</summary>
    Public Shared Sub Heartbeat()
        Using conn As DbConnection = GetNewConnection()
            If OpenConnection(conn) Then
                Execute(conn, "UPDATE SoftwareConnections SET LastSeen = @Now WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName")
            End If
        End Using
    End Sub

    ''' <summary>Yes when an agent was seen within AgentTimeoutSeconds.</summary>
    Public Shared Function IsAgentRunning() As ReturnStatus
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return ReturnStatus.NoDatabaseConnection
            Return If(CInt(Scalar(conn, "SELECT COUNT(*) FROM SoftwareConnections WHERE SoftwareName = @SoftwareName AND LastSeen > @Since")) > 0,
                      ReturnStatus.Yes, ReturnStatus.AgentNotRunning)
        End Using
    End Function

#End Region

#Region "Transactions and alarms"

    ''' <summary>The highest transaction number; actions run only for transactions above it.</summary>
    Public Shared Function MaxTransactionNumber() As Long
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return 0
            Return CLng(Scalar(conn, "SELECT ISNULL(MAX(TransNumber), 0) FROM Alarm"))
        End Using
    End Function

    ''' <summary>
    ''' The commands of the active transaction settings' command actions that the transactions
    ''' numbered above maxTransactionNumber set off, in transaction order. maxTransactionNumber
    ''' moves on to the highest number read.
    ''' </summary>
    Public Shared Function HasNewTransactions(ByRef maxTransactionNumber As Long) As List(Of String)
        Dim commands As New List(Of String)
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return commands
            Dim newMax As Long = CLng(Scalar(conn, "SELECT ISNULL(MAX(TransNumber), 0) FROM Alarm"))
            If newMax <= maxTransactionNumber Then Return commands
            Using cmd As DbCommand = GetNewCommand("SELECT CommandAction.Command FROM Alarm WITH (NOLOCK) " &
                                                   "INNER JOIN TransactionSettings ON TransactionSettings.Site_ID = Alarm.Site_ID AND TransactionSettings.Active = 1 " &
                                                   "INNER JOIN DeviceTransaction ON DeviceTransaction.TransactionSettings_ID = TransactionSettings.ID AND DeviceTransaction.TransactionType = Alarm.TransType " &
                                                   "AND DeviceTransaction.DeviceType = Alarm.DeviceType AND (DeviceTransaction.Parent_ID = Alarm.Panel_ID OR DeviceTransaction.Device_ID = Alarm.Panel_ID) " &
                                                   "INNER JOIN TransactionSettingsCommandActions ON TransactionSettingsCommandActions.TransactionSettings_ID = TransactionSettings.ID " &
                                                   "INNER JOIN CommandAction ON CommandAction.ID = TransactionSettingsCommandActions.CommandAction_ID " &
                                                   "WHERE Alarm.TransNumber > @From AND Alarm.TransNumber <= @To ORDER BY Alarm.TransNumber", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@From", DbDataType.Long, 8, maxTransactionNumber))
                cmd.Parameters.Add(CreateParameterWithValue("@To", DbDataType.Long, 8, newMax))
                Using reader As DbDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        If Not IsDBNull(reader("Command")) Then commands.Add(CStr(reader("Command")))
                    End While
                End Using
            End Using
            maxTransactionNumber = newMax
        End Using
        Return commands
    End Function

    ''' <summary>
    ''' Completes open alarms as AppSettings say: all of them (AutoClearAll), or those older than
    ''' AutoClearDays days; nothing when neither is set.
    ''' </summary>
    Public Shared Sub ClearAlarms()
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return
            Dim clearAll As Boolean, clearDays As Integer
            Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 AutoClearDays, AutoClearAll FROM ApplicationSettings", conn)
                Using reader As DbDataReader = cmd.ExecuteReader()
                    If Not reader.Read() Then Return
                    clearDays = If(IsDBNull(reader("AutoClearDays")), 0, CInt(reader("AutoClearDays")))
                    clearAll = Not IsDBNull(reader("AutoClearAll")) AndAlso CBool(reader("AutoClearAll"))
                End Using
            End Using
            If Not clearAll AndAlso clearDays <= 0 Then Return
            Using cmd As DbCommand = GetNewCommand("UPDATE Alarm SET Status = 'C', OperatorDone = @Operator, DateTimeDone = @Now WHERE Status IN ('N', 'H') AND [DateTime] < @Before", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@Operator", DbDataType.NVarChar, 50, AgentSoftwareName))
                cmd.Parameters.Add(CreateParameterWithValue("@Now", DbDataType.DateTime, 8, Date.UtcNow))
                cmd.Parameters.Add(CreateParameterWithValue("@Before", DbDataType.DateTime, 8, If(clearAll, Date.UtcNow, Date.UtcNow.AddDays(-clearDays))))
                Dim n As Integer = cmd.ExecuteNonQuery()
                If n > 0 Then SystemTransaction.InsertNew(SystemTransactionType.Updated, ObjectType.AgentAction, Nothing, Nothing, Nothing, DAL.ValvivioPrincipal.DefaultPrincipalID, Nothing, String.Format("Auto cleared {0} alarms", n))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Carries out the escalations of transactions that have stayed New: once EmailTime minutes
    ''' have passed its e-mail is sent, once AuxiliaryOutputTime minutes have passed its outputs
    ''' are switched on; each once, and only while its time zone is (or, without DuringTimeZone,
    ''' is not) on.
    ''' </summary>
    Public Shared Sub HasNewEscalations()
        Dim due As New List(Of Object())
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return
            Using cmd As DbCommand = GetNewCommand("SELECT DISTINCT Alarm.ID, Alarm.Site_ID, Alarm.TransNumber, Alarm.[DateTime], Alarm.Location, Escalation.ID AS Escalation_ID, TransactionSettings.Name " &
                                                   "FROM Alarm WITH (NOLOCK) " &
                                                   "INNER JOIN TransactionSettings ON TransactionSettings.Site_ID = Alarm.Site_ID AND TransactionSettings.Active = 1 " &
                                                   "INNER JOIN DeviceTransaction ON DeviceTransaction.TransactionSettings_ID = TransactionSettings.ID AND DeviceTransaction.TransactionType = Alarm.TransType " &
                                                   "AND DeviceTransaction.DeviceType = Alarm.DeviceType AND (DeviceTransaction.Parent_ID = Alarm.Panel_ID OR DeviceTransaction.Device_ID = Alarm.Panel_ID) " &
                                                   "INNER JOIN TransactionSettingsEscalations ON TransactionSettingsEscalations.TransactionSettings_ID = TransactionSettings.ID " &
                                                   "INNER JOIN Escalation ON Escalation.ID = TransactionSettingsEscalations.Escalation_ID " &
                                                   "WHERE Alarm.Status = 'N' AND Alarm.[DateTime] > @Since " &
                                                   "AND (DATEADD(minute, Escalation.EmailTime, Alarm.[DateTime]) <= @Now OR DATEADD(minute, Escalation.AuxiliaryOutputTime, Alarm.[DateTime]) <= @Now)", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@Since", DbDataType.DateTime, 8, Date.UtcNow.AddDays(-1)))
                cmd.Parameters.Add(CreateParameterWithValue("@Now", DbDataType.DateTime, 8, Date.UtcNow))
                Using reader As DbDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        due.Add({reader("ID"), reader("Site_ID"), reader("Escalation_ID"), CDate(reader("DateTime")),
                                 String.Format("{0}: {1} {2} {3}", reader("Name"), reader("TransNumber"), ConvertDateFromUTCDate(CDate(reader("DateTime"))), reader("Location")), CStr(reader("Name"))})
                    End While
                End Using
            End Using
        End Using
        If due.Count = 0 Then Return
        RunAsSystem()
        For Each alarm In due
            Dim site = ApplicationSettings.Sites.FirstOrDefault(Function(s) Object.Equals(s.ID, alarm(1)))
            Dim escalation As Escalation = If(site Is Nothing, Nothing, site.TransactionSettings.SelectMany(Function(t) t.Escalations).FirstOrDefault(Function(x) Object.Equals(x.ID, alarm(2))))
            If escalation Is Nothing OrElse escalation.TimeZone Is Nothing OrElse escalation.TimeZone.ShouldBeOnInRegularHours() <> escalation.DuringTimeZone Then Continue For
            Dim key As String = alarm(0).ToString & alarm(2).ToString
            If escalation.EmailTime.HasValue AndAlso Not String.IsNullOrWhiteSpace(escalation.Email) AndAlso CDate(alarm(3)).AddMinutes(escalation.EmailTime.Value) <= Date.UtcNow AndAlso _escalated.Add(key & "E") Then
                ApplicationSettings.SMTP.SendEmail(escalation.Email.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries), CStr(alarm(5)), CStr(alarm(4)))
            End If
            If escalation.AuxiliaryOutputTime.HasValue AndAlso CDate(alarm(3)).AddMinutes(escalation.AuxiliaryOutputTime.Value) <= Date.UtcNow AndAlso _escalated.Add(key & "O") Then
                For Each output In escalation.AuxiliaryOutputs.Where(Function(o) CType(o.ArmedStatus, ArmedStatus) <> ArmedStatus.Armed)
                    output.FlipRelay()
                Next
            End If
        Next
    End Sub

#End Region

#Region "Daily work"

    ''' <summary>
    ''' Applies ApplicationSettings.AutoDeleteOnExpiry to every temporary credential whose ValidTo
    ''' has passed, through sp_singleAutoDeleteOnExpiry.
    ''' </summary>
    Public Shared Sub DeleteExpiredCredentials()
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return
            Dim deleteType As Integer = CInt(If(Scalar(conn, "SELECT TOP 1 AutoDeleteOnExpiry FROM ApplicationSettings"), 0))
            If deleteType = AutoDeleteOnExpiryType.NotUsed Then Return
            Dim expired As New DataTable
            Using cmd As DbCommand = GetNewCommand("SELECT PersonCredentials.Person_ID, CredentialSettingsBySite.Credential_ID, CredentialSettingsBySite.Site_ID FROM CredentialSettingsBySite " &
                                                   "INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID " &
                                                   "INNER JOIN [Credential] ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                                                   "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                                                   "WHERE CredentialSettingsBySite.IsTemporary = 1 AND CredentialSettingsBySite.ValidTo < @Now AND [Credential].Deleted = 0 AND Person.Deleted = 0", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@Now", DbDataType.DateTime, 8, Now))
                Using adapter As DbDataAdapter = GetNewDataAdapter()
                    adapter.SelectCommand = cmd
                    adapter.Fill(expired)
                End Using
            End Using
            For Each row As DataRow In expired.Rows
                Using cmd As DbCommand = GetNewCommand("sp_singleAutoDeleteOnExpiry", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, row("Person_ID")))
                    cmd.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, row("Credential_ID")))
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, row("Site_ID")))
                    cmd.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, DAL.ValvivioPrincipal.DefaultPrincipalID))
                    cmd.Parameters.Add(CreateParameterWithValue("@AutoDeleteType", DbDataType.Int, 4, deleteType))
                    cmd.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, -1, Environment.MachineName))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Rebuilds every site's holiday packages for the new day.</summary>
    Public Shared Sub UpdateHolidays()
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return
            Dim siteIDs As New List(Of Guid)
            Using cmd As DbCommand = GetNewCommand("SELECT DISTINCT Site_ID FROM SiteHolidays", conn)
                Using reader As DbDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        siteIDs.Add(CType(reader("Site_ID"), Guid))
                    End While
                End Using
            End Using
            If siteIDs.Count = 0 Then Return
            Using trans As DbTransaction = conn.BeginTransaction()
                DAL.Holiday.CreateServerPackages(siteIDs, trans)
                trans.Commit()
            End Using
        End Using
    End Sub

    Public Shared Sub PurgeEPlexOperations()
        DAL.DatabaseMaintenance.PurgeEPlexOperations()
    End Sub

    ''' <summary>Logs each wireless lock whose BatteryStatus reads low (2 or more).</summary>
    Public Shared Sub CheckEPlexBatteryStatus()
        Dim locks As New List(Of String)
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return
            Using cmd As DbCommand = GetNewCommand("SELECT EPlexDoor.Name, DeviceStatus.BatteryStatus, DoorGroup.Site_ID FROM EPlexDoor WITH (NOLOCK) " &
                                                   "INNER JOIN DeviceStatus WITH (NOLOCK) ON DeviceStatus.Device_ID = EPlexDoor.ID " &
                                                   "INNER JOIN DoorGroup WITH (NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " &
                                                   "WHERE EPlexDoor.Deleted = 0 AND EPlexDoor.IsWireless = 1 AND DeviceStatus.BatteryStatus >= @Low AND EPlexDoor.Gateway_ID IS NOT NULL", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@Low", DbDataType.Int, 4, 2))
                Using reader As DbDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        locks.Add(reader("Site_ID").ToString & "|" & CStr(reader("Name")))
                    End While
                End Using
            End Using
        End Using
        For Each lockInfo In locks
            Dim parts = lockInfo.Split("|"c)
            SystemTransaction.InsertNew(SystemTransactionType.Failed, ObjectType.AgentAction, Nothing, New Guid(parts(0)), Nothing, DAL.ValvivioPrincipal.DefaultPrincipalID, Nothing, "Low battery", parts(1))
        Next
    End Sub

    ''' <summary>Sends a full upload to every access and elevator panel, and logs it.</summary>
    Public Shared Sub WatchDog()
        RunAsSystem()
        For Each site As Site In ApplicationSettings.Sites
            For Each sitePanel In site.Panels.Where(Function(x) TypeOf x Is ACU OrElse TypeOf x Is ECU)
                sitePanel.PanelUpload(UploadType.FullUpload)
            Next
            SystemTransaction.InsertNew(SystemTransactionType.WatchDog, ObjectType.AgentAction, Nothing, site.ID, Nothing, DAL.ValvivioPrincipal.DefaultPrincipalID, Nothing, "Full upload", site.Name)
        Next
    End Sub

    ''' <summary>Once an hour: e-mails each site's active people-count report.</summary>
    Public Shared Sub CheckTotalPeopleByHourReport()
        RunAsSystem()
        For Each site As Site In ApplicationSettings.Sites
            Dim report = DAL.TotalPeopleByHourReport.GetTotalPeopleByHourReport(site)
            If report IsNot Nothing AndAlso report.Active AndAlso Not String.IsNullOrWhiteSpace(report.Email) Then
                EmailReport(report.MakeReport(), report.Email, "TotalPeopleByHourReport")
            End If
        Next
    End Sub

    ''' <summary>
    ''' E-mails a site's alarm-watch report (who is in) Delay minutes after its watched input
    ''' reports a transaction newer than the last report. Pending reports are dropped at start.
    ''' </summary>
    Public Shared Sub HasAlarmWatchReportToRun()
        Dim due As New List(Of Guid)
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return
            Using cmd As DbCommand = GetNewCommand("SELECT AlarmWatch.Site_ID, MAX(Alarm.[DateTime]) AS Latest FROM AlarmWatch " &
                                                   "INNER JOIN [Input] ON [Input].ID = AlarmWatch.Input_ID " &
                                                   "INNER JOIN Alarm WITH (NOLOCK) ON Alarm.Site_ID = AlarmWatch.Site_ID AND Alarm.Panel_ID = AlarmWatch.Panel_ID AND Alarm.DeviceType = @Input AND Alarm.Device_Number = [Input].Number " &
                                                   "WHERE AlarmWatch.Email IS NOT NULL AND Alarm.[DateTime] > @Since AND DATEADD(minute, AlarmWatch.Delay, Alarm.[DateTime]) <= @Now " &
                                                   "GROUP BY AlarmWatch.Site_ID", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@Input", DbDataType.Int, 4, Enums.DeviceType.Input))
                cmd.Parameters.Add(CreateParameterWithValue("@Since", DbDataType.DateTime, 8, Date.UtcNow.AddDays(-1)))
                cmd.Parameters.Add(CreateParameterWithValue("@Now", DbDataType.DateTime, 8, Date.UtcNow))
                Using reader As DbDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim siteID = CType(reader("Site_ID"), Guid), latest = CDate(reader("Latest"))
                        If Not _alarmWatchRun.ContainsKey(siteID) OrElse _alarmWatchRun(siteID) < latest Then
                            If Not _alarmWatchSeeding Then due.Add(siteID)
                            _alarmWatchRun(siteID) = latest
                        End If
                    End While
                End Using
            End Using
        End Using
        If due.Count = 0 Then Return
        RunAsSystem()
        For Each site As Site In ApplicationSettings.Sites.Where(Function(s) due.Contains(s.ID))
            Dim watch = DAL.AlarmWatch.GetAlarmWatch(site)
            If watch IsNot Nothing Then EmailReport(watch.MakeReport(), watch.Email, "AlarmWatchReport")
        Next
    End Sub

    ''' <summary>Forgets the transactions seen so far, so alarm-watch reports start from now.</summary>
    Public Shared Sub RemoveAllPendingAlarmWatch()
        _alarmWatchRun.Clear()
        _alarmWatchSeeding = True
        Try
            HasAlarmWatchReportToRun()
        Finally
            _alarmWatchSeeding = False
        End Try
    End Sub

#End Region

#Region "Backups and scheduled tasks"

    ''' <summary>Asks the agent for a backup (RunStatus 1); it reports 2 when done, 3 on failure.</summary>
    Public Shared Sub SetManualBackupToRun()
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Throw New ValvivioDatabaseException(GetResource("DatabaseDisconnected"))
            If SetRunStatus(conn, DAL.DatabaseMaintenance.ManualBackupID, BackupRequested) = 0 Then
                Using cmd As DbCommand = GetNewCommand("INSERT INTO ScheduledTaskLastRun (ScheduledTask_ID, LastRun, RunStatus) VALUES (@ID, @LastRun, @RunStatus)", conn)
                    cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, DAL.DatabaseMaintenance.ManualBackupID))
                    cmd.Parameters.Add(CreateParameterWithValue("@LastRun", DbDataType.DateTime, 8, DBNull.Value))
                    cmd.Parameters.Add(CreateParameterWithValue("@RunStatus", DbDataType.Int, 4, BackupRequested))
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    Public Shared Function ManualBackupStatus() As Integer
        Return RunStatus(DAL.DatabaseMaintenance.ManualBackupID)
    End Function

    ''' <summary>Runs the backup a client asked for (RunStatus 1).</summary>
    Public Shared Sub HasManualBackup()
        If ManualBackupStatus() <> BackupRequested Then Return
        Try
            DAL.DatabaseMaintenance.BackupDatabase(Nothing, Nothing, True)
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            DAL.DatabaseMaintenance.UpdateLastManualDatabaseBackupTime(BackupFailed)
        End Try
    End Sub

    ''' <summary>
    ''' Runs each active database-backup task once on each of its days, at or after its time.
    ''' </summary>
    Public Shared Sub HasScheduledTasks()
        For Each task In DAL.ScheduledTask.GetScheduledTasks()
            If IsTaskDue(task, LastRun(task.ID), Now) Then
                Dim status As Integer = 2
                Try
                    RunScheduledTask(task)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    status = BackupFailed
                End Try
                Using conn As DbConnection = GetNewConnection()
                    If OpenConnection(conn) AndAlso SetRunStatus(conn, task.ID, status) = 0 Then
                        Using cmd As DbCommand = GetNewCommand("INSERT INTO ScheduledTaskLastRun (ScheduledTask_ID, LastRun, RunStatus) VALUES (@ID, @LastRun, @RunStatus)", conn)
                            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, task.ID))
                            cmd.Parameters.Add(CreateParameterWithValue("@LastRun", DbDataType.DateTime, 8, Date.UtcNow))
                            cmd.Parameters.Add(CreateParameterWithValue("@RunStatus", DbDataType.Int, 4, status))
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End If
        Next
    End Sub

    ''' <summary>Due when active, set for today's weekday, past its time, and not yet run since then.</summary>
    Private Shared Function IsTaskDue(task As ScheduledTask, lastRun As Date?, current As Date) As Boolean
        If Not task.Active OrElse task.Type <> ScheduleType.DatabaseBackup Then Return False
        Dim days() As Boolean = {task.Sunday, task.Monday, task.Tuesday, task.Wednesday, task.Thursday, task.Friday, task.Saturday}
        If Not days(current.DayOfWeek) Then Return False
        Dim dueAt As Date = current.Date.Add(task.BackupTime.TimeOfDay)
        Return current >= dueAt AndAlso (Not lastRun.HasValue OrElse lastRun.Value < dueAt)
    End Function

    Private Shared Sub RunScheduledTask(task As ScheduledTask)
        Dim backupPath As String = Nothing, backupFile As String = Nothing
        DAL.DatabaseMaintenance.BackupDatabase(backupPath, backupFile)
        If task.DeleteDays.HasValue AndAlso task.DeleteDays.Value > 0 Then DAL.DatabaseMaintenance.DeleteDatabaseBackups(backupPath, task.DeleteDays.Value)
        If task.PurgeEventsDays.HasValue AndAlso task.PurgeEventsDays.Value <> DateRange.Disabled Then DAL.DatabaseMaintenance.Purge(CInt(task.PurgeEventsDays.Value))
        If task.PurgeLogsDays.HasValue AndAlso task.PurgeLogsDays.Value <> DateRange.Disabled Then DAL.DatabaseMaintenance.PurgeSystemLog(CInt(task.PurgeLogsDays.Value))
        If task.PurgeVisitsDays.HasValue AndAlso task.PurgeVisitsDays.Value <> DateRange.Disabled Then DAL.DatabaseMaintenance.PurgeVisits(CInt(task.PurgeVisitsDays.Value))
        If task.CompressDatabase Then DAL.DatabaseMaintenance.Shrink()
    End Sub

#End Region

#Region "Helpers"

    Private Shared Sub RunAsSystem()
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then
            Thread.CurrentPrincipal = DAL.ValvivioPrincipal.GetPrincipal(DAL.ValvivioPrincipal.DefaultPrincipalID)
        End If
    End Sub

    Private Shared Sub EmailReport(report As Telerik.Reporting.Report, email As String, name As String)
        Dim result = New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = report}, Nothing)
        Using stream As New IO.MemoryStream(result.DocumentBytes)
            ApplicationSettings.SMTP.SendEmail(email.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries), If(GetResource(name), name), If(GetResource(name), name), New Net.Mail.Attachment(stream, name & ".pdf"))
        End Using
    End Sub

    Private Shared Function RunStatus(taskID As Guid) As Integer
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return 0
            Using cmd As DbCommand = GetNewCommand("SELECT RunStatus FROM ScheduledTaskLastRun WHERE ScheduledTask_ID = @ID", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, taskID))
                Dim value = cmd.ExecuteScalar()
                Return If(value Is Nothing OrElse IsDBNull(value), 0, CInt(value))
            End Using
        End Using
    End Function

    Private Shared Function LastRun(taskID As Guid) As Date?
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return Now
            Using cmd As DbCommand = GetNewCommand("SELECT LastRun FROM ScheduledTaskLastRun WHERE ScheduledTask_ID = @ID", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, taskID))
                Dim value = cmd.ExecuteScalar()
                If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
                Return ConvertDateFromUTCDate(CDate(value))
            End Using
        End Using
    End Function

    Private Shared Function SetRunStatus(conn As DbConnection, taskID As Guid, status As Integer) As Integer
        Using cmd As DbCommand = GetNewCommand("UPDATE ScheduledTaskLastRun SET RunStatus = @RunStatus" & If(status = BackupRequested, "", ", LastRun = @LastRun") & " WHERE ScheduledTask_ID = @ID", conn)
            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, taskID))
            cmd.Parameters.Add(CreateParameterWithValue("@RunStatus", DbDataType.Int, 4, status))
            cmd.Parameters.Add(CreateParameterWithValue("@LastRun", DbDataType.DateTime, 8, Date.UtcNow))
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Adds the agent's own parameters (those the SQL names) and runs it.</summary>
    Private Shared Function Execute(conn As DbConnection, sql As String) As Integer
        Using cmd As DbCommand = AgentCommand(conn, sql)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function Scalar(conn As DbConnection, sql As String) As Object
        Using cmd As DbCommand = AgentCommand(conn, sql)
            Dim value = cmd.ExecuteScalar()
            Return If(IsDBNull(value), Nothing, value)
        End Using
    End Function

    Private Shared Function AgentCommand(conn As DbConnection, sql As String) As DbCommand
        Dim cmd As DbCommand = GetNewCommand(sql, conn)
        Dim values As New Dictionary(Of String, Object) From {
            {"@PrincipalID", DAL.ValvivioPrincipal.DefaultPrincipalID}, {"@MachineName", Environment.MachineName},
            {"@SoftwareName", AgentSoftwareName}, {"@Now", Date.UtcNow}, {"@Since", Date.UtcNow.AddSeconds(-AgentTimeoutSeconds)},
            {"@Version", Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString}}
        For Each value In values.Where(Function(v) sql.Contains(v.Key))
            cmd.Parameters.Add(CreateParameterWithValue(value.Key, If(TypeOf value.Value Is Guid, DbDataType.UniqueIdentifier, If(TypeOf value.Value Is Date, DbDataType.DateTime, DbDataType.NVarChar)), value.Value))
        Next
        Return cmd
    End Function

#End Region

End Class
