Imports System.Globalization

Namespace ViewModels

    ''' <summary>The value of the bound object's property that the parameter names (Nothing where it has none).</summary>
    Public Class ValvivioPropertyConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse parameter Is Nothing Then Return Nothing
            Dim info = value.GetType().GetProperty(CStr(parameter))
            Return If(info Is Nothing, Nothing, info.GetValue(value, Nothing))
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>The name of a transaction's person, as the online transactions list shows it.</summary>
    Public Class NameDyconConverter
        Inherits Converters.PersonNameConverter
    End Class

End Namespace
