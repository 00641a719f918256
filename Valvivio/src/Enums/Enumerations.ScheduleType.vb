Namespace Enums
	''' <summary>
	''' Scheduled tasks are numbered from 1; 0 is the manual backup and restore task.
	''' </summary>
	Public Enum ScheduleType
		''' <summary>The manual backup and restore task (ScheduledTask Type 0, DatabaseMaintenance.ManualBackupID).</summary>
		<LocalizedDescription("RestoreDatabase", GetType(My.Resources.EnumResource))>
		RestoreDatabase = 0

		<LocalizedDescription("DatabaseBackup", GetType(My.Resources.EnumResource))>
		DatabaseBackup = 1

		<LocalizedDescription("TransactionReport", GetType(My.Resources.EnumResource))>
		TransactionReport = 2

		<LocalizedDescription("PeopleInformationReport", GetType(My.Resources.EnumResource))>
		PeopleInformationReport = 3

	End Enum
End Namespace
