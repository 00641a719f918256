Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Defines a binding converter that converts a boolean into visibility so that UI elements can be shown/hidden based on an EqualsConvert object (string, etc...)
''' </summary>
Public Class EqualsConverter
    Implements IValueConverter
    ''' <summary>
    ''' The value must not be Nothing. Equals also requires matching types, so a string parameter
    ''' from XAML never equals an Integer or enum value. For example, 1 compared with "1" gives
    ''' False.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Select Case targetType
            Case GetType(Visibility)
                Dim bc As New System.Windows.Controls.BooleanToVisibilityConverter
                ' BooleanToVisibilityConverter maps False to Collapsed, not Hidden.
                Return bc.Convert(value.Equals(parameter), targetType, parameter, culture)

            Case Else
                Return value.Equals(parameter)

        End Select
    End Function
    ''' <summary>
    ''' Not implemented
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
