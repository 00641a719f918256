''' <summary>
''' Bundles an attendee and a visit into one object; the empty constructor leaves both Nothing.
''' </summary>
Public Class AttendeeVisitPrintInfo

    Public Property Attendee As Person
    Public Property Visit As Visit

    Public Sub New()

    End Sub

    Public Sub New(attendee As Person, visit As Visit)
        Me.Attendee = attendee
        Me.Visit = visit
    End Sub

End Class
