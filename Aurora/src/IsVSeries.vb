' Reports whether a bound door or door group is V series. Visibility targets get Visible or
' Collapsed, and all other targets get True or False.
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Class IsVSeries : Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing and unrelated types leave this without a value, which falls through to the
        ' Collapsed or False result.
        Dim GroupType As DoorGroupType? = Nothing


        If TypeOf (value) Is BestDoor Then
            GroupType = DirectCast(value, BestDoor).DoorGroupType
        Else
            If TypeOf value Is BestDoorGroup Then
                ' For door groups, the series is read from LockType.
                GroupType = DirectCast(value, BestDoorGroup).LockType
            End If
        End If

        If GroupType.HasValue AndAlso GroupType.Value = DoorGroupType.BestDoorGroupVSeries Then
            ' Example: a V-series group bound to Visibility gives Visible, while the same group
            ' bound to a Boolean property gives True.
            If targetType = GetType(Visibility) Then
                Return Visibility.Visible
            Else
                Return True
            End If
        Else
            If targetType = GetType(Visibility) Then
                Return Visibility.Collapsed
            Else
                Return False
            End If

        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
