' Resolves a KONEMask to the floor object in its parent ECU's bank whose Number equals the mask's
' FloorNumber. Input that is not a KONEMask, a mask whose Parent is not an ECU, or a bank with no
' matching floor gives Nothing.
Imports System.Windows.Data

Namespace Converters
    'Used to output the Floor from the Binding of a Floor Number (Integer)
    'that comes from a KONE Mask
    Friend Class FloorNameFromNumberConverter : Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim mask As KONEMask = TryCast(value, KONEMask)
            If mask Is Nothing Then
                Return Nothing
            End If

            Dim ecu As ECU = TryCast(mask.Parent, ECU)
            If ecu IsNot Nothing Then
                ' FirstOrDefault returns the floor object itself rather than a name string, and if
                ' two floors share a number the first one wins.
                Return ecu.Bank.Floors.FirstOrDefault(Function(f) f.Number = mask.FloorNumber)
            End If

            Return Nothing
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
