' Tracks whether the database is reachable and raises DatabaseStateChanged on each change. Setting
' CanConnect to False starts a five-second timer whose callback probes with a new connection and
' sets the state again; setting True stops it. CheckConnection runs the same probe on demand.
' HasEverConnected records whether any probe has succeeded and is copied into the event args when
' the database becomes unavailable.
Imports System.Timers
Imports System.Data.SqlClient
Imports Valvivio.Classes

Namespace DAL
Public Class DatabaseStateTracker

    Implements IDisposable

    Private _canConnect As Boolean

    Private _canConnectTimer As Timer

    ''' <summary>
    ''' Lets a tick be skipped while the previous probe is still running, since a probe can outlast
    ''' the five-second interval.
    ''' </summary>
    Private _stillProcessingLastTick As Boolean = False

    Private ReadOnly _stateLock As New Object()

    Public Event DatabaseStateChanged As DatabaseStateChangedEventHandler

    Public Property HasEverConnected As Boolean

    ''' <summary>
    ''' _canConnect starts False, so this assignment counts as a change: no timer starts, and the
    ''' event it raises has no subscribers yet.
    ''' </summary>
    Friend Sub New()

        Me.CanConnect = True

    End Sub

    Public Property CanConnect As Boolean

        Get

            Return Me._canConnect

        End Get
        Friend Set(value As Boolean)

            ' The event is raised after the lock is released, so handlers run outside it.
            Dim dbState As DatabaseStateChangedEventArgs = Nothing

            SyncLock Me._stateLock
            If Me._canConnect <> value Then
                Me._canConnect = value

                ' Any change stops the old timer and only a change to False starts a new one, so
                ' the timer runs while the state stays unavailable.
                Me.DisposeTimer(Me._canConnectTimer)
                Me._canConnectTimer = Nothing

                ' When the state becomes True, CurrentState keeps its default, Available, and
                ' HasEverConnected is not set in the args.
                dbState = New DatabaseStateChangedEventArgs

                If value = False Then
                    dbState.CurrentState = DatabaseStateChangedEventArgs.DatabaseState.Unavailable
                    dbState.HasEverConnected = Me.HasEverConnected
                    Me._canConnectTimer = New Timer(5000)

                    AddHandler Me._canConnectTimer.Elapsed, AddressOf Me.CanConnectTimerCallback

                    Me._canConnectTimer.Start()
                End If
            End If
            End SyncLock

            If dbState IsNot Nothing Then
                Me.OnDatabaseStateChanged(dbState)
            End If

        End Set

    End Property

    ''' <summary>
    ''' Unlike the timer, this catches and logs only SqlException; any other exception propagates to
    ''' the caller.
    ''' </summary>
    Public Function CheckConnection() As Boolean

        Using conn = Common.GetNewConnectionNoSQLServerCheck(10)
            Try
                conn.Open()
                Me.CanConnect = True
                Me.HasEverConnected = True
            Catch sqlEx As SqlException
                ErrorManagement.LogError(sqlEx.ToString())
                Me.CanConnect = False
            End Try
        End Using

        Return Me.CanConnect

    End Function

    Private Sub CanConnectTimerCallback(sender As Object, e As ElapsedEventArgs)

        If Me._stillProcessingLastTick = True Then
            Return
        End If

        Me._stillProcessingLastTick = True

        Using conn = Common.GetNewConnectionNoSQLServerCheck(10)
            Try
                conn.Open()

                Me.HasEverConnected = True
                Me.CanConnect = True
            Catch ex As Exception
                ' Unlike CheckConnection, every exception counts as unreachable and nothing is
                ' logged.
                Me.CanConnect = False
            End Try
        End Using

        Me._stillProcessingLastTick = False

    End Sub

    Private Sub DisposeTimer(timer As Timer)

        If timer IsNot Nothing Then

            timer.Stop()
            timer.Dispose()

        End If

    End Sub

    Protected Overridable Sub OnDatabaseStateChanged(e As DatabaseStateChangedEventArgs)

        RaiseEvent DatabaseStateChanged(Me, e)

    End Sub

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        ' Stops and releases the retry timer once; the disposing flag is not consulted.
        If False = Me.disposedValue Then

            If Me._canConnectTimer IsNot Nothing Then

                Me._canConnectTimer.Stop()

                Me._canConnectTimer.Dispose()

                Me._canConnectTimer = Nothing

            End If

        End If

        Me.disposedValue = True

    End Sub

#Region " IDisposable Support "

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose

        Me.Dispose(True)
        System.GC.SuppressFinalize(Me)

    End Sub

#End Region

End Class
End Namespace
