Namespace DAL.Extensions

''' <summary>
''' Common.GetMaxRowVersion for the queries that call it on their rows. It sits in a namespace of its own
''' (imported by the project) so that its name does not hide Common's other GetMaxRowVersion overloads from
''' the DAL classes, which reach them through the import of Common.
''' </summary>
Friend Module CommonExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function GetMaxRowVersion(rVersions As IEnumerable(Of DataRow)) As Long
        Return Common.GetMaxRowVersion(rVersions)
    End Function

End Module

End Namespace
