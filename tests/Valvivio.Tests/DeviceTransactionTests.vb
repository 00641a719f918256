Imports Valvivio.Enums

''' <summary>
''' A stored device transaction reads its type as the transaction enum of its device type, the
''' value the event setup page unchecks it by (DeviceTransactionList.Remove compares with Object.Equals).
''' </summary>
Public Class DeviceTransactionTests

    Private Shared Function Stored(deviceType As DeviceType, transactionType As Integer) As DeviceTransaction
        Dim table As New DataTable
        table.Columns.Add("DeviceType", GetType(Integer))
        table.Columns.Add("TransactionType", GetType(Integer))
        Return New DeviceTransaction(table.Rows.Add(CInt(deviceType), transactionType), Nothing)
    End Function

    <Fact>
    Public Sub AStoredTransactionEqualsTheTransactionItWasCreatedFor()
        Dim unchecked As [Enum] = DoorTransactions.AccessDenied
        Assert.True(Object.Equals(Stored(DeviceType.Door, CInt(DoorTransactions.AccessDenied)).TransactionType, unchecked))
    End Sub

    <Fact>
    Public Sub ElevatorUnitsSharePanelTransactionsAndOtherDevicesHaveNone()
        Assert.Equal(Of [Enum])(PanelTransactions.PowerFail, Stored(DeviceType.ECU, CInt(PanelTransactions.PowerFail)).TransactionType)
        Assert.Null(Stored(DeviceType.Camera, 1).TransactionType)
    End Sub

End Class
