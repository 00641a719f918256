' Copies each look-back day count picked in the combo box into the PeopleLastSeenStatusViewModel
' held in DataContext.
Imports System.Windows.Controls

Partial Public Class PeopleLastSeenContent
    Private Sub LookBackDaysComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LookBackDaysComboBox.SelectionChanged
        CType(DataContext, PeopleLastSeenStatusViewModel).SelectedLookBackDays = CInt(sender.SelectedItem)
    End Sub
End Class
