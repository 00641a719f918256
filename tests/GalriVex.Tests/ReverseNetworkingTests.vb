Imports System.IO
Imports System.Reflection

Public Class ReverseNetworkingTests

    <Fact>
    Public Sub AConnectionWhoseEncryptionCannotStartIsNotRegistered()
        ' The panel link is encrypted by cbx_enc_2_0, a Windows library that is not on this
        ' platform: the check stops there, nothing escapes its thread and no panel is listed.
        Dim service As New Service1()
        Dim ipList As New List(Of IPListType)
        GetType(Service1).GetField("IPList", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, ipList)
        Using panel As New LoopbackPanel()
            panel.Attach(GetType(Service1))
            Dim accepted = CType(GetType(Service1).GetField("Socket", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Chilkat.Socket)
            service.CheckIfConnectionIsGood(accepted, 128, New String("0"c, 32))
            Assert.Empty(ipList)
        End Using
    End Sub

    <Fact>
    Public Sub FailedPackageCleanupReportsAnUnreachableDatabaseAndCarriesOn()
        Dim console = New StringWriter()
        Dim previous = System.Console.Out
        System.Console.SetOut(console)
        Try
            GetType(Service1).GetMethod("DeleteFailedServerPackages", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New Service1(), Nothing)
        Finally
            System.Console.SetOut(previous)
        End Try
        Assert.Contains("Failed to Delete FailedServerPackages", console.ToString())
    End Sub

End Class
