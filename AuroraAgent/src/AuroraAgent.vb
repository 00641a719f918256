Imports System.Threading
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Timers
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.DateAndTime
Imports Valvivio.Agent
Imports Valvivio.Enums
Imports Valvivio.SystemTransaction
Imports Valvivio
Imports System.Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Class AuroraAgent

#Region "Service Start/Stop"
    Inherits System.ServiceProcess.ServiceBase

    Private AgentTimer As System.Timers.Timer
    Private ADAgentTimer As System.Timers.Timer
    Private HeartBeatTimer As System.Timers.Timer
    Dim MaxTransactionNumber As Long
    Dim CheckingLoop As Boolean
    Dim CheckingADLoop As Boolean
    Dim CheckingHeartBeatLoop As Boolean
    Dim JustStarted As Boolean
    Dim OnceADay As DateTime
    Dim NoonTime As DateTime
    Dim HourTime As DateTime
    Dim TimerCounter As Integer ' for every other 60 seconds i want it to run
    Dim CleanupTimerCounter As Integer ' for every other 10 minutes i want it to run
    Dim KeepTrying As Boolean = True

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        ' Required for Windows Form Designer support
        InitializeComponent()

        If Not System.Diagnostics.EventLog.SourceExists("AuroraAgentSource") Then
            System.Diagnostics.EventLog.CreateEventSource("AuroraAgentSource", "AuroraAgentNewLog")
        End If

        AuroraAgentEventLog.Source = "AuroraAgentSource"
        AuroraAgentEventLog.Log = "AuroraAgentNewLog"

        ' Valvivio Error handler Settings
        Valvivio.ErrorManagement.WindowsEventLogName = "AuroraAgentNewLog"

        TimerCounter = 6
        CleanupTimerCounter = 0
        AgentTimer = New System.Timers.Timer
        ADAgentTimer = New System.Timers.Timer
        HeartBeatTimer = New System.Timers.Timer
        AddHandler AgentTimer.Elapsed, AddressOf AgentTimer_Elapsed
        AddHandler ADAgentTimer.Elapsed, AddressOf ADAgentTimer_Elapsed
        AddHandler HeartBeatTimer.Elapsed, AddressOf HeartBeatTimer_Elapsed
        ' Controls the speed-up checking
        AgentTimer.Interval = 10000
        ADAgentTimer.Interval = 300000    ' 5 minutes (300 seconds)
        HeartBeatTimer.Interval = 10000

        OnceADay = New DateTime(Now.Year, Now.Month, Now.Day, 0, 10, 0)
        If Now > OnceADay Then
            OnceADay = OnceADay.AddDays(1)
        End If

        NoonTime = New DateTime(Now.Year, Now.Month, Now.Day, 12, 0, 0)
        If Now > NoonTime Then
            NoonTime = NoonTime.AddDays(1)
        End If

        HourTime = Now

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Creates a new thread for TimerThread
        Dim TimerThread As New Thread(Sub() MainThread())
        TimerThread.Start()

    End Sub

    Protected Overrides Sub OnStop()

        KeepTrying = False

        AuroraAgentEventLog.WriteEntry("Valvivio Aurora Agent Stopped")

        ' Change to a nonrunning state

        AgentTimer.Stop()
        ADAgentTimer.Stop()
        HeartBeatTimer.Stop()

        UpdateConnectionStatus(False, True)

    End Sub

    Private Sub MainThread()

        Dim UpdateConnectionStatusResult As Valvivio.Enums.ReturnStatus

        While KeepTrying

            Try
                UpdateConnectionStatusResult = UpdateConnectionStatus(True, True)

                Select Case UpdateConnectionStatusResult
                    Case ReturnStatus.Success
                        AuroraAgentEventLog.WriteEntry("Valvivio Aurora Agent Started")
                        KeepTrying = False
                    Case ReturnStatus.Disallowed
                        AuroraAgentEventLog.WriteEntry("Valvivio Aurora Agent Stopped: Agent already running", EventLogEntryType.Error)
                        Me.Stop()
                        Return
                    Case ReturnStatus.NoDatabaseConnection
                        AuroraAgentEventLog.WriteEntry("Database Not Connected!")
                        System.Threading.Thread.Sleep(90000)
                End Select


            Catch ex As Exception
                AuroraAgentEventLog.WriteEntry(ex.ToString)
                System.Threading.Thread.Sleep(90000)
            End Try

        End While

        HeartBeatTimer.Start()

        AgentTimer.Start()

        ADAgentTimer.Start()

        JustStarted = True

    End Sub

    Public Sub ADAgentTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)

        If CheckingADLoop Then
            Exit Sub
        End If

        Try
            CheckingADLoop = True

            If Not ApplicationSettings.ADAgentSettings Is Nothing Then
                ApplicationSettings.ADAgentSettings.FindAllValvivioGroupUsers()
            End If

        Catch ex As Exception

            AuroraAgentEventLog.WriteEntry(ex.Message.ToString)

        Finally

            CheckingADLoop = False

        End Try

    End Sub

    Public Sub AgentTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)

        If CheckingLoop Then
            Exit Sub
        End If

        Try
            CheckingLoop = True

            If JustStarted Then
                MaxTransactionNumber = Valvivio.Agent.MaxTransactionNumber()
                Valvivio.Agent.RemoveAllPendingAlarmWatch()
                Valvivio.Agent.DeleteExpiredCredentials()
                JustStarted = False
            End If

            '=============================================================================================================================
            ' this is the start of a schedule event. run once a day only at 12:10am
            '-----------------------------------------------------------------------------------------------------------------------------
            If Now > OnceADay Then
                Valvivio.Agent.ClearAlarms()

                UpdateHolidays()

                DeleteExpiredCredentials()
                PurgeEPlexOperations()
                CheckEPlexBatteryStatus()

                ' run the watch dog
                If (GetSetting("Valvivio Aurora", "WatchDog", "WatchDog", "") = "1") Then
                    Valvivio.Agent.WatchDog()
                End If

                OnceADay = OnceADay.AddDays(1)
            End If
            '=============================================================================================================================


            '=============================================================================================================================
            ' this is the start of a schedule event. run once a day only at 12noon
            '-----------------------------------------------------------------------------------------------------------------------------
            If Now > NoonTime Then
                Valvivio.Agent.ClearAlarms()

                NoonTime = NoonTime.AddDays(1)
            End If

            ' Then run other scheduled tasks
            If Now.Hour = HourTime.Hour Then
                HourTime = HourTime.AddHours(1)
                CheckTotalPeopleByHourReport()
            End If

            '=============================================================================================================================
            ' Functions Early to run More often
            CheckActions()

            Valvivio.Agent.HasNewEscalations()

            Valvivio.Agent.HasManualBackup()

            '=============================================================================================================================
            ' Functions Below run every other minute
            '-----------------------------------------------------------------------------------------------------------------------------
            If TimerCounter >= 6 Then
                Valvivio.Agent.HasScheduledTasks()
                TimerCounter = 0
            End If

            ' Functions Below run every other 10 minutes
            '-----------------------------------------------------------------------------------------------------------------------------
            If CleanupTimerCounter >= 60 Then
                Valvivio.Agent.UpdateConnectionStatus(True, False)
                CleanupTimerCounter = 0
            End If

            Valvivio.Agent.HasAlarmWatchReportToRun()

        Catch ex As Exception

            AuroraAgentEventLog.WriteEntry(ex.Message.ToString)

        Finally
            TimerCounter += 1
            CleanupTimerCounter += 1
            CheckingLoop = False
        End Try

    End Sub

    Public Sub HeartBeatTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)

        If CheckingHeartBeatLoop Then
            Exit Sub
        End If

        Try

            CheckingHeartBeatLoop = True

            Valvivio.Agent.Heartbeat()

        Catch ex As Exception

            AuroraAgentEventLog.WriteEntry(ex.Message.ToString)

        Finally
            CheckingHeartBeatLoop = False

        End Try

    End Sub

