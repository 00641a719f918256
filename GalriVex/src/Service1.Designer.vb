Partial Friend Class Service1

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
        EventLog1.Source = ServiceName
        EventLog1.Log = "Application"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' As in Comms: a numeric first start argument sets SendRecWaitTimer in milliseconds;
        ' otherwise 175 is used.
        If args.Length > 0 AndAlso IsNumeric(args(0)) Then
            SendRecWaitTimer = args(0)
        Else
            SendRecWaitTimer = 175
        End If
        EventLog1.WriteEntry(ServiceName & " Started")
        IPList = New List(Of IPListType)
        CurrentIPThreads = New List(Of String)
        ' ReverseNetworking retries the database and then listens until exitloop is set, so it
        ' runs on its own thread and OnStart returns at once.
        Dim thread = New System.Threading.Thread(Sub() ReverseNetworking())
        thread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Try
            EventLog1.WriteEntry(ServiceName & " Stopped")
            If maintimer IsNot Nothing Then maintimer.Stop()
            If ConnectionStatusTimer IsNot Nothing Then ConnectionStatusTimer.Stop()
            UpdateConnectionStatus(False, False)
        Catch
        End Try
        ' The listener and the Process threads see this flag at their next pass.
        exitloop = True
    End Sub

    'UserService overrides dispose to clean up the component list.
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
    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New Service1})
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog()
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ServiceName = "Service1"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

End Class
