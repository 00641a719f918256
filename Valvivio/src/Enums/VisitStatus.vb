' Visit lifecycle states, labelled through localized descriptions from EnumResource.
Namespace Enums
Public Enum VisitStatus
    <LocalizedDescription("Expected", GetType(My.Resources.EnumResource))> Expected
    <LocalizedDescription("DelayedArrival", GetType(My.Resources.EnumResource))> DelayedArrival
    <LocalizedDescription("Arrived", GetType(My.Resources.EnumResource))> Arrived
    <LocalizedDescription("Departed", GetType(My.Resources.EnumResource))> Departed
    <LocalizedDescription("Cancelled", GetType(My.Resources.EnumResource))> Cancelled
    ''' <summary>An expected visit the visitor has confirmed (Aurora's VisitStatusContent).</summary>
    <LocalizedDescription("Confirmed", GetType(My.Resources.EnumResource))> Confirmed
    ''' <summary>
    ''' Completed and Denied have no LocalizedDescription attribute, unlike the members above, and
    ''' implicit numbering makes them 6 and 7.
    ''' </summary>
    Completed
    Denied
End Enum
End Namespace
