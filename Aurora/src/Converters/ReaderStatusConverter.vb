' ReaderStatusConverter hands the bound value to Utils.GetEnumResource and returns its result.
' ReaderRevertVisibilityConverter checks the current thread's ValvivioPrincipal against the role
' or roles in the converter parameter. For a Visibility target it also requires the bound Reader's
' AssignedTimeZone to differ from TimeZone.NotApplicable, while other targets depend on roles
' alone. Neither class supports converting back.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data


Namespace Converters
Public Class ReaderStatusConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Utils.GetEnumResource(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Friend Class ReaderRevertVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The principal is read from the current thread on every call, not cached.
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim theReader = TryCast(value, Reader)

        ' Without a ValvivioPrincipal or a Reader, this returns Nothing rather than False or
        ' Collapsed.
        If principal IsNot Nothing AndAlso theReader IsNot Nothing Then
            Select Case targetType
                Case GetType(Boolean)
                    Return TestIsInRole(principal, parameter, True, False)
                Case GetType(Visibility)
                    ' Example: a user holding the role sees Collapsed for a Reader whose
                    ' AssignedTimeZone equals TimeZone.NotApplicable and Visible for one assigned
                    ' any other time zone; a user without the role always sees Collapsed.
                    If TestIsInRole(principal, parameter, Visibility.Visible, Visibility.Collapsed) = Visibility.Visible Then
                        If Not Equals(theReader.AssignedTimeZone, TimeZone.NotApplicable) Then
                            Return Visibility.Visible
                        End If
                    End If
                    Return Visibility.Collapsed
                Case Else
                    Return TestIsInRole(principal, parameter, True, False)
            End Select
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' An Array parameter passes if the principal holds any one of its roles, checked in order and
    ''' stopping at the first match; an empty array gives falsePart, and any other parameter is
    ''' tested as a single role.
    ''' </summary>
    Private Function TestIsInRole(principal As ValvivioPrincipal, parameter As Object, truePart As Object, falsePart As Object) As Object
        If TypeOf parameter Is Array Then
            ' When binding to collectionviewsource, the parameter happens to be a special class that derives from CollectionViewGroup
            ' in attempt to bind to CollectionViewGroup.Name so we assume that ALL roles are strings.
            For Each role In DirectCast(parameter, Array)
                If principal.IsInRole(role) Then
                    Return truePart
                End If
            Next
            Return falsePart
        Else
            Return If(principal.IsInRole(parameter), truePart, falsePart)
        End If
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
