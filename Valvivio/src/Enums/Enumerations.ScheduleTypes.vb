Namespace Enums
	''' <summary>
	''' Implicit values 0 to 2 by position, and ValvivioSchedule = 0 is the default.
	''' </summary>
	Public Enum ScheduleTypes
		''' <summary>
		''' Description keys here equal the member names.
		''' </summary>
		<LocalizedDescription("ValvivioSchedule", GetType(My.Resources.EnumResource))>
		ValvivioSchedule

		<LocalizedDescription("EPlexSchedule", GetType(My.Resources.EnumResource))>
		EPlexSchedule

		<LocalizedDescription("BestSchedule", GetType(My.Resources.EnumResource))>
		BestSchedule

		<LocalizedDescription("OpeningHours", GetType(My.Resources.EnumResource))>
		OpeningHours

		''' <summary>
		''' These members have no LocalizedDescription but still number by position, continuing from
		''' OpeningHours = 3: Basic = 4 up to BestSuits = 14.
		''' </summary>
		Basic
		Unlock
		Secure
		TimeArea
		EPlex
		EPlexSchedules1
		EPlex2Schedules
		TimeZone
		Holidays
		AllDay
		BestSuits
	End Enum

End Namespace
