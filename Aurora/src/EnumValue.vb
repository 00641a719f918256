''' <summary>
''' One member of an enumeration in a list to choose from (the application resource "EnumValueList"):
''' Value the member, DisplayName its localized text.
''' </summary>
Public Class EnumValue

    Public Sub New(value As [Enum])
        Me.Value = value
    End Sub

    Public ReadOnly Property Value As [Enum]

    Public ReadOnly Property DisplayName As String
        Get
            Return ResourceTools.LocalizationExtension.GetEnumResource(Value)
        End Get
    End Property

    ''' <summary>
    ''' The members of enumType in their declared order.
    ''' </summary>
    Public Shared Function GetList(enumType As Type) As List(Of EnumValue)
        Return [Enum].GetValues(enumType).Cast(Of [Enum]).Select(Function(v) New EnumValue(v)).ToList()
    End Function

End Class
