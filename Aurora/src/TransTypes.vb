Imports Valvivio.ResourceTools

Friend Class TransTypes

    Private _friendlyName As String

    Public ReadOnly Property EnumValue As Enums.TransactionType

    Public ReadOnly Property FriendlyName As String
        Get
            ' The resource lookup runs on first read and is then kept for this instance. If it
            ' returns Nothing, the lookup repeats on every read.
            If _friendlyName Is Nothing Then _friendlyName = EnumValue.GetEnumResource
            Return _friendlyName
        End Get
    End Property

    Public Sub New(ByVal value As Enums.TransactionType)
        ' A ReadOnly auto-property can only be assigned here, through its backing field.
        _EnumValue = value
    End Sub

End Class
