Imports System.Reflection
Imports AgentService = AuroraAgent.AuroraAgent

''' <summary>
''' When the agent's timer pass runs its daily (00:10), noon and hourly work. There is no database
''' here, so the work itself fails; the schedule is read from the service's own fields.
''' </summary>
Public Class ScheduleTests

    Private Shared Function Due(service As AgentService, name As String) As Date
        Return CDate(GetType(AgentService).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service))
    End Function

    Private Shared Sub SetDue(service As AgentService, name As String, value As Date)
        GetType(AgentService).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, value)
    End Sub

    <Fact>
    Public Sub NewServiceSchedulesDailyWorkAtTenPastMidnightAndNoonWorkAtNoonWithinADay()
        Dim before = Now
        Using service As New AgentService()
            Dim daily = Due(service, "OnceADay"), noon = Due(service, "NoonTime")
            Assert.Equal(New TimeSpan(0, 10, 0), daily.TimeOfDay)
            Assert.True(daily > before AndAlso daily <= before.AddDays(1), daily.ToString)
            Assert.Equal(New TimeSpan(12, 0, 0), noon.TimeOfDay)
            Assert.True(noon > before AndAlso noon <= before.AddDays(1), noon.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub HourlyWorkFallsDueOnTheFirstPassThenOncePerHour()
        Using service As New AgentService()
            Dim hour = Due(service, "HourTime"), daily = Due(service, "OnceADay"), noon = Due(service, "NoonTime")
            service.AgentTimer_Elapsed(Nothing, Nothing)
            Assert.Equal(hour.AddHours(1), Due(service, "HourTime"))
            service.AgentTimer_Elapsed(Nothing, Nothing)
            Assert.Equal(hour.AddHours(1), Due(service, "HourTime"))
            Assert.Equal(daily, Due(service, "OnceADay"))
            Assert.Equal(noon, Due(service, "NoonTime"))
        End Using
    End Sub

    <Fact>
    Public Sub DailyAndNoonWorkThatFailsStaysDueForTheNextPass()
        Using service As New AgentService()
            Dim past = Now.AddMinutes(-1)
            SetDue(service, "OnceADay", past)
            service.AgentTimer_Elapsed(Nothing, Nothing)
            Assert.Equal(past, Due(service, "OnceADay"))
            SetDue(service, "OnceADay", Now.AddDays(1))
            SetDue(service, "NoonTime", past)
            service.AgentTimer_Elapsed(Nothing, Nothing)
            Assert.Equal(past, Due(service, "NoonTime"))
        End Using
    End Sub

End Class
