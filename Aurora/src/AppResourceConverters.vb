Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows.Data
Imports System.Windows.Input

' The converters the application resources (Resources/AuroraResource.xaml) hold under the keys the
' XAML files name, where no other converter class of the client does the job.

''' <summary>
''' A device-status menu command is shown only to a user holding its role: Pulse CanPulse, TimedUnlock
''' CanTimed, ToggleDeviceStatus CanArm or CanDisarm, RevertDeviceStatus CanRevertToSchedule.
''' </summary>
Public Class CommandVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim command As RoutedCommand = TryCast(value, RoutedCommand)
        Dim principal = Thread.CurrentPrincipal
        Dim allowed As Boolean = False
        If command IsNot Nothing AndAlso principal IsNot Nothing Then
            Select Case command.Name
                Case "Pulse"
                    allowed = principal.IsInRole("CanPulse")
                Case "TimedUnlock"
                    allowed = principal.IsInRole("CanTimed")
                Case "ToggleDeviceStatus"
                    allowed = principal.IsInRole("CanArm") OrElse principal.IsInRole("CanDisarm")
                Case "RevertDeviceStatus"
                    allowed = principal.IsInRole("CanRevertToSchedule")
            End Select
        End If
        Return If(allowed, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' The toggle item of a door tile's menu: an armed door offers Disarm, any other state Arm.
''' </summary>
Public Class ToggleDeviceMenuItemHeaderConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim key As String = If(Object.Equals(value, Enums.ArmedStatus.Armed), "Disarm", "Arm")
        Dim text As Object = ResourceTools.LocalizationExtension.GetResource(key, Nothing)
        Return If(text, key)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' The toggle item is hidden while the armed state is unknown (or not given), as the floor tiles do.
''' </summary>
Public Class ToggleDeviceMenuVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse Object.Equals(value, Enums.ArmedStatus.Unknown) Then Return Visibility.Collapsed
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' A tile's extra section (card reads) shows only when tiles are taller than the standard 64 units.
''' </summary>
Public Class ShowExtraLargeSectionConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim status As Controls.Status.DeviceStatus = TryCast(value, Controls.Status.DeviceStatus)
        If status IsNot Nothing AndAlso status.Height > 64 Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' The text mode check box: a Boolean as it is, anything else unchecked.
''' </summary>
Public Class CustomTextModeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean Then Return value
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' The time of day of a DateTime, as a TimeSpan; other values pass unchanged.
''' </summary>
Public Class DateTimeToTimeSpanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is DateTime Then Return CType(value, DateTime).TimeOfDay
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' The picture of a DeviceStatusImage row (its Photo); no picture when the row has none.
''' </summary>
Public Class DeviceStatusImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim row As DeviceStatusImage = TryCast(value, DeviceStatusImage)
        If row Is Nothing OrElse row.Photo Is Nothing OrElse row.Photo.Image Is Nothing Then Return Nothing
        Dim bitmap As New BitmapImage()
        Using ms As New MemoryStream(row.Photo.Image)
            bitmap.BeginInit()
            bitmap.StreamSource = ms
            ' OnLoad decodes at EndInit, so the bitmap outlives the stream.
            bitmap.CacheOption = BitmapCacheOption.OnLoad
            bitmap.EndInit()
        End Using
        Return bitmap
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' A text key (such as a permission label, "View-People") as its localized text, or the key itself.
''' </summary>
Public Class LocalizedTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Dim text As Object = ResourceTools.LocalizationExtension.GetResource(value.ToString(), Nothing)
        Return If(text, value.ToString())
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
