''' <summary>
''' Loads the card format options table on first read, caches it in dt, and looks up one row of it
''' by primary key.
''' </summary>
Friend Class CardFormatOptionsVM
    Private dt As DataTable

    Public ReadOnly Property CardFormatOptions As DataTable
        Get
            ' A failed load leaves dt Nothing, so each later read tries again.
            If dt Is Nothing Then
                Try
                    dt = CardFormatList.GetCardFormatOptions
                Catch ex As Exception

                End Try
            End If
            Return dt
        End Get
    End Property

    Public ReadOnly Property MagneticStripeRow As DataRow
        Get
            Dim row As DataRow = Nothing
            If CardFormatOptions IsNot Nothing Then
                row = CardFormatOptions.Rows.Find(Guid.Empty)
            End If
            Return row
        End Get
    End Property
End Class
