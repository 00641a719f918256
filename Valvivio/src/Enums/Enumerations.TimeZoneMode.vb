' Credential modes numbered CardOrKeypad 0, CardOnly 1 and CardAndKeypad 2; an unset field holds
' CardOrKeypad.
Namespace Enums

	Public Enum TimeZoneMode

		<LocalizedDescription("CardOrKeypad", GetType(My.Resources.EnumResource))>
		CardOrKeypad

		<LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))>
		CardOnly

		<LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))>
		CardAndKeypad

	End Enum

End Namespace
