' Two one-way visibility converters that ignore the bound value and show or hide an element from
' the current application settings: one for the custom site identifier, one for the custom person
' identifier. The setting is read on each evaluation, so a changed setting only appears once the
' binding is evaluated again.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Binding Converter to show/hide Custom Site ID if enabled in Advanced Settings
''' </summary>
Friend Class CustomSiteIDEnabledVisibilityConverter : Implements IValueConverter
    ''' <summary>
    ''' Value, target type and parameter are all ignored, and the result is a Visibility even when
    ''' the target is a Boolean.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert


        If ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
            Return Visibility.Visible
        End If

        ' Collapsed rather than Hidden, so the element takes no layout space when the setting is
        ' off.
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Binding Converter to show/hide Custom Perosn ID if enabled in Advanced Settings
''' </summary>
Friend Class CustomPersonIDEnabledVisibilityConverter : Implements IValueConverter
    ''' <summary>
    ''' Same pattern as the site converter, but driven by the person identifier setting.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert


        If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
            Return Visibility.Visible
        End If

        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
