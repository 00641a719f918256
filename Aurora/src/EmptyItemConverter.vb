' Prepends a blank entry to a bound list of entities, so a selector can offer "no selection". The
' original value is returned unchanged when it is Nothing, has no Count property or is empty.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

''' <summary>
''' Adds an empty listitem to an entity list
''' </summary>
Public Class EmptyItemConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim listitems As New List(Of ListItem)

        If value IsNot Nothing Then
            ' Reflection only checks that a Count property exists. Count and the indexer are then
            ' used late-bound, so the value also needs a default indexer.
            If value.GetType.GetProperty("Count") IsNot Nothing Then
                If value.Count > 0 Then
                    Dim PropertyType As Type = value(0).GetType
                    ' Whether a Name property exists is decided from the first item's type alone
                    ' and then applied to every item.
                    Dim HasNameProperty As Boolean = PropertyType.GetProperty("Name") IsNot Nothing

                    'Add empty listitem
                    listitems.Add(New ListItem(Nothing, "", ""))

                    For Each x In value
                        If x IsNot Nothing AndAlso HasNameProperty Then
                            listitems.Add(New ListItem(x, "", x.Name))
                        Else
                            listitems.Add(New ListItem(x, "", ""))
                        End If
                    Next
                End If
            End If
        End If
        ' Two named items produce three ListItems: the blank one, then one per item labelled with
        ' its Name.
        Return If(listitems.Count = 0, value, listitems)

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
