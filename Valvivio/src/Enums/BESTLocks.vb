' Six lock models numbered 0 to 5. Each carries a same-named localized description key from
' EnumResource.
Namespace Enums
Public Enum BESTLocks
    <LocalizedDescription("GSeriesMagnetic", GetType(My.Resources.EnumResource))> GSeriesMagnetic = 0
    <LocalizedDescription("GSeriesDual", GetType(My.Resources.EnumResource))> GSeriesDual = 1
    ''' <summary>
    ''' The G-series members take 0 and 1, and the V-series members take 2 through 5.
    ''' </summary>
    <LocalizedDescription("VSeriesMagnetic", GetType(My.Resources.EnumResource))> VSeriesMagnetic = 2
    <LocalizedDescription("VSeriesProximity", GetType(My.Resources.EnumResource))> VSeriesProximity = 3
    <LocalizedDescription("VSeriesDual", GetType(My.Resources.EnumResource))> VSeriesDual = 4
    <LocalizedDescription("VSeriesProximityDual", GetType(My.Resources.EnumResource))> VSeriesProximityDual = 5
End Enum
End Namespace
