Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Convert from TimeZoneSettingBySite type model to bool
    ''' used as an edit time lock feature to allow/disable the edit control, the delete function, and/or add of new items to the table
    ''' </summary>
    ''' Needs to be readable when empty, but not editable when empty
    Public Class EPlexReferencedEditableConverter
        Implements IValueConverter

        ''' <summary>
        ''' Editable only while the time zone has no references; a single reference locks editing. A
        ''' value that is not a TimeZoneSettingsBySITE, including Nothing, reads as editable.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim setting = TryCast(value, TimeZoneSettingsBySITE)
            If Not setting Is Nothing Then
                If setting.TimeZone.REFERENCES.Count > 0 Then
                    Return (False)
                End If
                Return (True)
            End If

            Return True
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
