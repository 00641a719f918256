''' <summary>
''' The lockdowns of the system (ApplicationSettings.Lockdowns): listed, and deleted with their
''' devices. A deletion is written at once, so there is nothing left to save.
''' </summary>
Public Class LockdownSetup

    Private Sub LockdownSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lockdowns.ItemsSource = ApplicationSettings.Lockdowns
    End Sub

    Public Function ConfirmExit() As Boolean
        Return True
    End Function

    Public Sub Save()
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not ApplicationSettings.Lockdowns.Validate(validationErrors) Then
            MessageBox.Show(String.Join(Environment.NewLine, validationErrors.Select(Function(v) v.ErrorMessage)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    Public Sub Refresh()
        ApplicationSettings.Lockdowns.Refresh()
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        Dim item As Lockdown = TryCast(Lockdowns.SelectedItem, Lockdown)
        If item Is Nothing Then Return
        If MessageBox.Show(String.Format("{0}: {1}", ResourceTools.GetResource("Delete"), item.Name), ResourceTools.GetResource("LockdownSetup"), MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        Try
            ApplicationSettings.Lockdowns.Delete(item)
        Catch ex As Exception
            MessageBox.Show(ex.Message, ResourceTools.GetResource("DeleteError"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
