' Signal quality levels starting from Unknown = 0. After it, a higher value names a weaker signal,
' from Excellent at 1 to NoSignal at 6.
Namespace Enums
	Public Enum SignalStrength

		''' <summary>
		''' Unknown is explicitly 0, so an unset field reads as Unknown, not Excellent.
		''' </summary>
		<LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))>
		Unknown = 0

		<LocalizedDescription("Excellent", GetType(My.Resources.EnumResource))>
		Excellent

		<LocalizedDescription("VeryGood", GetType(My.Resources.EnumResource))>
		VeryGood

		<LocalizedDescription("Good", GetType(My.Resources.EnumResource))>
		Good

		<LocalizedDescription("Fair", GetType(My.Resources.EnumResource))>
		Fair

		<LocalizedDescription("Weak", GetType(My.Resources.EnumResource))>
		Weak

		<LocalizedDescription("NoSignal", GetType(My.Resources.EnumResource))>
		NoSignal

	End Enum


End Namespace
