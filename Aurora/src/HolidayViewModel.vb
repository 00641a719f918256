' Exposes the holiday type values 1, 2 and 3, filled once in the constructor.
Imports Valvivio.Enums

Friend Class HolidayViewModel

    Public Property HolidayTypeValues As New List(Of Integer)

    Public Sub New()

        For i As Integer = 1 To 3
            HolidayTypeValues.Add(i)
        Next i

    End Sub

End Class
