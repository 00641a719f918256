''' <summary>
''' Combines added object predicates into one AND test, checked in the order they were added and
''' stopping at the first predicate that rejects the object.
''' </summary>
Friend Class ComplexFilter
    Private _internalFilters As List(Of Predicate(Of Object))

    Public Sub New()
        _internalFilters = New List(Of Predicate(Of Object))
 
    End Sub


    Public Sub AddFilter(filter As Predicate(Of Object))
        Me._internalFilters.Add(filter)
    End Sub

    Public Sub RemoveFilter(ByVal filter As Predicate(Of Object))
        Me._internalFilters.Remove(filter)
    End Sub

    Public Sub ClearFilters()
        Me._internalFilters.Clear()
    End Sub

    Public Function Filter(obj As Object) As Boolean
        For Each tFilter In Me._internalFilters
            If (Not tFilter(obj)) Then
                Return False
            End If
        Next

        ' With no filters held, every object passes.
        Return True
    End Function
End Class
