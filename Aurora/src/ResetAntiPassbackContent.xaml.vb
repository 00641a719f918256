' Lets the user reset anti-passback alarms on the selected site. When the DataContext changes, the
' control builds a TransactionList for that site and binds it to the grid. One button resets the
' whole site, but only after a Yes/No confirmation. The other resets only the transactions
' selected in the grid. On unload, the view model is disposed.
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class ResetAntiPassbackContent

    Dim _AntiPassbackAlarms As TransactionList
    Private Sub AntiPassbackAlarmGridView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles AntiPassbackAlarmGridView.DataContextChanged
        ' DataContext is typed Object, so SelectedSite is resolved by late binding. If the
        ' selection is not a Site, the grid keeps its previous source.
        Dim context As Site = If(DataContext Is Nothing, Nothing, TryCast(DataContext.SelectedSite, Site))
        If context IsNot Nothing Then
            _AntiPassbackAlarms = New TransactionList(context, True)
            AntiPassbackAlarmGridView.ItemsSource = _AntiPassbackAlarms
        End If
    End Sub

    Private Sub ResetAll_Click(sender As Object, e As RoutedEventArgs) Handles ResetAll.Click
        Dim Title As String = CType(GetResource("ResetAntiPassback", Nothing), String)
        ' {1} is used twice, so the warning and the question are separated by a blank line, e.g.
        ' "warning" + NewLine + NewLine + "question".
        Dim MessageBody As String = String.Format("{0}{1}{1}{2}", GetResource("YouAreAboutToResetAllCredentials", Nothing), Environment.NewLine, GetResource("WouldYouLikeToContinue", Nothing))
        Dim sel As MessageBoxResult = MessageBox.Show(MessageBody, Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

        ' Only a Yes answer resets the site. Any other answer leaves it untouched.
        If sel = MessageBoxResult.Yes Then
            Dim tempSite As Site = DataContext.SelectedSite
            If tempsite IsNot Nothing Then
                tempSite.ResetAntipassback
            End If
        End If
    End Sub

    Private Sub ResetSelected_Click(sender As Object, e As RoutedEventArgs) Handles ResetSelected.Click
        Dim tempSite As Site = DataContext.SelectedSite
        If tempSite IsNot Nothing Then
            Dim SelectedTransactions As New Generic.List(Of Transaction)
            ' The grid's selection is copied into a typed list for the Site overload. An empty
            ' selection passes an empty list.
            For Each Transaction As Transaction In AntiPassbackAlarmGridView.SelectedItems
                SelectedTransactions.Add(Transaction)
            Next

            tempSite.ResetAntipassback(SelectedTransactions)
        End If
    End Sub

    Private Sub ResetAntiPassbackContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Dim vm = TryCast(DataContext, ResetAntiPassbackViewModel)
        ' Dispose runs only when the DataContext really is a ResetAntiPassbackViewModel.
        If vm IsNot Nothing Then vm.Dispose()
    End Sub

End Class
