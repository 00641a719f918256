' Maps an intrusion partition status, an intrusion zone status or a device status to a Boolean
' that is True when the value counts as in alarm. Each enum type is tested in turn with TypeOf, so
' a value of any other type, including Nothing, falls through every block to False. Converting
' back ignores its input and returns True.
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Return a boolean true if the object passed in parameter is in alarm. Needs 
    ''' a new converter for intrusion devices, as we can have more than DeviceStatus.Alarmed,
    ''' DeviceStatus.Open or DeviceStatus.Unlocked as statuses.
    ''' </summary>
    Public Class DeviceInAlarmConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Enums.IntrusionPartitionStatus Then
                Select Case value
                    ' For partitions this set covers the armed modes, the entry and exit delays,
                    ' clock and program modes, FailToArm and ForceArmed as well as Alarm, so a
                    ' partition in any of these states reads as in alarm.
                    Case Enums.IntrusionPartitionStatus.Away, Enums.IntrusionPartitionStatus.EntryDelay, Enums.IntrusionPartitionStatus.ExitDelay, Enums.IntrusionPartitionStatus.Home, Enums.IntrusionPartitionStatus.MatrixNeedToSetClock, Enums.IntrusionPartitionStatus.ProgramMode, Enums.IntrusionPartitionStatus.UlAway, Enums.IntrusionPartitionStatus.UlHome, Enums.IntrusionPartitionStatus.Alarm, Enums.IntrusionPartitionStatus.FailToArm, Enums.IntrusionPartitionStatus.Instant, Enums.IntrusionPartitionStatus.Night, Enums.IntrusionPartitionStatus.ForceArmed
                        Return True
                    Case Else
                End Select
            End If
            If TypeOf value Is Enums.IntrusionZoneStatus Then
                Select Case value
                    ' Only Bypassed, TroubleBypassed and Violated zones count; any other zone
                    ' status drops out of this block.
                    Case Enums.IntrusionZoneStatus.Bypassed, Enums.IntrusionZoneStatus.TroubleBypassed, Enums.IntrusionZoneStatus.Violated
                        Return True
                    Case Else
                End Select
            End If
            If TypeOf value Is Enums.DeviceStatus Then
                Select Case value
                    ' For plain devices only DeviceStatus.Alarm yields True; every other device
                    ' status reaches the final False.
                    Case Enums.DeviceStatus.Alarm
                        Return True
                End Select
            End If
            Return False
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
