Imports Valvivio.Enums

''' <summary>PanelCommunication: the error indexer for the baud rate.</summary>
Public Class PanelCommunicationTests

    Private Shared Function CommunicationRow(type As PanelCommunicationType) As DataRow
        Dim table As New DataTable
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("CommsType", GetType(Integer))
        table.Columns.Add("CommsBaudRate", GetType(Integer))
        Dim row As DataRow = table.Rows.Add(Guid.NewGuid, CInt(type), DBNull.Value)
        table.AcceptChanges()
        Return row
    End Function

    <Fact>
    Public Sub ANetworkPanelWithNoBaudRateHasNoBaudRateError()
        Dim communication As New PanelCommunication(CommunicationRow(PanelCommunicationType.Network), Nothing)

        Assert.Equal(String.Empty, communication("BaudRate"))
    End Sub

    <Fact>
    Public Sub ASerialPanelWithNoBaudRateIsAskedForOneAndItsRowStaysUnchanged()
        Dim row As DataRow = CommunicationRow(PanelCommunicationType.Serial)
        Dim communication As New PanelCommunication(row, Nothing)

        Assert.Equal(Utils.GetResource("ProvideBaudRate"), communication("BaudRate"))
        Assert.True(IsDBNull(row("CommsBaudRate")))
    End Sub
End Class
