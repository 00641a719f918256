''' <summary>
''' A ComboBox of time-zone choices: each item carries its TimeZone, which is the selected value.
''' The page that holds it gives it its items.
''' </summary>
Public Class TimeZoneComboBox
    Inherits ComboBox

    Public Sub New()
        SelectedValuePath = "TimeZone"
    End Sub

End Class
