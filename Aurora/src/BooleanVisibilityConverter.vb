Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Defines a binding converter that converts a boolean into visibility so that UI elements can be shown/hidden
''' </summary>
Friend Class BooleanVisibilityConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a boxed True gives Visible. Nothing, False and non-Boolean values, such as the
        ' string "True", all give Collapsed. The result is always a Visibility, whatever
        ' targetType is.
        If TypeOf (value) Is Boolean Then
            If CType(value, Boolean) Then
                Return Visibility.Visible
            End If
        End If

        Return Visibility.Collapsed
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
