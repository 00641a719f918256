Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

''' <summary>
''' AddRange on an ObservableCollection, as GroupAccessReport and ResponseInstructionSetup fill
''' their optional field lists: the items are added one by one, each raising CollectionChanged.
''' </summary>
Public Module ObservableCollectionExtensions

    <Extension()>
    Public Sub AddRange(Of T)(collection As ObservableCollection(Of T), items As IEnumerable(Of T))
        For Each item In items
            collection.Add(item)
        Next
    End Sub

End Module
