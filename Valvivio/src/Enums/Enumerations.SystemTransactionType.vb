' Lists the kinds of system transaction, numbered implicitly from LogIn = 0 to Encoded = 37 in
' declaration order, each tied to a resource key. Every value comes from position, so inserting or
' removing a member shifts every later value, and numbers already held elsewhere would map to
' different members. New members keep existing numbers only when added at the end.
Namespace Enums
	Public Enum SystemTransactionType
		''' <summary>
		''' LogIn is 0, so an unset SystemTransactionType field reads as LogIn.
		''' </summary>
		<LocalizedDescription("LogIn", GetType(My.Resources.EnumResource))>
		LogIn

		<LocalizedDescription("Deleted", GetType(My.Resources.EnumResource))>
		Deleted

		<LocalizedDescription("Created", GetType(My.Resources.EnumResource))>
		Created

		<LocalizedDescription("Updated", GetType(My.Resources.EnumResource))>
		Updated

		<LocalizedDescription("LogOut", GetType(My.Resources.EnumResource))>
		LogOut

		<LocalizedDescription("Added", GetType(My.Resources.EnumResource))>
		Added

		<LocalizedDescription("Removed", GetType(My.Resources.EnumResource))>
		Removed

		''' <summary>
		''' Error is a Visual Basic keyword, hence the brackets. Its resource key is Error1 rather
		''' than the member name, and its value is 7.
		''' </summary>
		<LocalizedDescription("Error1", GetType(My.Resources.EnumResource))>
		[Error]

		<LocalizedDescription("Armed", GetType(My.Resources.EnumResource))>
		Armed

		<LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))>
		Disarmed

		<LocalizedDescription("Pulse", GetType(My.Resources.EnumResource))>
		Pulse

		''' <summary>
		''' Failed (11) and Attempt (12) are single members. LoginAttemptFailed (19) and
		''' ChangePasswordAttemptFailed (33) are members of their own, not combinations of these,
		''' since the enum is not a flags type.
		''' </summary>
		<LocalizedDescription("Failed", GetType(My.Resources.EnumResource))>
		Failed

		<LocalizedDescription("Attempt", GetType(My.Resources.EnumResource))>
		Attempt

		<LocalizedDescription("Assigned", GetType(My.Resources.EnumResource))>
		Assigned

		<LocalizedDescription("Unassigned", GetType(My.Resources.EnumResource))>
		Unassigned

		<LocalizedDescription("Started", GetType(My.Resources.EnumResource))>
		Started

		<LocalizedDescription("Stopped", GetType(My.Resources.EnumResource))>
		Stopped

		<LocalizedDescription("Rejected", GetType(My.Resources.EnumResource))>
		Rejected

		<LocalizedDescription("Registered", GetType(My.Resources.EnumResource))>
		Registered

		<LocalizedDescription("LoginAttemptFailed", GetType(My.Resources.EnumResource))>
		LoginAttemptFailed

		<LocalizedDescription("Finished", GetType(My.Resources.EnumResource))>
		Finished

		<LocalizedDescription("Restored", GetType(My.Resources.EnumResource))>
		Restored

		<LocalizedDescription("BackedUp", GetType(My.Resources.EnumResource))>
		BackedUp

		<LocalizedDescription("Compressed", GetType(My.Resources.EnumResource))>
		Compressed

		<LocalizedDescription("Reindexed", GetType(My.Resources.EnumResource))>
		Reindexed

		<LocalizedDescription("Purged", GetType(My.Resources.EnumResource))>
		Purged

		''' <summary>
		''' BackupFailed (26), CompressFailed (29) and ReindexFailed (30) are separate values from
		''' BackedUp (22), Compressed (23) and Reindexed (24).
		''' </summary>
		<LocalizedDescription("BackupFailed", GetType(My.Resources.EnumResource))>
		BackupFailed

		<LocalizedDescription("WatchDog", GetType(My.Resources.EnumResource))>
		WatchDog

		<LocalizedDescription("BackupDeleted", GetType(My.Resources.EnumResource))>
		BackupDeleted

		<LocalizedDescription("CompressFailed", GetType(My.Resources.EnumResource))>
		CompressFailed

		<LocalizedDescription("ReindexFailed", GetType(My.Resources.EnumResource))>
		ReindexFailed

		<LocalizedDescription("PatchUpdateFailed", GetType(My.Resources.EnumResource))>
		PatchUpdateFailed

		<LocalizedDescription("RemovalFailed", GetType(My.Resources.EnumResource))>
		RemovalFailed

		<LocalizedDescription("ChangePasswordAttemptFailed", GetType(My.Resources.EnumResource))>
		ChangePasswordAttemptFailed

		<LocalizedDescription("MigrationCompleted", GetType(My.Resources.EnumResource))>
		MigrationCompleted

		''' <summary>
		''' ResetAntiPassBack is 35 here. It belongs to a different type from the ResetAntiPassback
		''' enum, whose values are hours.
		''' </summary>
		<LocalizedDescription("ResetAntiPassBack", GetType(My.Resources.EnumResource))>
		ResetAntiPassBack

		<LocalizedDescription("Lockdown", GetType(My.Resources.EnumResource))>
		Lockdown

		''' <summary>
		''' Encoded is the last member, at 37.
		''' </summary>
		<LocalizedDescription("Encoded", GetType(My.Resources.EnumResource))>
		Encoded

	End Enum
End Namespace
