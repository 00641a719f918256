' Converter that ignores the bound value and reports whether the current Windows identity of the
' process is in the built-in Administrators role. The answer is True or Visible, or False or
' Collapsed, depending on the target type.
Imports System.Globalization
Imports System.Security.Principal
Imports System.Windows.Data

''' <summary>
''' Converter used to determine if the software is running with administrator privilegs.
''' </summary>
''' <remarks></remarks>
Friend Class RunningAsAdminConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The identity is read on every evaluation. Under User Account Control, a non-elevated
        ' process run by an administrator account reports False, because its token does not carry
        ' the Administrators group.
        Dim principal As New WindowsPrincipal(WindowsIdentity.GetCurrent())

        If (principal.IsInRole(WindowsBuiltInRole.Administrator)) Then
            Select Case targetType
                Case GetType(Boolean) : Return True
                Case GetType(Visibility) : Return Visibility.Visible
                Case Else : Return True
            End Select
        End If

        ' Targets other than Boolean and Visibility get a Boolean.
        Select Case targetType
            Case GetType(Boolean) : Return False
            Case GetType(Visibility) : Return Visibility.Collapsed
            Case Else : Return False
        End Select
    End Function
    ''' <summary>
    ''' Not implemented
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
