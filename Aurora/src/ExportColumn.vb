''' <summary>
''' Pairs an OptionalField with an export Selected flag, which starts False, and copies the field's
''' name into OptionalFieldName when constructed.
''' </summary>
Public Class ExportColumn

    Public Property OptionalFieldName As String
    Public Property OptionalField As OptionalField
    Public Property Selected As Boolean

    Public Sub New(newOptionalField As OptionalField)
        Me.OptionalField = newOptionalField
        OptionalFieldName = newOptionalField.Name
    End Sub

End Class
