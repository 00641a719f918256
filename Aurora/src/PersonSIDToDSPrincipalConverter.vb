' Converts between a security identifier and a directory principal for data binding. Convert looks
' the SID up in the current domain and wraps any match in a DSPrincipal, while ConvertBack turns a
' DSPrincipal back into its SID string. Lookup failures are logged and yield Nothing rather than
' throwing.
Imports System.Windows.Data
Imports System.Globalization
Imports System.DirectoryServices.AccountManagement

Public Class PersonSIDToDSPrincipalConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (value Is Nothing AndAlso Not (TypeOf value Is String)) Then Return value

        Try
            ' A fresh domain context is opened on every call and disposed before returning, so
            ' each conversion queries the directory again.
            Using _principalContext = New PrincipalContext(ContextType.Domain)
                Dim principal = UserPrincipal.FindByIdentity(_principalContext, IdentityType.Sid, value)

                If (principal IsNot Nothing) Then
                    Return New DSPrincipal(principal)
                End If
            End Using
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString())
        End Try

        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If (value Is Nothing) Then
            Return Nothing
        ElseIf (Not (TypeOf value Is DSPrincipal)) Then
            ' Any value that is not a DSPrincipal converts back to Nothing instead of failing.
            Return Nothing
        End If

        Dim dsPrincipal As DSPrincipal = CType(value, DSPrincipal)

        Return dsPrincipal.Sid.ToString()
    End Function
End Class
