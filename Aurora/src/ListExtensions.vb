Imports System.Runtime.CompilerServices

''' <summary>
''' RemoveAll on a non-generic list, as OnlineTransactionsViewModel clears the panels of its
''' location list (a CompositeCollection) but keeps its fixed ComboBoxItems.
''' </summary>
Public Module ListExtensions

    ''' <returns>How many items were removed.</returns>
    <Extension()>
    Public Function RemoveAll(ByVal list As IList, ByVal match As Func(Of Object, Boolean)) As Integer
        Dim removed As List(Of Object) = list.Cast(Of Object)().Where(match).ToList()
        For Each item In removed
            list.Remove(item)
        Next
        Return removed.Count
    End Function

End Module
