Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Defines a binding converter that shows a UI element only while the bound object is set: Nothing
''' gives Collapsed, any other value Visible.
''' </summary>
Friend Class ObjectNullCheckConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
