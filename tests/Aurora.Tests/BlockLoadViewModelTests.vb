Public Class BlockLoadViewModelTests

    ''' <summary>
    ''' An extended card with no card format chosen yet takes an empty batch number.
    ''' </summary>
    <Fact>
    Public Sub ExtendedCardWithoutCardFormatTakesAnEmptyBatchNumber()
        Dim blockLoad As New Valvivio.BlockLoadViewModel With {.CredentialType = Valvivio.Enums.CredentialType.ExtendedCard}

        blockLoad.BatchNumber = Nothing

        Assert.Null(blockLoad.BatchNumber)
    End Sub

End Class
