Imports Valvivio.ResourceTools

''' <summary>
''' Prints cards for many credentials at once (People menu, "BulkPrintCards"): the operator finds
''' credentials with their owners (CredentialSearchCriteria), selects rows and prints them in
''' batches through the card print preview (CardPrintPreviewViewModel.Print(rows)).
''' </summary>
Partial Public Class BulkPrintCardsPage

    Private _credentials As DataTable

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        CredentialsGrid.ItemsSource = Nothing
        Try
            Using criteria As New CredentialSearchCriteria With {
                .ReturnType = CredentialSearchCriteria.CredentialReturnType.CredentialAndOwnerInfo,
                .DeleteState = DeleteState.NotDeleted,
                .OwnerName = OwnerNameTextBox.Text}
                _credentials = criteria.Search()
            End Using
            CredentialsGrid.ItemsSource = _credentials.DefaultView
            DisplayCount.Text = String.Format("{0} {1}", _credentials.Rows.Count, LocalizationExtension.GetResource("CredentialsL", Nothing))
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseNotFoundMessage()
        End Try
    End Sub

    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs) Handles PrintButton.Click
        If _credentials Is Nothing OrElse CredentialsGrid.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("BulkPrintSelectCredentials", Nothing)), CStr(LocalizationExtension.GetResource("BulkPrintCards", Nothing)))
            Return
        End If

        ' The selected rows, in the order the operator sees them.
        Dim selectedRows As DataTable = _credentials.Clone()
        For Each rowView As DataRowView In CredentialsGrid.SelectedItems
            selectedRows.ImportRow(rowView.Row)
        Next

        ' The preview picks the templates and sites; closing it with Close prints the batch.
        Dim model As New CardPrintPreviewViewModel()
        Dim dialog As New ValvivioDialogWindow With {.Title = CStr(LocalizationExtension.GetResource("BulkPrintCards", Nothing)), .DataContext = model}
        model.Parent = dialog
        dialog.ShowDialog()
        If Not model.WasCancelled Then model.Print(selectedRows)
    End Sub

End Class