#End Region

    Public Sub CheckActions()

        Try

            If MaxTransactionNumber = 0 Then
                Return
            End If

            ' Get the active session token
            Dim sessionToken As IntPtr = IntPtr.Zero
            WindowsApi.WTSQueryUserToken(WindowsApi.WTSGetActiveConsoleSessionId(), sessionToken)

            ' Launch the new process in the active session
            Dim processInfo As New WindowsApi.PROCESS_INFORMATION()
            Dim startupInfo As New WindowsApi.STARTUPINFOW()
            startupInfo.cb = CType(Runtime.InteropServices.Marshal.SizeOf(startupInfo), UInteger)

            For Each CommandLine As String In Agent.HasNewTransactions(MaxTransactionNumber)

                Dim commandBuilder As New StringBuilder(CommandLine)

                If WindowsApi.CreateProcessAsUser(sessionToken, Nothing, commandBuilder, IntPtr.Zero, IntPtr.Zero, False, 0, IntPtr.Zero, Nothing, startupInfo, processInfo) Then
                    AuroraAgentEventLog.WriteEntry($"Successfully executed: {CommandLine}")
                    WindowsApi.CloseHandle(processInfo.hProcess)
                    WindowsApi.CloseHandle(processInfo.hThread)
                Else
                    Dim errorMessage As String = New Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error()).Message
                    AuroraAgentEventLog.WriteEntry($"Failed to execute: {CommandLine}{Environment.NewLine}Error message: {errorMessage}")
                End If
            Next

            If sessionToken <> IntPtr.Zero Then
                WindowsApi.CloseHandle(sessionToken)
            End If

        Catch ex As Exception

            InsertNew(SystemTransactionType.Failed, Enums.ObjectType.AgentAction, Nothing, Nothing, Nothing, Nothing, Nothing, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ex.ToString))

        End Try

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New AuroraAgent()})
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.AuroraAgentEventLog = New System.Diagnostics.EventLog()
        CType(Me.AuroraAgentEventLog, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'AuroraAgent
        '
        Me.ServiceName = "Valvivio Aurora Agent"
        CType(Me.AuroraAgentEventLog, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents AuroraAgentEventLog As System.Diagnostics.EventLog
End Class

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer

    Private components As System.ComponentModel.IContainer

    Friend WithEvents AuroraAgentProcessInstaller As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents AuroraAgentInstaller As ServiceProcess.ServiceInstaller

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Required by the Component Designer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer. Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.AuroraAgentProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.AuroraAgentInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'AuroraAgentProcessInstaller
        '
        Me.AuroraAgentProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.AuroraAgentProcessInstaller.Password = Nothing
        Me.AuroraAgentProcessInstaller.Username = Nothing
        '
        'AuroraAgentInstaller
        '
        Me.AuroraAgentInstaller.ServiceName = "Valvivio Aurora Agent"
        Me.AuroraAgentInstaller.DisplayName = "Valvivio Aurora Agent"
        Me.AuroraAgentInstaller.Description = "Valvivio Aurora Agent"
        Me.AuroraAgentInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.AuroraAgentProcessInstaller, Me.AuroraAgentInstaller})

    End Sub

    Public Sub New()
        MyBase.New()

        ' Required by the Component Designer
        InitializeComponent()

    End Sub

    Private Sub ProjectInstaller_Committed(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.Committed

        ' Start the service because its StartType is set to "Automatic".
        Dim ctrl As New ServiceProcess.ServiceController(AuroraAgentInstaller.ServiceName)
        ctrl.Start()

    End Sub
End Class
