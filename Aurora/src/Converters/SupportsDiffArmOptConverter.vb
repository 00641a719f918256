' Two mirror-image converters choose visibility from the panel type behind the bound value, which
' is either an IntrusionPartition whose Parent is a Panel or a PartitionStatusViewModel's
' SelectedPanel. The first shows the element for panels other than ZKAXPanel and ZKAXII, and the
' inverted one shows it only for those two. Both collapse any other kind of value, and converting
' back ignores its input and returns True.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
Public Class PartitionDiffArmOptVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' With no SelectedPanel this keeps the enum's default value, so the outcome depends on
        ' which panel type that value is.
        Dim selectedPanelType As Valvivio.Enums.PanelType
        If TypeOf value Is IntrusionPartition Then
            ' Parent must be a Panel: DirectCast throws InvalidCastException for any other type.
            selectedPanelType = DirectCast(DirectCast(value, IntrusionPartition).Parent, Panel).PanelType
        ElseIf TypeOf value Is PartitionStatusViewModel Then
            If (DirectCast(value, PartitionStatusViewModel).SelectedPanel IsNot Nothing) Then
                selectedPanelType = DirectCast(value, PartitionStatusViewModel).SelectedPanel.PanelType
            End If
        Else
            Return Visibility.Collapsed
        End If

        ' Example: a ZKAXII partition is Collapsed here and Visible in the inverted converter; any
        ' other panel type gives the reverse.
        If Not (selectedPanelType = PanelType.ZKAXPanel OrElse selectedPanelType = PanelType.ZKAXII) Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Public Class InvertedPartitionDiffArmOptVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim selectedPanelType As Valvivio.Enums.PanelType
        If TypeOf value Is IntrusionPartition Then
            selectedPanelType = DirectCast(DirectCast(value, IntrusionPartition).Parent, Panel).PanelType
        ElseIf TypeOf value Is PartitionStatusViewModel Then
            If (DirectCast(value, PartitionStatusViewModel).SelectedPanel IsNot Nothing) Then
                selectedPanelType = DirectCast(value, PartitionStatusViewModel).SelectedPanel.PanelType
            End If
        Else
            Return Visibility.Collapsed
        End If

        If selectedPanelType = PanelType.ZKAXPanel Or selectedPanelType = PanelType.ZKAXII Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
End Namespace
