' Turns a status enum value into an image source for display. Convert first reduces the input to
' one DeviceStatusImages key: device, armed and armed-reason statuses map by matching member name,
' while intrusion partition, intrusion zone, time zone mode, battery and signal strength statuses
' go through explicit tables. A "Door" parameter then remaps two keys. The key is looked up in
' ApplicationSettings.DeviceStatusImages for a configured picture, and when none is found the
' embedded bitmap named after the key plus "Image" is used. Unrecognised types or values return
' Nothing, so no image is shown.
Imports System.Windows.Data

Namespace Converters

    Public Class DeviceStatusToBitmapImageConverter
        Implements IValueConverter
        ''' <summary>
        ''' Get the default icon or another
        ''' icon set in Settings according to
        ''' a defined Status
        ''' </summary>
        ''' <remarks>
        ''' You'll find many setting for this Converter
        ''' in ApplicationSettings.Icons.
        ''' In order to add an icon in the list, you
        ''' have to add the enum value of the status in
        ''' resource DeviceStatusImages (in Valvivio.Shared.resx)
        ''' and create the icon settings as an IconDetail, in 
        ''' ApplicationSettings.resx.
        ''' </remarks>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Holds the chosen key; every branch below either sets it or returns Nothing before it
            ' is used.
            Dim iconStatus As Enums.DeviceStatusImages
            ' GetType is called on value, so value must not be Nothing here.
            If value.GetType() = GetType(Enums.DeviceStatus) OrElse value.GetType() = GetType(Enums.ArmedStatus) OrElse value.GetType() = GetType(Enums.ArmedStatusReason) Then
                ' Matches by member name, not by number, so the source enum and DeviceStatusImages
                ' need not share numeric values; a name with no counterpart returns Nothing.
                If Not [Enum].TryParse(Of Enums.DeviceStatusImages)(value.ToString, iconStatus) Then Return Nothing
            ElseIf value.GetType() = GetType(Enums.IntrusionPartitionStatus) Then
                ' Partition states are folded onto the general icon keys, for example Home shows
                ' the Armed icon and Disarm shows the Unknown icon.
                Select Case value
                    Case Enums.IntrusionPartitionStatus.Away, Enums.IntrusionPartitionStatus.EntryDelay, Enums.IntrusionPartitionStatus.ExitDelay, Enums.IntrusionPartitionStatus.Home, Enums.IntrusionPartitionStatus.MatrixNeedToSetClock, Enums.IntrusionPartitionStatus.ProgramMode, Enums.IntrusionPartitionStatus.UlAway, Enums.IntrusionPartitionStatus.UlHome
                        iconStatus = Enums.DeviceStatusImages.Armed
                    Case Enums.IntrusionPartitionStatus.Chime, Enums.IntrusionPartitionStatus.NotReady, Enums.IntrusionPartitionStatus.PartialArmed
                        iconStatus = Enums.DeviceStatusImages.Alarm
                    Case Enums.IntrusionPartitionStatus.Disarm
                        iconStatus = Enums.DeviceStatusImages.Unknown
                    Case Enums.IntrusionPartitionStatus.EventsRequested, Enums.IntrusionPartitionStatus.ParametersRequested
                        iconStatus = Enums.DeviceStatusImages.Information
                    Case Enums.IntrusionPartitionStatus.Faulted
                        iconStatus = Enums.DeviceStatusImages.DeviceError
                    Case Else
                        Return Nothing
                End Select
            ElseIf value.GetType() = GetType(Enums.IntrusionZoneStatus) Then
                ' Zone states reuse the same keys: Violated shows Armed, Tampered shows Unlocked
                ' and Normal shows Unknown.
                Select Case value
                    Case Enums.IntrusionZoneStatus.Bypassed, Enums.IntrusionZoneStatus.TroubleBypassed, Enums.IntrusionZoneStatus.Violated
                        iconStatus = Enums.DeviceStatusImages.Armed
                    Case Enums.IntrusionZoneStatus.Alarm, Enums.IntrusionZoneStatus.Tampered
                        iconStatus = Enums.DeviceStatusImages.Unlocked
                    Case Enums.IntrusionZoneStatus.Normal
                        iconStatus = Enums.DeviceStatusImages.Unknown
                    Case Else
                        Return Nothing
                End Select
            ElseIf (value.GetType() = GetType(Enums.TimeZoneMode)) Then
                Select Case value
                    Case Enums.TimeZoneMode.DayMode
                        iconStatus = Enums.DeviceStatusImages.TimeZoneDayMode
                    Case Enums.TimeZoneMode.ActiveMode
                        iconStatus = Enums.DeviceStatusImages.TimeZoneActiveMode
                    Case Enums.TimeZoneMode.OfficeMode
                        iconStatus = Enums.DeviceStatusImages.TimeZoneOfficeMode
                    Case Else
                        Return Nothing
                End Select
            ElseIf (value.GetType() = GetType(Enums.BatteryStatus)) Then
                ' A Normal battery has no battery icon of its own and uses Unknown; the other
                ' levels each get a mobile battery icon.
                Select Case value
                    Case Enums.BatteryStatus.Normal
                        iconStatus = Enums.DeviceStatusImages.Unknown
                    Case Enums.BatteryStatus.Fair
                        iconStatus = Enums.DeviceStatusImages.mobileBatteryFair
                    Case Enums.BatteryStatus.Low
                        iconStatus = Enums.DeviceStatusImages.mobileBatteryLow
                    Case Enums.BatteryStatus.Critical
                        iconStatus = Enums.DeviceStatusImages.mobileBatteryCritical
                    Case Else
                        Return Nothing
                End Select
            ElseIf (value.GetType() = GetType(Enums.SignalStrengthDecibels)) Then
                ' NoSignal uses Unknown, and the three signal levels map in order to
                ' mobileSignalStrength1 to 3.
                Select Case value
                    Case Enums.SignalStrengthDecibels.NoSignal
                        iconStatus = Enums.DeviceStatusImages.Unknown
                    Case Enums.SignalStrengthDecibels.Weak
                        iconStatus = Enums.DeviceStatusImages.mobileSignalStrength1
                    Case Enums.SignalStrengthDecibels.Moderate
                        iconStatus = Enums.DeviceStatusImages.mobileSignalStrength2
                    Case Enums.SignalStrengthDecibels.Strong
                        iconStatus = Enums.DeviceStatusImages.mobileSignalStrength3
                    Case Else
                        Return Nothing
                End Select
            Else
                Return Nothing
            End If

            ' The Door adjustment runs after the mapping: DoorLockSecured becomes Unknown and
            ' Unlocked becomes DoorUnlockActivated, so a zone in Alarm, first mapped to Unlocked,
            ' shows DoorUnlockActivated.
            If parameter IsNot Nothing AndAlso Object.Equals(parameter, "Door") Then
                Select Case iconStatus
                    Case Enums.DeviceStatusImages.DoorLockSecured
                        iconStatus = Enums.DeviceStatusImages.Unknown
                    Case Enums.DeviceStatusImages.Unlocked
                        iconStatus = Enums.DeviceStatusImages.DoorUnlockActivated
                End Select
            End If

            Dim iconSource As ValvivioImage = Nothing

            ' Any exception from the settings lookup is caught, leaving iconSource as Nothing so
            ' the resource fallback below is used.
            Try
                iconSource = ApplicationSettings.DeviceStatusImages(iconStatus).Photo
            Catch ex As Exception
                'In case DeviceStatusImages doesn't exist in Settings
            End Try

            If iconSource Is Nothing Then
                ' The resource name is the key name plus "Image", for example Armed gives
                ' "ArmedImage"; that bitmap is handed to ImageSourceConverter with the original
                ' target type, parameter and culture.
                Return New ImageSourceConverter().Convert(ResourceTools.GetResource(Of System.Drawing.Bitmap)(String.Format("{0}Image", iconStatus.ToString), Nothing), targetType, parameter, culture)
            Else
                ' A configured ValvivioImage goes through BitmapImageConverter instead of the
                ' resource path.
                Return New BitmapImageConverter().Convert(iconSource, targetType, parameter, culture)
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' The converter is one-way; converting back throws.
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
