''' <summary>
''' The lists of enum values that XAML binds to with x:Static: Convert holds the ECU sub-types,
''' which the ECU setup's state choices filter.
''' </summary>
Public NotInheritable Class EnumToList

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Convert As Array = [Enum].GetValues(GetType(Enums.ECUSubType))

End Class
