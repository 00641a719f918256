Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' The Windows service that hosts the elevator communication library: MainLoop.StartComms runs
''' on its own thread from OnStart; OnStop calls StopComms.
''' </summary>
Public Class ElevatorCommsService
    Inherits ServiceBase

    Public Sub New()
        ServiceName = "Elevator Communications"
    End Sub

    Shared Sub Main()
        ServiceBase.Run(New ElevatorCommsService())
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim worker As New Thread(Sub() JallaTra.MainLoop.StartComms(175)) With {.IsBackground = True}
        worker.Start()
    End Sub

    Protected Overrides Sub OnStop()
        JallaTra.MainLoop.StopComms()
    End Sub

End Class
