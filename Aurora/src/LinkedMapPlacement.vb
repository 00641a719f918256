''' <summary>
''' Where a linked map stands from the map that links to it: a map below it, or the one map above.
''' </summary>
Public Enum LinkedMapPlacement
    Below
    Above
End Enum
