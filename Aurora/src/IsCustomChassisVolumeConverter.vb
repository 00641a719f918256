' Turns a chassis type into a Boolean for WPF bindings, giving True only when the chassis is
' Custom.
Imports System.Windows.Data
Imports Valvivio.Enums

Class IsCustomChassisVolumeConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A value that cannot be converted to BESTChassisType throws here rather than reaching the
        ' False cases.
        Dim chassisType = CType(value, BESTChassisType)
        Dim retVal As Object
        ' Undefined and every other member except Custom all give False, so the Undefined case
        ' does not change the outcome.
        Select Case chassisType
            Case BESTChassisType.Undefined
                retVal = False
            Case BESTChassisType.Custom
                retVal = True
            Case Else
                retVal = False
        End Select
        Return retVal
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
