Imports System.Windows.Data

Namespace Converters
    'Split Mute or Unmute Sides to individual sides, i.e. Split Unmute All to Unmute Up and Down.
    'Needs to keep tracks of other previously unmuted sides.
    Friend Class TKESidesValueConverter : Implements IValueConverter
        ''' <summary>
        ''' State kept between calls: ConvertBack toggles from whatever value Convert stored last.
        ''' </summary>
        Private Sides As Enums.TKESides
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            'Current muted or unmuted sides
            If value.GetType() = GetType(Enums.TKESides) AndAlso [Enum].IsDefined(GetType(Enums.TKESides), parameter) Then
                Sides = CByte(value)
                Dim thisSide As Enums.TKESides = CByte(parameter)

                ' True when every bit of the parameter's side is set in the current sides.
                Return Sides.HasFlag(thisSide)
            End If

            Return False
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            'Assuming value is the new sides, and full in parameter
            If [Enum].IsDefined(GetType(Enums.TKESides), parameter) Then
                ' Xor flips only the parameter's side and keeps the other sides as they were. The
                ' checkbox value passed in is not used.
                Sides = Sides Xor CByte(parameter)
                Return Sides
            End If

            ' Leaves the source unchanged when the parameter is not a defined side.
            Return Binding.DoNothing
        End Function
    End Class
End Namespace
