' Signal ratings numbered 0 to 3, with Unknown as the default 0. Good is 2 here but 3 in
' SignalStrength, so casting between the two enums mixes levels.
Namespace Enums
	Public Enum SignalStrengthDecibels

		<LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))>
		Unknown

		<LocalizedDescription("VeryGood", GetType(My.Resources.EnumResource))>
		VeryGood

		<LocalizedDescription("Good", GetType(My.Resources.EnumResource))>
		Good

		<LocalizedDescription("Unacceptable", GetType(My.Resources.EnumResource))>
		Unacceptable

	End Enum


End Namespace
