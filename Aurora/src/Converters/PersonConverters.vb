Imports System.Globalization
Imports System.IO

Namespace Converters

    ''' <summary>A person's name (Person.Name) for display; anything else shows as its text.</summary>
    Public Class PersonNameConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim p As Person = TryCast(value, Person)
            If p IsNot Nothing Then Return p.Name
            Return If(value Is Nothing, String.Empty, value.ToString())
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>A photo's bytes as a picture; no bytes, or bytes that don't decode, give no picture.</summary>
    Public Class PersonPhotoConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim bytes As Byte() = TryCast(value, Byte())
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
            Try
                Dim output As New BitmapImage()
                Using stream As New MemoryStream(bytes)
                    output.BeginInit()
                    output.StreamSource = stream
                    output.CacheOption = BitmapCacheOption.OnLoad
                    output.EndInit()
                End Using
                Return output
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>The value of the operator's (ValvivioPrincipal's) property that the parameter names.</summary>
    Public Class ValvivioPrincipalPropertyConverter
        Inherits ViewModels.ValvivioPropertyConverter
    End Class

End Namespace
