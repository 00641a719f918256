' Supervision levels with explicit values 0, 1 and 11. DoubleSupervised is 11, so the value 2
' names no member.
Namespace Enums
	Public Enum SupervisionMode

		<LocalizedDescription("NonSupervised", GetType(My.Resources.EnumResource))>
		NonSupervised = 0

		<LocalizedDescription("SingleSupervised", GetType(My.Resources.EnumResource))>
		SingleSupervised = 1

		<LocalizedDescription("DoubleSupervised", GetType(My.Resources.EnumResource))>
		DoubleSupervised = 11

	End Enum

End Namespace
