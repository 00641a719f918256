Public Class AllComboBoxItem
  Public Property Name As String
End Class
