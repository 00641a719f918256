Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Converter instances that XAML reaches through x:Static (CardFormatSetup's DeleteButton).
''' </summary>
Public NotInheritable Class ValueConverters

    ''' <summary>Negates a Boolean, both ways.</summary>
    Public Shared ReadOnly Property OppositeBooleanConverter As IValueConverter = New OppositeBoolean()

    Private Class OppositeBoolean
        Implements IValueConverter

        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return Not CBool(value)
        End Function

        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Not CBool(value)
        End Function
    End Class

End Class
