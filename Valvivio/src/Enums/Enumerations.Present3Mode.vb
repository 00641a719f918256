' Lists the Present3 modes with implicit values counted from NotUsed = 0, so each member's number
' is its position in the list.
Namespace Enums
	Public Enum Present3Mode

		<LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
		NotUsed

		<LocalizedDescription("DoorToggle", GetType(My.Resources.EnumResource))>
		DoorToggle

		<LocalizedDescription("TimeZoneWithoutCardLockout", GetType(My.Resources.EnumResource))>
		TimeZoneWithoutCardLockout

		<LocalizedDescription("TimeZoneWithCardLockout", GetType(My.Resources.EnumResource))>
		TimeZoneWithCardLockout

		<LocalizedDescription("TimeZoneWithCardLockoutAndExitDelay", GetType(My.Resources.EnumResource))>
		TimeZoneWithCardLockoutAndExitDelay

		<LocalizedDescription("TimeZoneWithCardLockoutAndExitAndEntryDelay", GetType(My.Resources.EnumResource))>
		TimeZoneWithCardLockoutAndExitAndEntryDelay

		''' <summary>
		''' Arm (6), ReportOnly (7) and ReportOnlyForced (8) carry no resource key, unlike the six
		''' members above. Inserting a member anywhere above renumbers every member that follows.
		''' </summary>
		Arm
		ReportOnly
		ReportOnlyForced

		''' <summary>Modes Aurora's Present3 converters (ViewModels.vb) test.</summary>
		Disabled
		CardholderLoggedOut
		CardholderLoggedIn
	End Enum

End Namespace
