Imports System.Windows.Controls
Imports System.Windows.Data
Public Class P3GroupAssignment
    Inherits UserControl
 
    Private Sub ClearGroupRangeButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A DataContext that isn't a GroupRange leaves the click without effect.
        Dim Range As GroupRange = TryCast(sender.DataContext, GroupRange)
        If Range IsNot Nothing Then
            Range.Clear()
        End If
    End Sub

    'Group filters are available in Evaluator Manual Result form groupBox-
    '255MaxCollectionViewSource Filter:restrict evaluator result loaded with invalid group (>255), 
    Private Sub Group255MaxCollectionViewSource_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)
        Dim g As Group = e.Item
        ' Inclusive limit: group 255 stays listed, while 256 and above are hidden from all four
        ' combo boxes sharing this view.
        If g.Number <= 255 Then
            e.Accepted = True
            Return
        End If

        e.Accepted = False
    End Sub

End Class
