' Writes error, warning and information entries to a Windows event log named by one shared module
' field, with the log name and assembly version on a header line above the message. LogException
' formats an exception and hands it to LogError. Each writer first checks that the named log
' exists on the local machine and otherwise switches the shared name to Application. A
' SecurityException from the check or the write is caught and dropped.
#Region " Imports "

Imports System.IO
Imports System.Security

#End Region

Public Module ErrorManagement

#Region " Windows EventLog "

    ''' <summary>
    ''' Shared by all three writers; once a missing log resets it to Application, every later entry
    ''' goes there too.
    ''' </summary>
    Private _windowsEventLogName As String = "Application"
    ''' <summary>
    ''' Gets or sets the name of the windows event log.
    ''' </summary>
    ''' <value>The name of the windows event log.</value>
    Public Property WindowsEventLogName() As String
        Get
            Return _windowsEventLogName
        End Get
        Set(ByVal value As String)
            _windowsEventLogName = value
        End Set
    End Property

    Public Sub LogError(ByVal errorMessage As String)
        Dim eventLog As New EventLog()
        Try
            Dim server As String = "."
            ' The dot names the local machine.
            If Not EventLog.Exists(WindowsEventLogName, server) Then WindowsEventLogName = "Application"

            eventLog.Source = WindowsEventLogName
            ' {0} is the newline, so the entry shows "name (Version: v)" on its first line and the
            ' message below it.
            eventLog.WriteEntry(String.Format("{1} (Version: {2}){0}{3}", Environment.NewLine, WindowsEventLogName, FileAttributes.AssemblyVersion, errorMessage), EventLogEntryType.Error)
        Catch ex As SecurityException

        Finally
            ' Released in Finally, whether the write succeeds or throws.
            eventLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Log an exception in the Windows Event Log
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="ex"></param>
    Public Sub LogException(ByVal message As String, ByVal ex As Exception)
        ' Joins the message, the exception text and its stack trace with line breaks; ex must not
        ' be Nothing.
        LogError(String.Format("{0}{1}{2}{1}{3}", message, Environment.NewLine, ex.ToString, ex.StackTrace))
    End Sub

    ''' <summary>
    ''' Same steps as LogError, but writes a Warning entry.
    ''' </summary>
    Public Sub LogWarning(ByVal warningMessage As String)
        Dim eventLog As New EventLog()
        Try
            Dim server As String = "."
            If Not EventLog.Exists(WindowsEventLogName, server) Then WindowsEventLogName = "Application"

            eventLog.Source = WindowsEventLogName
            eventLog.WriteEntry(String.Format("{1} (Version: {2}){0}{3}", Environment.NewLine, WindowsEventLogName, FileAttributes.AssemblyVersion, warningMessage), EventLogEntryType.Warning)
        Catch ex As SecurityException

        Finally
            eventLog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as LogError, but writes an Information entry.
    ''' </summary>
    Public Sub LogInfo(ByVal infoMessage As String)
        Dim eventLog As New EventLog()
        Try
            Dim server As String = "."
            If Not EventLog.Exists(WindowsEventLogName, server) Then WindowsEventLogName = "Application"

            eventLog.Source = WindowsEventLogName
            eventLog.WriteEntry(String.Format("{1} (Version: {2}){0}{3}", Environment.NewLine, WindowsEventLogName, FileAttributes.AssemblyVersion, infoMessage), EventLogEntryType.Information)
        Catch ex As SecurityException

        Finally
            eventLog.Dispose()
        End Try
    End Sub

#End Region

End Module
