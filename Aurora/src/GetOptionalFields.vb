' Produces the text value of an optional field for a person, for a multi-binding whose values are
' person, field and response instruction, in that order. The person's common fields are checked
' first. If they give no value or an empty one, the person's enrolled sites are searched for the
' one whose Site is the instruction's site, and that site's field value is used. An empty string
' comes back when inputs are missing or nothing is found, and ConvertBack throws.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' MultiValue Converter for binding to optional field values for a person.
''' </summary>
Public Class GetOptionalFields
    Implements IMultiValueConverter

    ''' <summary>
    ''' Constructor for the converter
    ''' </summary>
    Public Sub New()

    End Sub

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim output As String = ""
        Dim p As Person = TryCast(values(0), Person)
        Dim [of] As OptionalField = TryCast(values(1), OptionalField)
        Dim ri As ResponseInstruction = TryCast(values(2), ResponseInstruction)
        Dim targetSite As Site = Nothing
        If ri IsNot Nothing Then
            ' The site is reached by going from the instruction to its Parent, a
            ' TransactionSettings, and then to that object's Parent; the site-level search below
            ' relies on it.
            targetSite = CType(TryCast(TryCast(values(2), ResponseInstruction).Parent, TransactionSettings).Parent, Site)
        End If
        If p IsNot Nothing AndAlso [of] IsNot Nothing Then
            'first, get the person level field
            Try
                If p.CommonFields.GetPersonOptionalField([of]) IsNot Nothing Then
                    output = p.CommonFields.GetPersonOptionalField([of]).Value
                End If
            Catch ex As KeyNotFoundException
                output = ""
            End Try
            'if that is blank, get the SiteFields level field if there is one defined for the correct site
            If String.IsNullOrEmpty(output) Then
                For Each epbs As PersonSettingsBySite In p.EnrolledSites
                    Try
                        If targetSite IsNot Nothing Then
                            ' This is a reference comparison, so only the very same Site object
                            ' matches, not an equal copy.
                            If epbs.Site Is targetSite Then
                                If epbs.SiteFields.GetPersonOptionalField([of]) IsNot Nothing Then
                                    output = epbs.SiteFields.GetPersonOptionalField([of]).Value
                                    ' The search stops at the first matching site whose field
                                    ' exists, even when that field's value is empty.
                                    Exit For
                                End If
                            End If
                        End If
                    Catch ex As KeyNotFoundException
                        output = ""
                    End Try
                Next
            End If
        End If
        Return output
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
