Namespace Enums
	''' <summary>
	''' Values start at 1. Zero matches no member, yet it is what an unset field holds.
	''' </summary>
	Public Enum ScheduleType

		<LocalizedDescription("DatabaseBackup", GetType(My.Resources.EnumResource))>
		DatabaseBackup = 1

		<LocalizedDescription("TransactionReport", GetType(My.Resources.EnumResource))>
		TransactionReport = 2

		<LocalizedDescription("PeopleInformationReport", GetType(My.Resources.EnumResource))>
		PeopleInformationReport = 3

	End Enum
End Namespace
