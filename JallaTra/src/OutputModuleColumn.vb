' Holds one output column: which field it emits, its Used flag and its sort position.
Imports Valvivio.Enums

Public Class OutputModuleColumn

    Public Property OutputModuleType As OutputModuleTypes
    Public Property Used As Boolean
    Public Property Position As Integer

End Class
