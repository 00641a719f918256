' Converts a bound person, optional field and response instruction into a Boolean telling whether
' that person's contact on the instruction lists the field. The values are read by position:
' person first, field second, instruction third. If any of them is Nothing or of another type, the
' result is False. Only Convert does work; ConvertBack throws.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' MultiValue Converter that tells whether a contact has an optional field.
''' </summary>
Public Class ContactHasOptionalField
    Implements IMultiValueConverter

    ''' <summary>
    ''' Constructor for the converter
    ''' </summary>
    Public Sub New()

    End Sub

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim output As Boolean = False
        Dim p As Person = TryCast(values(0), Person)
        Dim [of] As OptionalField = TryCast(values(1), OptionalField)
        Dim ri As ResponseInstruction = TryCast(values(2), ResponseInstruction)
        Dim c As Contact = Nothing
        Dim targetSite As Site = Nothing
        If ri IsNot Nothing AndAlso p IsNot Nothing Then
            ' Contacts are matched by person ID using Object.Equals, so equal boxed IDs match and
            ' two Nothing IDs also match; the first matching contact wins.
            c = ri.Contacts.FirstOrDefault(Function(x) Object.Equals(x.Person.ID, p.ID))
            targetSite = CType(TryCast(TryCast(values(2), ResponseInstruction).Parent, TransactionSettings).Parent, Site)
        End If
        If c IsNot Nothing AndAlso [of] IsNot Nothing Then
            Try
                If c.OptionalFields.Contains([of]) Then
                    output = True
                End If
            Catch ex As KeyNotFoundException
                output = False
            End Try
        End If
        Return output
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
