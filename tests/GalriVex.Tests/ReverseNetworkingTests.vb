Imports System.IO
Imports System.Reflection

Public Class ReverseNetworkingTests

    Private Shared Function Connect(service As Service1, panel As LoopbackPanel, ipList As List(Of IPListType)) As Chilkat.Socket
        GetType(Service1).GetField("IPList", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, ipList)
        panel.Attach(GetType(Service1))
        Return CType(GetType(Service1).GetField("Socket", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Chilkat.Socket)
    End Function

    <Fact>
    Public Sub ConnectionCheckSendsTheVectorAndDropsAPanelWithoutASerial()
        ' A key length other than 128, 192 or 256 starts no cipher, so the 16-byte vector goes out
        ' first. Asking for the serial needs cbx_enc_2_0 (not on this platform), so no serial
        ' comes back: the link is closed and no panel is listed.
        Dim service As New Service1()
        Dim ipList As New List(Of IPListType)
        Using panel As New LoopbackPanel()
            Dim accepted = Connect(service, panel, ipList)
            service.CheckIfConnectionIsGood(accepted, 0, "")
            Assert.Equal(16, panel.SentText().Length)
            Assert.False(accepted.IsConnected)
            Assert.Empty(ipList)
        End Using
    End Sub

    <Fact>
    Public Sub CardUploadPackageIsFramedAsProcessPackageBuildsIt()
        ' One 84-byte record holding a DLE (16), built and framed by the card package routines
        ' ProcessPackage calls: 16 2, serial, 56 (update), 255, record count; the record with the
        ' DLE doubled; 16 3, then length and checksum, low byte first.
        Dim record = ChrW(16) & New String("A"c, 83)
        Dim cards = {record}
        Dim index = 0, pkg As String = Nothing, count As Integer, sum As Long, dataLength As Integer
        JallaTra.Credential.CreateUpdateCardPackage(cards, index, pkg, count, sum, dataLength, False, False)
        JallaTra.Credential.MakeCardPackage(0, pkg, count, sum, dataLength, "ABC1234", False)
        Dim head = ChrW(16) & ChrW(2) & "ABC1234" & ChrW(56) & ChrW(255) & ChrW(1)
        Dim body = ChrW(16) & record
        Dim length = body.Length + 5 + 7 + 2
        Dim total = (head & body & ChrW(16) & ChrW(3)).Sum(Function(c) AscW(c)) + length
        Assert.Equal(head & body & ChrW(16) & ChrW(3) & ChrW(length) & ChrW(0) & ChrW(total Mod 256) & ChrW(total \ 256), pkg)
    End Sub

    <Fact>
    Public Sub ReaderUploadPassesADatabaseFailureToItsCaller()
        ' The door query cannot reach a database here, so the upload fails at its first step; the
        ' caller, which logs such failures, must see the error.
        Dim service As New Service1()
        Assert.ThrowsAny(Of Exception)(Sub() service.SetUploadReaders(Guid.NewGuid(), Guid.NewGuid(), 0))
    End Sub

    <Fact>
    Public Sub FailedPackageCleanupReportsAnUnreachableDatabaseAndCarriesOn()
        Dim console = New StringWriter()
        Dim previous = System.Console.Out
        System.Console.SetOut(console)
        Try
            JallaTra.Comms.DeleteFailedServerPackages()
        Finally
            System.Console.SetOut(previous)
        End Try
        Assert.Contains("Failed to Delete FailedServerPackages", console.ToString())
    End Sub

End Class
