Public Class TimeZoneAppointmentTests

    ''' <summary>
    ''' Of two schedule blocks that start together but end at different times, a list finds the
    ''' second where it stands, not at the first.
    ''' </summary>
    <Fact>
    Public Sub AppointmentsWithTheSameStartButDifferentEndsAreNotEqual()
        Dim appointmentType As Type = Type.GetType("Valvivio.TimeZoneAppointment, Aurora", True)
        Dim appointments As IList = CType(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(appointmentType)), IList)
        Dim morning As Object = Activator.CreateInstance(appointmentType)
        morning.Start = New DateTime(2024, 5, 6, 8, 0, 0)
        morning.End = New DateTime(2024, 5, 6, 12, 0, 0)
        Dim fullDay As Object = Activator.CreateInstance(appointmentType)
        fullDay.Start = New DateTime(2024, 5, 6, 8, 0, 0)
        fullDay.End = New DateTime(2024, 5, 6, 17, 0, 0)
        appointments.Add(morning)
        appointments.Add(fullDay)

        Assert.Equal(1, appointments.IndexOf(fullDay))
    End Sub

End Class
