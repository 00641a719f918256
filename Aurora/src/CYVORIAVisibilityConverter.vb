Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Binding Converter to show/hide UI Elements depending on whether a CYVORIA license is valid or not
''' </summary>
Public Class CYVORIAVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Ignores the bound value. The result depends only on SoftwareRegistration.IsCYVORIALicense, which
    ''' is read each time the binding evaluates.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        If SoftwareRegistration.IsCYVORIALicense Then
            ' Boolean targets such as IsEnabled get True, Visibility targets get Visible, and any
            ' other target type also gets True.
            Select Case targetType
                Case GetType(Boolean) : Return True
                Case GetType(Visibility) : Return Visibility.Visible
                Case Else : Return True
            End Select
        End If

        ' Collapsed rather than Hidden, so the element takes no layout space when there is no CYVORIA
        ' licence.
        Select Case targetType
            Case GetType(Boolean) : Return False
            Case GetType(Visibility) : Return Visibility.Collapsed
            Case Else : Return False
        End Select

    End Function

    ''' <summary>
    ''' Returns True whatever the input; nothing is written back to the licence state.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Binding Converter to show/hide UI Elements depending on whether a CYVORIA license is valid or not ; Opposite of CYVORIAVisibilityConverter
''' </summary>
Public Class InvertedCYVORIAVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Mirror of CYVORIAVisibilityConverter: shows the element only when there is no CYVORIA licence.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        If SoftwareRegistration.IsCYVORIALicense Then
            Select Case targetType
                Case GetType(Boolean) : Return False
                Case GetType(Visibility) : Return Visibility.Collapsed
                Case Else : Return False
            End Select
        End If

        Select Case targetType
            Case GetType(Boolean) : Return True
            Case GetType(Visibility) : Return Visibility.Visible
            Case Else : Return True
        End Select

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
